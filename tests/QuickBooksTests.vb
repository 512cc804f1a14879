Imports System.Data.Odbc
Imports System.IO
Imports VelveTra.SystemSettings

''' <summary>SET-10: the accounting export against stubs/QuickBooks (SQLite behind its ODBC driver name).</summary>
Public Class QuickBooksTests
    ''' <summary>
    ''' Each Run call opens and closes its own connection with this string, so no connection
    ''' outlives a single statement.
    ''' </summary>
    Private Const Connect As String = "Driver={QODBC Driver for QuickBooks};DFQ=C:\Program Files\Intuit\QuickBooks Enterprise\Example Company QB Enterprise.QBW;OLE DB Services=-2;"

    ''' <summary>A new company file in a folder of its own, made the working directory, with these list rows.</summary>
    Private Sub NewCompanyFile()
        ' The "N" format writes the GUID as 32 hex digits without hyphens, so every call gets a
        ' folder that no earlier test has used.
        Dim folder = Path.Combine(Path.GetTempPath(), "qb-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Climbs four levels from the build output folder to the repository root, so moving the
        ' output folder deeper or shallower breaks this path.
        Dim setup = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/QuickBooks/setup.sh"))
        ' Both paths are wrapped in quotes so a temp path with spaces stays one argument.
        ' WaitForExit stops the inserts below from starting before setup has finished, though the
        ' script's exit code is not checked.
        Process.Start(New ProcessStartInfo("bash", """" & setup & """ """ & folder & """") With {.UseShellExecute = False}).WaitForExit()
        ' The working directory changes only after setup has run and before any statement goes
        ' through Connect.
        Environment.CurrentDirectory = folder
        ' Each entry is table|ListID|name, and Customer entries add the parent's ListID. J1
        ' "Bridge" sits under C1 "Acme", which is how the sales test expects Acme plus Bridge to
        ' resolve to J1.
        Dim lists = {"Customer|C1|Acme|", "Customer|C2|Bolt Ltd|", "Customer|J1|Bridge|C1", "Item|I1|Steel", "Item|I2|Paint",
                     "TaxCode|T1|VAT", "Terms|P1|30 days", "Vendor|V1|Mill", "Vendor|V2|Stockist", "Employee|E1|Ann Lee",
                     "Account|A1|4000", "Account|A2|5000", "ItemService|S1|Welding", "PayrollItemWage|W1|Hourly Pay"}
        For Each entry In lists
            ' A trailing "|" still yields an empty last field, so "Customer|C1|Acme|" gives four
            ' fields and stores an empty parent rather than NULL.
            Dim f = entry.Split("|"c)
            ' Item keeps its name in FullName, and Customer has the extra parent column. Every
            ' other list uses the ListID and Name pair, with the table name taken from the entry.
            Dim sql = If(f(0) = "Item", "INSERT INTO Item (ListID, FullName) VALUES (?, ?)",
                      If(f(0) = "Customer", "INSERT INTO Customer (ListID, Name, ParentRefListID) VALUES (?, ?, ?)", "INSERT INTO " & f(0) & " (ListID, Name) VALUES (?, ?)"))
            ' Skip(1) drops the table name, which leaves the values in the same order as the ?
            ' markers.
            Run(sql, f.Skip(1).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' Runs one statement and returns what it read. For an INSERT the table comes back empty.
    ''' </summary>
    Private Function Run(sql As String, ParamArray values() As String) As DataTable
        Using cn As New OdbcConnection(Connect)
            cn.Open()
            Dim cmd As New OdbcCommand(sql, cn)
            For Each value In values
                ' ODBC binds ? markers by position, so all parameters can share the name "p", but
                ' their order must follow the placeholders.
                cmd.Parameters.Add(New OdbcParameter("p", value))
            Next
            Dim result As New DataTable()
            result.Load(cmd.ExecuteReader())
            Return result
        End Using
    End Function

    ''' <summary>
    ''' The exporter is only constructed, and the tests read the company file straight afterwards.
    ''' So the export and any validation failure happen inside the constructor. The tests use 1 for
    ''' purchase invoices, 2 for sales invoices and 3 for timesheets.
    ''' </summary>
    Private Sub Export(data As DataTable, interfaceType As Integer)
        Dim exporter As New QuickBooksInterface(data, interfaceType)
    End Sub

    ''' <summary>
    ''' StandIn.MakeTable takes each column's type from its first non-null value, so a column that
    ''' is null in every row becomes String.
    ''' </summary>
    Private Function Lines(ParamArray rows()() As Object) As DataTable
        Return StandIn.MakeTable("Export", "Supplier,Customer,Contract,AccountCode,InvoiceDate,DueDate,PaymentDueBy,Name,PaymentTerms,Notes,LineType,TaxCode,ItemName,ItemDescription,Quantity,Rate,Value,ExchangeRate," &
            "CustomerBillingAddressLine1,CustomerBillingAddressLine2,CustomerBillingAddressLine3,CustomerBillingAddressLine4,CustomerBillingAddressPostCode," &
            "CustomerDeliveryAddressLine1,CustomerDeliveryAddressLine2,CustomerDeliveryAddressLine3,CustomerDeliveryAddressLine4,CustomerDeliveryAddressPostCode,PONumber", rows)
    End Function

    ''' <summary>
    ''' The values follow the 29 column names of Lines in order. lineType fills LineType, whose
    ''' values Steel and Paint match the Item names of I1 and I2. Quantity 2 at rate 10.5 gives the
    ''' Value 21.
    ''' </summary>
    Private Function Line(supplier As Object, customer As Object, contract As Object, account As Object, lineType As String, description As Object) As Object()
        Return {supplier, customer, contract, account, "2026-12-01", "2026-12-31", "2027-01-15", "INV-7", "30 days", "it's urgent", lineType, "VAT", "Beam", description, 2.0, 10.5, 21.0, 1.0,
                "1 High St", "", "", "", "AB1", "Yard", "", "", "", "AB2", "PO-9"}
    End Function

    <Fact>
    Public Sub PurchaseInvoiceLinesLandWithTheirListIDsAndOnlyTheLastSavesTheCache()
        NewCompanyFile()
        Dim data = Lines(Line("Mill", DBNull.Value, DBNull.Value, "4000", "Steel", DBNull.Value), Line("Stockist", "Acme", "Bridge", "5000", "Paint", "Primer"))
        ' Both columns are removed outright, so the purchase export must work without them. The
        ' second row's Acme and Bridge disappear, and the customer field is expected to be empty
        ' on both lines.
        data.Columns.Remove("Customer") : data.Columns.Remove("Contract")
        Export(data, 1)
        Dim bills = Run("SELECT VendorRefListID, APAccountRefListID, ItemLineItemRefListID, ItemLineDesc, Memo, ItemLineCustomerRefListID, ItemLineTaxCodeRefListID, FQSaveToCache FROM BillItemLine")
        ' Mill and Stockist resolve to V1 and V2, and codes 4000 and 5000 to A1 and A2. The first
        ' line has no description and takes the ItemName Beam, while the second keeps Primer. Only
        ' the final line carries FQSaveToCache 0.
        Assert.Equal({"V1|A1|I1|Beam|it's urgent||T1|1", "V2|A2|I2|Primer|it's urgent||T1|0"},
                     bills.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub SalesInvoiceLinesGoToTheJobOrTheCustomer()
        NewCompanyFile()
        ' Acme with contract Bridge goes to the job J1, and Bolt Ltd with no contract goes to the
        ' customer C2. Both descriptions are expected as Beam, even on the row whose
        ' ItemDescription is Coat.
        Export(Lines(Line("", "Acme", "Bridge", "4000", "Steel", DBNull.Value), Line("", "Bolt Ltd", DBNull.Value, "4000", "Paint", "Coat")), 2)
        Dim invoices = Run("SELECT CustomerRefListID, ARAccountRefListID, InvoiceLineItemRefListID, InvoiceLineDesc, PONumber, FQSaveToCache FROM InvoiceLine")
        Assert.Equal({"J1|A1|I1|Beam|PO-9|1", "C2|A1|I2|Beam|PO-9|0"}, invoices.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))

        ' A fresh company file makes the single line exported next row 0.
        NewCompanyFile()
        Dim withoutContract = Lines(Line("", "Bolt Ltd", DBNull.Value, "4000", "Steel", DBNull.Value))
        withoutContract.Columns.Remove("Contract")
        Export(withoutContract, 2)
        Assert.Equal("C2", Run("SELECT CustomerRefListID FROM InvoiceLine").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TimesheetsBookEachRowToTheEmployeeAndTheJob()
        NewCompanyFile()
        ' Minutes is typed Double from its first value. The employee is matched on FirstName and
        ' LastName together against Ann Lee.
        Dim sheets = StandIn.MakeTable("Timesheets", "FirstName,LastName,Minutes,TimesheetDate,Customer,Contract,Service,ServiceType",
                                       {"Ann", "Lee", 90.6, "2026-12-02", "Acme", "Bridge", "Welding", "Shop"},
                                       {"Ann", "Lee", 30.0, "2026-12-03", DBNull.Value, DBNull.Value, "Welding", "Shop"})
        Export(sheets, 3)
        Dim times = Run("SELECT EntityRefListID, DurationMinutes, CustomerRefListID, ItemServiceRefListID, PayrollItemWageRefListID FROM TimeTracking")
        ' 90.6 minutes is expected as 91, and the row with no customer or contract leaves the
        ' customer field empty.
        Assert.Equal({"E1|91|J1|S1|W1", "E1|30||S1|W1"}, times.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub AMissingAccountCodeOrAnUnknownNameStopsTheExport()
        NewCompanyFile()
        Dim data = Lines(Line("Mill", DBNull.Value, DBNull.Value, "4000", "Steel", DBNull.Value), Line("Mill", DBNull.Value, DBNull.Value, DBNull.Value, "Steel", DBNull.Value))
        Assert.Equal("Not all the records have an account code", Assert.Throws(Of Exception)(Sub() Export(data, 1)).Message)
        ' Nothing is written, not even the first row, which had a valid code. So the account check
        ' covers all rows before any insert.
        Assert.Equal(0, Run("SELECT * FROM BillItemLine").Rows.Count)

        ' No new company file is needed here, because the failed export above left the bill table
        ' empty.
        Dim unknown = Lines(Line("Nobody", DBNull.Value, DBNull.Value, "4000", "Steel", DBNull.Value))
        Assert.Equal("Invalid Supplier/Vendor - Nobody", Assert.Throws(Of Exception)(Sub() Export(unknown, 1)).Message)
        Dim badCustomer = Lines(Line("", "Nobody", DBNull.Value, "4000", "Steel", DBNull.Value))
        ' With an empty supplier and type 2, it is the customer name that gets checked.
        Assert.Equal("Invalid Customer - Nobody", Assert.Throws(Of Exception)(Sub() Export(badCustomer, 2)).Message)
    End Sub
End Class
