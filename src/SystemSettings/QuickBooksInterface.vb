' Pushes the rows of a DataTable into a QuickBooks company file over an ODBC connection, writing
' bill lines, invoice lines or time-tracking entries depending on the type code given to the
' constructor. All the work happens inside the constructor: it opens the connection held in
' m_cnQuickBooks, checks that every row has an AccountCode unless timesheets are being written,
' then hands the type to CreateDocument, and it closes the connection whatever the outcome.
' CreateDocument walks the rows in table order. For each reference field it calls one of the
' Get...ListID lookups, which query the same open connection by name and return the matching
' ListID. Any lookup miss or failure surfaces as an exception whose message names the value that
' could not be resolved, and that exception ends the export at that row.
Option Explicit On

Imports System.Data.Odbc

Namespace SystemSettings

    ''' <summary>
    ''' The constructor is the only public member, so one instance performs exactly one export; the
    ''' connection is closed before the constructor returns, which leaves nothing to reuse
    ''' afterwards.
    ''' </summary>
    Public Class QuickBooksInterface

        ''' <summary>
        ''' Type codes reach the constructor as a plain Integer. A value outside 1 to 3 still goes
        ''' through the account-code check but matches no branch in CreateDocument, so no rows are
        ''' written.
        ''' </summary>
        Private Enum enuInterfaceType
            PurchaseInvoice = 1
            SalesInvoice = 2
            Timesheets = 3
        End Enum

        ''' <summary>
        ''' Shared by every lookup and every insert. It is opened in ConnectToQuickBooks and closed
        ''' and cleared in the constructor's Finally, so it is only usable while the constructor is
        ''' running.
        ''' </summary>
        Private m_cnQuickBooks As OdbcConnection = Nothing
        ''' <summary>
        ''' Rows to export. Each row becomes one inserted line, and the columns it must carry depend
        ''' on the interface type, for example Supplier and LineType for bills, and FirstName,
        ''' LastName and Minutes for timesheets.
        ''' </summary>
        Private m_dtDataToExport As DataTable


        ''' <summary>
        ''' The order of steps matters: the connection must be open before CheckRecordsWillExport
        ''' and CreateDocument, because every ListID lookup runs its query on it.
        ''' </summary>
        Sub New(ByVal pDataToExport As DataTable, ByVal pInterfaceType As Integer)

            Try

                m_dtDataToExport = pDataToExport

                'Connect to QuickBooks
                Call Me.ConnectToQuickBooks()

                'Check all items to export have an account code
                If pInterfaceType <> enuInterfaceType.Timesheets Then
                    ' Timesheet rows are not required to have an AccountCode, so the check is
                    ' skipped for them. A table without an AccountCode column also fails here,
                    ' because the check returns False on any error.
                    If Me.CheckRecordsWillExport = False Then
                        Throw New Exception("Not all the records have an account code")
                    End If
                End If

                'Export account data to QuickBooks
                Call Me.CreateDocument(pInterfaceType)

            Catch ex As Exception
                ' Any failure from connecting, checking or inserting reaches the caller, and the
                ' Finally block below runs before it leaves.
                Throw ex

            Finally
                ' Runs on success and on failure alike. The Nothing test covers a failure before
                ' the connection object was created, and a connection that was created but never
                ' opened can still be closed without error.
                If IsNothing(m_cnQuickBooks) = False Then m_cnQuickBooks.Close()
                m_cnQuickBooks = Nothing
            End Try

        End Sub


#Region "Procedures"

