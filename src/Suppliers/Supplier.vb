' Supplier business object that points the shared base class's insert, update, delete, search,
' get, export and import plumbing at supplier stored procedures and tables, then adds
' supplier-specific queries. Each added method builds one stored-procedure call, passes the
' current user name plus its own arguments, and reads back a DataSet. The uniqueness checks judge
' only whether the first result table has rows. GetByID extends the base result by linking
' addresses to their contacts. The constructor sets every alias and procedure name, so the base
' methods depend on it having run.
Imports VelveTra.Base
Imports VelveTra.Support
Namespace Suppliers
    Public Class Supplier
        Inherits VelveTra.Base.BaseBusinessObject
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            ' The tables are known to the base class by these six aliases; GetByID below looks up
            ' the tables named Address and Contact, the same names as aliases 3 and 5.
            TableAlias1 = "Supplier"
            TableAlias2 = "Supplier_Meta"
            TableAlias3 = "Address"
            TableAlias4 = "Address_Meta"
            TableAlias5 = "Contact"
            TableAlias6 = "Contact_Meta"
            TableAliasSearch = "Supplier"
            StoredProcInsert = "p_obj_Supplier_insert"
            StoredProcUpdate = "p_obj_Supplier_update"
            StoredProcDelete = "p_obj_Supplier_delete"
            StoredProcSearch = "p_obj_Supplier_search"
            StoredProcGetByID = "p_obj_Supplier_getbyid"
            StoredProcExport = "p_obj_Supplier_export"
            StoredProcImport = "p_obj_Supplier_import"
            StoredProcDeleteByID = "p_obj_supplier_deletebyid"
        End Sub

        Public Function GetSuppliersList() As DataSet
            'Retrieving all suppliers for the Suppliers combo box
            Dim objDB As New VelveTra.Support.Database("p_obj_lookup_search", Me.ConnectString, True, False, True)

            objDB.Add("@username", Me.UserName)
            objDB.Add("@rows", 0)
            ' The lookup procedure is generic; this name selects the supplier list from it.
            objDB.Add("@name", "SUPPLIER")
            Dim ds As DataSet
            ds = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            ' The rename is skipped when no table comes back, so an empty result is returned
            ' without indexing Tables(0); callers binding the combo box can find the list under
            ' SUPPLIERS.
            If ds.Tables.Count <> 0 Then
                ds.Tables(0).TableName = "SUPPLIERS"
            End If
            Return ds
        End Function

        Public Function UniqueEDIReference(ByVal SupplierID As Integer, ByVal strEDIReference As String) As Boolean
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_unique_edireference", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@SupplierID", SupplierID)
            objDB.Add("@EDIReference", strEDIReference)
            Dim ds As DataSet
            ds = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            ' Any row returned counts as a clash and gives False; only an empty first table gives
            ' True. A result with no tables at all would fail on Tables(0).
            If ds.Tables(0).Rows.Count = 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Follows the same pattern as UniqueEDIReference, checking the reference through the
        ''' roll-reference procedure instead.
        ''' </summary>
        Public Function UniqueRollRefEDIReference(ByVal SupplierID As Integer, ByVal strEDIReference As String) As Boolean
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_unique_rollrefedireference", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@SupplierID", SupplierID)
            objDB.Add("@EDIReference", strEDIReference)
            Dim ds As DataSet
            ds = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            If ds.Tables(0).Rows.Count = 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Function UniquePOEDIReference(ByVal SupplierID As Integer, ByVal strEDIReference As String, ByVal bImport As Boolean) As Boolean
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_unique_purchaseorderedireference", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@SupplierID", SupplierID)
            objDB.Add("@EDIReference", strEDIReference)
            ' The import flag is sent as the @Return parameter, but the answer here is still
            ' decided only by the row count.
            objDB.Add("@Return", bImport)
            Dim ds As DataSet
            ds = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            If ds.Tables(0).Rows.Count = 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function GetByRollReferenceEDIEmail(ByVal strEmail As String) As DataSet
            ' Return supplier
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_getbyrollreference_ediemail", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@Email", strEmail)
            ' The DataSet is passed back unchanged, with no table renaming, so callers must handle
            ' an empty result themselves.
            Return CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)


        End Function
        Public Function GetByEDIEmail(ByVal strEmail As String) As DataSet
            ' Return supplier
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_getby_ediemail", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@Email", strEmail)
            Return CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)


        End Function
        Public Function GetByPurchaseOrderEDIEmail(ByVal strEmail As String) As DataSet
            ' Return supplier
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_getbypurchaseorder_ediemail", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@Email", strEmail)
            Return CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)


        End Function
        Public Function GetByEDIReference(ByVal strEDIReference As String) As String
            Dim objDB As New VelveTra.Support.Database("p_obj_supplier_getbyedireference", Me.ConnectString, True, False, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@EDIReference", strEDIReference)
            ' Reads Name from the first row of the first table. When no supplier matches, Rows(0)
            ' does not exist and an exception is thrown rather than an empty string returned; a
            ' null Name also fails in CStr.
            Return CStr(CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet).Tables(0).Rows(0).Item("Name"))


        End Function
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            'Refer to the base interface
            'Retrieving the complete data for the specified Supplier ID
            Dim ds As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
            ' Creates a relation named Contact from Address.AddressID to Contact.AddressID, so
            ' each address row can reach its contacts through GetChildRows. Add throws if either
            ' table or column is missing, or if a relation with this name is already in the set.
            ds.Relations.Add("Contact", ds.Tables("Address").Columns("AddressID"), ds.Tables("Contact").Columns("AddressID"))
            Return ds
        End Function

    End Class
End Namespace