#Region "Get ListIDs from FullnameFIlter"

        ''' <summary>
        ''' Resolves a customer name to its ListID. When several rows match, only the first one read
        ''' is used. Both the no-match case and any query error come back as 'Invalid Customer -
        ''' name', because the Catch replaces whatever exception was raised inside the Try.
        ''' </summary>
        Private Function GetCustomerListID(pCustomer As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                ' The ? marker is bound by position, not by the @ name given to the parameter,
                ' which is how the ODBC provider binds; the same holds for every lookup and insert
                ' below.
                Dim lstrSQLstring As String = "SELECT ListID FROM Customer WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcCustomer As New OdbcParameter("@Customer", pCustomer)
                lcmdCommand.Parameters.Add(lodbcCustomer)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                ' Read returns False on an empty result, which is the not-found case. The message
                ' thrown here is replaced by the one in the Catch below.
                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Customer - " & pCustomer)    'ERROR: No Customer found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Customer - " & pCustomer)
            End Try

        End Function

        ''' <summary>
        ''' Matches the item on its FullName column rather than Name, so the LineType value must
        ''' equal the stored FullName exactly. It follows the same first-row and rethrow pattern,
        ''' and failures read 'Invalid Line Item - value'.
        ''' </summary>
        Private Function GetLineItemListID(pLineType As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM Item WHERE FullName = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcLineType As New OdbcParameter("@LineItem", pLineType)
                lcmdCommand.Parameters.Add(lodbcLineType)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Line Item")    'ERROR: No Line Item found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Line Item - " & pLineType)
            End Try

        End Function

        ''' <summary>
        ''' Tax code lookup by Name, used for both bill and invoice lines. Failures come back as
        ''' 'Invalid Item Tax Code - value'.
        ''' </summary>
        Private Function GetItemTaxCodeListID(pTaxCode As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM TaxCode WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcTaxCode As New OdbcParameter("@TaxCode", pTaxCode)
                lcmdCommand.Parameters.Add(lodbcTaxCode)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Item Tax Code")    'ERROR: No Tax Code found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Item Tax Code - " & pTaxCode)
            End Try

        End Function

        ''' <summary>
        ''' Resolves payment terms by Name for both bills and invoices. Failures are reported as
        ''' 'Invalid Payment Terms - value'.
        ''' </summary>
        Private Function GetPaymentTermsListID(pTerms As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM Terms WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcTerms As New OdbcParameter("@Terms", pTerms)
                lcmdCommand.Parameters.Add(lodbcTerms)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Terms")    'ERROR: No Terms found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Payment Terms - " & pTerms)
            End Try

        End Function

        ''' <summary>
        ''' Supplier names are matched against the Vendor table, and only bill lines call this.
        ''' </summary>
        Private Function GetSupplierListID(pSupplier As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM Vendor WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcSupplier As New OdbcParameter("@Supplier", pSupplier)
                lcmdCommand.Parameters.Add(lodbcSupplier)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Supplier/Vendor - " & pSupplier)    'ERROR: No Supplier found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Supplier/Vendor - " & pSupplier)
            End Try

        End Function

        ''' <summary>
        ''' Employee lookup used by timesheets. Failures report the first and last names joined by a
        ''' space.
        ''' </summary>
        Private Function GetEmployeeListID(pFirstName As String, pLastName As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                ' The stored name is matched as first name, one space, then last name: with
                ' FirstName 'A' and LastName 'B' the query looks for 'A B', so a record stored
                ' with other spacing or an extra middle name gives no match.
                Dim lstrName As String = pFirstName & " " & pLastName
                Dim lstrSQLstring As String = "SELECT ListID FROM Employee WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcEmployee As New OdbcParameter("@Employee", lstrName)
                lcmdCommand.Parameters.Add(lodbcEmployee)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Employee - " & pFirstName & " " & pLastName)    'ERROR: No Employee found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Employee - " & pFirstName & " " & pLastName)
            End Try

        End Function

        ''' <summary>
        ''' Maps the row's AccountCode to an Account ListID by Name. Bills put the result in
        ''' APAccountRefListID and invoices put it in ARAccountRefListID, so the same column feeds
        ''' the payable account for one type and the receivable account for the other.
        ''' </summary>
        Private Function GetAccountCodesListID(pAccountCode As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM Account WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcAccountCode As New OdbcParameter("@AccountCode", pAccountCode)
                lcmdCommand.Parameters.Add(lodbcAccountCode)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Account Code")   'ERROR: No Account Code found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Account Code - " & pAccountCode)
            End Try

        End Function

        ''' <summary>
        ''' Finds a service item in ItemService by Name and returns the first match. Failures
        ''' surface as 'Invalid Service - name'.
        ''' </summary>
        Private Function GetItemServiceListID(pServiceName As String, pServiceType As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM ItemService WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcService As New OdbcParameter("@ItemService", pServiceName)
                lcmdCommand.Parameters.Add(lodbcService)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty
                Dim lstrParent As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Service - " & pServiceName)   'ERROR: No Service found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Service - " & pServiceName)
            End Try

        End Function

        ''' <summary>
        ''' Resolves a job, meaning a Customer row whose Name is the contract and whose parent is
        ''' the given customer. Because the parent ListID is fetched first, a contract name that
        ''' exists under several customers resolves only to the one under pCustomerName.
        ''' </summary>
        Private Function GetJobListID(pContractName As String, pCustomerName As String) As String
            Try
                ' If the customer itself is unknown, its exception is caught below and reported as
                ' 'Invalid Contract - name' rather than as an invalid customer.
                Dim lstrCustomerListID As String = Me.GetCustomerListID(pCustomerName)

                Dim lcmdCommand As OdbcCommand
                ' Two markers, bound in the order the parameters are added: contract name first,
                ' then the customer ListID.
                Dim lstrSQLstring As String = "SELECT ListID FROM Customer WHERE Name = ? AND ParentRefListID = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcContract As New OdbcParameter("@Contract", pContractName)
                Dim lodbcCustomer As New OdbcParameter("@Customer", lstrCustomerListID)
                lcmdCommand.Parameters.Add(lodbcContract)
                lcmdCommand.Parameters.Add(lodbcCustomer)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Contract - " & pContractName)   'ERROR: No Contract found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Contract - " & pContractName)
            End Try

        End Function

        ''' <summary>
        ''' Looks up a wage payroll item by Name. CreateDocument always passes the fixed name
        ''' 'Hourly Pay', so that item must exist for any timesheet row to be written.
        ''' </summary>
        Private Function GetPayrollItemListID(pPayrollItem As String) As String
            Try
                Dim lcmdCommand As OdbcCommand
                Dim lstrSQLstring As String = "SELECT ListID FROM PayrollItemWage WHERE Name = ?"
                lcmdCommand = New OdbcCommand(lstrSQLstring, m_cnQuickBooks)

                Dim lodbcPayrollItem As New OdbcParameter("@PayrollItem", pPayrollItem)
                lcmdCommand.Parameters.Add(lodbcPayrollItem)

                Dim ldrResultset As OdbcDataReader = lcmdCommand.ExecuteReader
                Dim lstrResult As String = String.Empty

                If ldrResultset.Read = False Then
                    Throw New Exception("Invalid Payroll Item")   'ERROR: No Payroll Item found
                Else
                    lstrResult = ldrResultset.GetString(0)
                End If

                ldrResultset.Close()
                ldrResultset = Nothing

                Return lstrResult

            Catch ex As Exception
                Throw New Exception("Invalid Payroll Item - " & pPayrollItem)
            End Try

        End Function

#End Region 'Get ListIDs from Fullnames

        ''' <summary>
        ''' Opens the single connection used by the whole export. The driver and the company file
        ''' are fixed in the connection string, so exporting to a different file means changing this
        ''' string.
        ''' </summary>
        Private Sub ConnectToQuickBooks()

            Try
                Dim lstrConnect As String = "Driver={QODBC Driver for QuickBooks};DFQ=C:\Program Files\Intuit\QuickBooks Enterprise\Example Company QB Enterprise.QBW;OLE DB Services=-2;"
                m_cnQuickBooks = New OdbcConnection(lstrConnect)

                m_cnQuickBooks.Open()

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Returns True only when every row has a non-null AccountCode, and an empty table returns
        ''' True. Any error, such as the column being absent, becomes False, which the constructor
        ''' reports as missing account codes.
        ''' </summary>
        Private Function CheckRecordsWillExport() As Boolean
            Try
                ' Returns at the first DBNull, so the remaining rows are not scanned.
                For Each drAccountCodeData As DataRow In m_dtDataToExport.Rows
                    If IsDBNull(drAccountCodeData("AccountCode")) = True Then
                        Return False
                    End If
                Next
                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds and runs one INSERT per row on the open connection for the chosen type. Bills are
        ''' written as literal SQL text with quotes doubled, while invoices and timesheets use
        ''' positional parameters. Each reference column is turned into a ListID by a lookup before
        ''' the insert, so a single unresolved name throws and ends the loop at that row.
        ''' </summary>
        Private Sub CreateDocument(pInterfaceTypeID As enuInterfaceType)
            Dim lstrSQLValues As String = String.Empty
            Dim lcmdCommand As OdbcCommand = New OdbcCommand
            Dim lcmdInvoiceCommand As OdbcCommand = New OdbcCommand
            Dim lcmdTimeCommand As OdbcCommand = New OdbcCommand
            Dim lodbcCustomer As OdbcParameter = Nothing
            Dim lodbcLineDescription As OdbcParameter = Nothing
            Dim lodbcSaveToCache As OdbcParameter = Nothing
            ' One-based position of the row being written. It is compared with Rows.Count to spot
            ' the last row for the save-to-cache flag, and the timesheet branch does not use it.
            Dim lintRowCount As Integer = 1

            Try
                Select Case pInterfaceTypeID
                    Case enuInterfaceType.PurchaseInvoice
                        ' An empty table runs no lookups and inserts nothing.
                        For Each drQBRecordData As DataRow In m_dtDataToExport.Rows
                            ' Sixteen columns. The values below are appended in exactly this
                            ' order, each followed by a comma except the last, which closes the
                            ' list. Dates are re-parsed with Date.Parse and written as ODBC date
                            ' escapes in yyyy-MM-dd form, so an unparseable date throws before the
                            ' row is sent. Rate and Value are formatted with '0.00', so 12.5 is
                            ' written as 12.50 and 3 as 3.00.
                            lstrSQLValues = "INSERT INTO BillItemLine(VendorRefListID,APAccountRefListID,TxnDate,DueDate,RefNumber,TermsRefListID,Memo,ItemLineItemRefListID,ItemLineDesc," &
                                                                     "ItemLineQuantity,ItemLineCost,ItemLineAmount,ItemLineCustomerRefListID,ItemLineTaxCodeRefListID,ExchangeRate,FQSaveToCache) VALUES ("

                            'Add Supplier
                            lstrSQLValues &= "'" & Me.GetSupplierListID(drQBRecordData("Supplier")) & "',"

                            'Add AccountCode
                            lstrSQLValues &= "'" & Me.GetAccountCodesListID(drQBRecordData("AccountCode")) & "',"

                            'Add Invoice Date
                            lstrSQLValues &= "{d'" & Format(Date.Parse(drQBRecordData("InvoiceDate")), "yyyy-MM-dd") & "'},"

                            'Add Due Date
                            lstrSQLValues &= "{d'" & Format(Date.Parse(drQBRecordData("DueDate")), "yyyy-MM-dd") & "'},"

                            'Add Name - Invoice Number
                            lstrSQLValues &= "'" & drQBRecordData("Name").ToString.Replace("'", "''") & "',"

                            'Add Payment Terms
                            lstrSQLValues &= "'" & Me.GetPaymentTermsListID(drQBRecordData("PaymentTerms")) & "',"

                            'Add Notes
                            lstrSQLValues &= "'" & drQBRecordData("Notes").ToString.Replace("'", "''") & "',"

                            'Add LineType - Item Name
                            lstrSQLValues &= "'" & Me.GetLineItemListID(drQBRecordData("LineType")) & "',"

                            'Add ItemDescription
                            If IsDBNull(drQBRecordData("ItemDescription")) = True Then
                                ' When ItemDescription is null, the item name stands in as the
                                ' line description. Quotes are doubled in every text value, so
                                ' it's becomes it''s inside the literal.
                                lstrSQLValues &= "'" & drQBRecordData("ItemName").ToString.Replace("'", "''") & "',"        'Link it with Item Name as description is null
                            Else
                                lstrSQLValues &= "'" & drQBRecordData("ItemDescription").ToString.Replace("'", "''") & "',"
                            End If

                            'Add Quantity
                            lstrSQLValues &= drQBRecordData("Quantity") & ","

                            'Add Rate
                            lstrSQLValues &= Format(drQBRecordData("Rate"), "0.00") & ","

                            'Add Amount
                            lstrSQLValues &= Format(drQBRecordData("Value"), "0.00") & ","

                            'Add Customer - Not available for Purchase Invoice
                            ' A contract takes priority over a plain customer, and a line with
                            ' neither (or a table without those columns) gets an empty ListID.
                            If IsNothing(m_dtDataToExport.Columns("Contract")) = False AndAlso IsDBNull(drQBRecordData("Contract")) = False Then
                                ' For a missing column, the Columns indexer returns Nothing rather
                                ' than throwing, which lets the same code run on tables that carry
                                ' no Contract or Customer column. The job lookup needs both the
                                ' Contract and the Customer values.
                                lstrSQLValues &= "'" & Me.GetJobListID(drQBRecordData("Contract"), drQBRecordData("Customer")) & "',"        'Customer attached to the Job using Parent List ID                            
                            ElseIf IsNothing(m_dtDataToExport.Columns("Customer")) = False AndAlso IsDBNull(drQBRecordData("Customer")) = False Then
                                lstrSQLValues &= "'" & Me.GetCustomerListID(drQBRecordData("Customer")) & "',"
                            Else
                                lstrSQLValues &= "'',"      'Customer not required for this document
                            End If

                            'Add TaxCode
                            lstrSQLValues &= "'" & Me.GetItemTaxCodeListID(drQBRecordData("TaxCode")) & "',"

                            'Add ExchangeRate
                            lstrSQLValues &= drQBRecordData("ExchangeRate") & ","

                            'Add SaveToCache
                            If m_dtDataToExport.Rows.Count = lintRowCount Then    'Last line item
                                ' Every row but the last is sent with FQSaveToCache 1 and the last
                                ' with 0. With three rows, rows 1 and 2 send 1 and row 3 sends 0;
                                ' a single-row table sends 0 at once, because Rows.Count and
                                ' lintRowCount are both 1.
                                lstrSQLValues &= "0)"
                            Else
                                lstrSQLValues &= "1)"    'Always 0 to keep data available for reading in the BILLLINERET table
                            End If

                            ' The same command object is reused for every row. Only its text
                            ' changes, and it carries no parameters because the values are already
                            ' embedded in the text.
                            lcmdCommand.Connection = m_cnQuickBooks
                            lcmdCommand.CommandText = lstrSQLValues

                            lcmdCommand.ExecuteNonQuery()
                            ' Advanced only after a successful insert, so it stays in step with
                            ' the row position used by the last-row test.
                            lintRowCount += 1

                        Next

                        ' The command is dropped once the loop ends. The connection stays open
                        ' until the constructor's Finally closes it.
                        lcmdCommand = Nothing

                    ' Same overall flow as bills, but every value is bound as a positional
                    ' parameter, so quotes in notes or names need no doubling.
                    Case enuInterfaceType.SalesInvoice  'Uses parameters as it gets problems when running with ' in Note field.

                        For Each drQBRecordData As DataRow In m_dtDataToExport.Rows
                            ' Twenty-six columns and twenty-six ? markers. The three AddRange
                            ' calls below must supply the parameters in this same column order,
                            ' because the names given to the parameters are not used for binding.
                            ' ShipDate is filled from the PaymentDueBy column.
                            lstrSQLValues = "INSERT INTO InvoiceLine (CustomerRefListID,ARAccountRefListID,TxnDate,RefNumber,BillAddressAddr1,BillAddressAddr2,BillAddressAddr3,BillAddressAddr4,BillAddressPostalCode," &
                                                                     "ShipAddressAddr1,ShipAddressAddr2,ShipAddressAddr3,ShipAddressAddr4,ShipAddressPostalCode,PONumber,TermsRefListID,ShipDate,Memo," &
                                                                     "InvoiceLineItemRefListID,InvoiceLineTaxCodeRefListID,InvoiceLineDesc,InvoiceLineQuantity,InvoiceLineRate,InvoiceLineAmount,ExchangeRate,FQSaveToCache) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?," &
                                                                     "?,?,?,?,?,?,?)"

                            'Add Customer - Link Contract to Customer if exists, otherwise link Customer to QuickBooks Customer File
                            'Customer file in QuickBooks linked to other files - eg a contract links to Customer.  Payments link to contract not customer
                            ' When Contract is present the line is linked to the job under the
                            ' customer. Otherwise it is linked to the customer record itself.
                            If IsNothing(m_dtDataToExport.Columns("Contract")) = False AndAlso IsDBNull(drQBRecordData("Contract")) = False Then
                                lodbcCustomer = New OdbcParameter("@Customer", Me.GetJobListID(drQBRecordData("Contract"), drQBRecordData("Customer")))        'Customer attached to the Job using Parent List ID
                            Else
                                ' An invoice always gets a customer reference. When no contract
                                ' applies, the Customer value is looked up directly, and an
                                ' unknown value stops the export at this row.
                                lodbcCustomer = New OdbcParameter("@Customer", Me.GetCustomerListID(drQBRecordData("Customer")))
                            End If

                            'Add AccountCode
                            Dim lodbcARAccountRefListID As New OdbcParameter("@ARAccountRefListID", Me.GetAccountCodesListID(drQBRecordData("AccountCode")))

                            'Add Invoice Date
                            Dim lodbcTxnDate As New OdbcParameter("@TxnDate", "{d'" & Format(Date.Parse(drQBRecordData("InvoiceDate")), "yyyy-MM-dd") & "'}")

                            'Add Name - Invoice Number
                            Dim lodbcRefNumber As New OdbcParameter("@RefNumber", drQBRecordData("Name"))

                            'Add CustomerBillingAddress
                            Dim lodbcBillAddressAddr1 As New OdbcParameter("@BillAddressAddr1", drQBRecordData("CustomerBillingAddressLine1"))
                            ' Address lines, PONumber and Notes are passed as the raw column
                            ' values. A DBNull in the row is therefore sent as a database null
                            ' rather than as an empty string.
                            Dim lodbcBillAddressAddr2 As New OdbcParameter("@BillAddressAddr2", drQBRecordData("CustomerBillingAddressLine2"))
                            Dim lodbcBillAddressAddr3 As New OdbcParameter("@BillAddressAddr3", drQBRecordData("CustomerBillingAddressLine3"))
                            Dim lodbcBillAddressAddr4 As New OdbcParameter("@BillAddressAddr4", drQBRecordData("CustomerBillingAddressLine4"))
                            Dim lodbcBillAddressPostcode As New OdbcParameter("@BillAddressPostalCode", drQBRecordData("CustomerBillingAddressPostCode"))

                            'Add CustomerDeliveryAddress
                            Dim lodbcShipAddressAddr1 As New OdbcParameter("@ShipAddressAddr1", drQBRecordData("CustomerDeliveryAddressLine1"))
                            Dim lodbcShipAddressAddr2 As New OdbcParameter("@ShipAddressAddr2", drQBRecordData("CustomerDeliveryAddressLine2"))
                            Dim lodbcShipAddressAddr3 As New OdbcParameter("@ShipAddressAddr3", drQBRecordData("CustomerDeliveryAddressLine3"))
                            Dim lodbcShipAddressAddr4 As New OdbcParameter("@ShipAddressAddr4", drQBRecordData("CustomerDeliveryAddressLine4"))
                            Dim lodbcShipAddressPostcode As New OdbcParameter("@ShipAddressPostalCode", drQBRecordData("CustomerDeliveryAddressPostCode"))

                            'Add PONumber
                            Dim lodbcPONumber As New OdbcParameter("@PONumber", drQBRecordData("PONumber"))

                            'Add Payment Terms
                            Dim lodbcTermsRefListID As New OdbcParameter("@TermsRefListID", Me.GetPaymentTermsListID(drQBRecordData("PaymentTerms")))

                            'Add DueDate
                            Dim lodbcShipDate As New OdbcParameter("@ShipDate", "{d'" & Format(Date.Parse(drQBRecordData("PaymentDueBy")), "yyyy-MM-dd") & "'}")

                            'Add Notes
                            Dim lodbcMemo As New OdbcParameter("@Memo", drQBRecordData("Notes"))

                            'Add LineType - Item Name
                            Dim lodbcInvoiceLineItemRefListID As New OdbcParameter("@InvoiceLineItemRefListID", Me.GetLineItemListID(drQBRecordData("LineType")))

                            'Add TaxCode
                            Dim lodbcInvoiceLineTaxCodeRefListID As New OdbcParameter("@InvoiceLineTaxCodeRefListID", Me.GetItemTaxCodeListID(drQBRecordData("TaxCode")))

                            'Add ItemDescription
                            If IsDBNull(drQBRecordData("ItemName")) = True Then
                                ' Invoices prefer ItemName as the line text and fall back to
                                ' ItemDescription only when ItemName is null, which is the reverse
                                ' of the order used for bills.
                                lodbcLineDescription = New OdbcParameter("@InvoiceLineDesc", drQBRecordData("ItemDescription"))    'Link it with Item Descripotion as Item Name is null
                            Else
                                lodbcLineDescription = New OdbcParameter("@InvoiceLineDesc", drQBRecordData("ItemName"))
                            End If

                            'Add Quantity
                            Dim lodbcInvoiceLineQuantity As New OdbcParameter("@InvoiceLineQuantity", drQBRecordData("Quantity"))

                            'Add Rate
                            Dim lodbcInvoiceLineRate As New OdbcParameter("@InvoiceLineRate", Format(drQBRecordData("Rate"), "0.00"))

                            'Add Amount
                            Dim lodbcInvoiceLineAmount As New OdbcParameter("@InvoiceLineAmount", Format(drQBRecordData("Value"), "0.00"))

                            'Add ExchangeRate
                            Dim lodbcExchangeRate As New OdbcParameter("@ExchangeRate", drQBRecordData("ExchangeRate"))

                            'Add SaveToCache
                            If m_dtDataToExport.Rows.Count = lintRowCount Then    'Last line item
                                ' Same last-row rule as bills: 0 for the final row and 1 for every
                                ' earlier one.
                                lodbcSaveToCache = New OdbcParameter("@FQSaveToCache", 0)
                            Else
                                lodbcSaveToCache = New OdbcParameter("@FQSaveToCache", 1)    'Always 0 to keep data available for reading in the BILLLINERET table
                            End If

                            With lcmdInvoiceCommand
                                .Connection = m_cnQuickBooks
                                .CommandText = lstrSQLValues

                                ' New parameter objects are built for every row, so the collection
                                ' is cleared first. Without the clear, the previous row's 26
                                ' parameters would stay in front of the new ones and would be the
                                ' ones bound to the markers.
                                .Parameters.Clear()
                                .Parameters.AddRange({lodbcCustomer, lodbcARAccountRefListID, lodbcTxnDate, lodbcRefNumber, lodbcBillAddressAddr1, lodbcBillAddressAddr2, lodbcBillAddressAddr3, lodbcBillAddressAddr4, lodbcBillAddressPostcode})
                                .Parameters.AddRange({lodbcShipAddressAddr1, lodbcShipAddressAddr2, lodbcShipAddressAddr3, lodbcShipAddressAddr4, lodbcShipAddressPostcode, lodbcPONumber, lodbcTermsRefListID, lodbcShipDate, lodbcMemo})
                                .Parameters.AddRange({lodbcInvoiceLineItemRefListID, lodbcInvoiceLineTaxCodeRefListID, lodbcLineDescription, lodbcInvoiceLineQuantity, lodbcInvoiceLineRate, lodbcInvoiceLineAmount, lodbcExchangeRate, lodbcSaveToCache})

                                .ExecuteNonQuery()
                            End With

                            ' Kept in step with the row just written, for the last-row test on the
                            ' next pass.
                            lintRowCount += 1
                        Next

                        lcmdInvoiceCommand = Nothing

                    Case enuInterfaceType.Timesheets

                        ' Each time entry is inserted on its own, with no save-to-cache column, so
                        ' rows do not depend on one another.
                        For Each drTable As DataRow In m_dtDataToExport.Rows
                            ' Minutes are rounded to a whole number by Format with '0', so 90.6
                            ' becomes 91. The date parameter carries the text of an ODBC date
                            ' escape built from the parsed TimesheetDate.
                            lstrSQLValues = "INSERT INTO TimeTracking (EntityRefListID,DurationMinutes,TxnDate,CustomerRefListID,ItemServiceRefListID,PayrollItemWageRefListID) VALUES (?,?,?,?,?,?)"

                            'Add Employee
                            Dim lodbcEmployee As New OdbcParameter("@EntityRefListID", Me.GetEmployeeListID(drTable("FirstName"), drTable("LastName")))

                            'Add Minutes
                            Dim lodbcMinutes As New OdbcParameter("@Minutes", Format(drTable("Minutes"), "0"))

                            'Add TimesheetDate
                            Dim lodbcDate As New OdbcParameter("@Date", "{d'" & Format(Date.Parse(drTable("TimesheetDate")), "yyyy-MM-dd") & "'}")

                            'Add CustomerRefListID
                            If IsDBNull(drTable("Customer")) = True Then
                                ' A timesheet row with no customer is sent with an empty ListID.
                                ' When Customer is present, the row is linked to a job, so the
                                ' Contract value is read alongside it.
                                lodbcCustomer = New OdbcParameter("@CustomerRefListID", String.Empty)
                            Else
                                lodbcCustomer = New OdbcParameter("@CustomerRefListID", Me.GetJobListID(drTable("Contract"), drTable("Customer")))
                            End If

                            'Add Service
                            Dim lodbcService As New OdbcParameter("@ItemServiceRefListID", Me.GetItemServiceListID(drTable("Service"), drTable("ServiceType")))

                            'Add PayrollItemWage
                            Dim lodbcPayrollItem As New OdbcParameter("@PayrollItemWageRefListID", Me.GetPayrollItemListID("Hourly Pay"))

                            'Using QB ODBC Driver, the hourly pay rate saved against the employee is ignored when imported from QuickBooks using this interface.

                            With lcmdTimeCommand
                                .Connection = m_cnQuickBooks
                                .CommandText = lstrSQLValues

                                ' Cleared on every row for the same reason as the invoice command:
                                ' the six new parameters must be the only ones bound.
                                .Parameters.Clear()
                                .Parameters.AddRange({lodbcEmployee, lodbcMinutes, lodbcDate, lodbcCustomer, lodbcService, lodbcPayrollItem})

                                .ExecuteNonQuery()
                            End With
                        Next
                        ' The command is dropped after the last time entry. The connection is
                        ' closed by the constructor's Finally.
                        lcmdTimeCommand = Nothing

                End Select

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

#End Region

    End Class

End Namespace
