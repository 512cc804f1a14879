' Stores and reads CAD interface records, keeping their custom fields separate from the main
' record. On save, Insert and Update take the CustomFields table out of the caller's DataSet. They
' then send the record XML, its Script value and the custom-field XML to the database as separate
' parameters. GetByID does the reverse: it parses the XML held in the record's CustomFields column
' back into a CustomFields table at index 2. GetUserFieldData turns one settings row from
' p_obj_userfield_get into a UserFieldInfo table that lists only the active user-defined fields.
Imports ACECustomClaims
Imports VelveTra.Support
Imports ImportWizard.ImportWizard
Namespace CadInterfaces
Public Class CadInterface
    Inherits VelveTra.Base.BaseBusinessObject

#Region "New"
    ''' <summary>
    ''' Fills the table aliases and stored procedure names held by the base class. Insert and Update
    ''' below read StoredProcInsert and StoredProcUpdate, and an empty name makes them skip the
    ''' database call.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "CADInterface" 'aka alias 1
        TableAlias2 = "CADInterface_Meta" 'aka alias 2   
        TableAlias3 = "CustomFields"
        TableAliasSearch = "CADInterface"

        StoredProcInsert = "p_obj_CadInterface_insert" ' Sub = insert
        StoredProcUpdate = "p_obj_CadInterface_update" ' CadInterface = update / if this is empty then insert statement if no update
        StoredProcDelete = "p_obj_CadInterface_delete" ' CadInterface = delete
        StoredProcSearch = "p_obj_CadInterface_search" ' = Search
        StoredProcGetByID = "p_obj_CadInterface_getbyid" ' = select by ID
        StoredProcDeleteByID = "p_obj_cadinterface_deletebyid"
        StoredProcExport = "p_obj_cadinterface_export"
        StoredProcImport = "p_obj_cadinterface_import"
    End Sub

#End Region

#Region "Insert"
    ''' <summary>
    ''' Inserts values into a table
    ''' </summary>
    ''' <param name="tobjDataSet">A DataSet containing one row for the record</param>
    ''' <returns>The ID of the record inserted</returns>
    ''' <remarks>tobjDataSet must contain only columns that can be inserted in this table.</remarks>
    Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
        ' Stays 0 when the insert is skipped, so a caller gets 0 rather than an ID in that case.
        Dim intID As Integer
        Dim objDatabase As Database
        Dim objCustomFieldDataSet As New DataSet
        If StoredProcInsert = "" Then
            'Don't INSERT. Exit subroutine.
        Else
            ' The table is copied before it is removed because a DataTable can belong to only one
            ' DataSet. The removal changes the caller's DataSet, which no longer holds
            ' CustomFields after this call. The input must contain a table named CustomFields.
            objCustomFieldDataSet.Tables.Add(tobjDataSet.Tables("CustomFields").Copy)
            tobjDataSet.Tables.Remove("CustomFields")
            objDatabase = New Database(StoredProcInsert, ConnectString, True, False, True)
            objDatabase.Add("@UserName", UserName)
            ' GetXml runs after the removal, so @XML carries only the main record tables and not
            ' the custom fields.
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            ' Script comes from the first row of the first remaining table, so that table must
            ' have at least one row with a Script column.
            objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
            objDatabase.Add("@CustomFields", objCustomFieldDataSet.GetXml)

            ' The scalar result of the insert procedure is taken as the new record's ID.
            intID = objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End If

        Return intID
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Updates a table
    ''' </summary>
    ''' <param name="tobjDataSet">A DataSet containing one row for the record</param>
    ''' <remarks>tobjDataSet must contain only columns that can be updated in this table.</remarks>
    Public Overrides Sub Update(ByVal tobjDataSet As Object)
        Dim objDatabase As Database
        Dim objCustomFieldDataSet As New DataSet
        If StoredProcUpdate = "" Then
            'Don't update. Exit subroutine.
        Else
            ' tobjDataSet is typed Object, so these calls are late bound. The same split as in
            ' Insert applies: copy CustomFields, remove it from the caller's DataSet, then
            ' serialise the rest.
            objCustomFieldDataSet.Tables.Add(CType(tobjDataSet.Tables("CustomFields"), DataTable).Copy)
            CType(tobjDataSet, DataSet).Tables.Remove("CustomFields")
            objDatabase = New Database(StoredProcUpdate, ConnectString, True, False, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
            objDatabase.Add("@CustomFields", objCustomFieldDataSet.GetXml)

            ' Any scalar returned by the update procedure is discarded.
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End If
    End Sub
#End Region

#Region "GetByID"
    Public Overrides Function GetByID(ByVal tintEntityID As Integer,
                                     Optional ByVal tblnCancelRecentlyUsed As Boolean = False,
                                     Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objCustXmlDocument As New System.Xml.XmlDocument()
        Dim objCustomStringReader As System.IO.StringReader
        Dim objCustomFieldDataSet As New DataSet()
        Dim objDBDataSet As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

        ' Custom fields are parsed only when exactly one record came back. Zero or several rows
        ' leave the DataSet as the base returned it.
        If objDBDataSet.Tables("CADInterface").Rows.Count = 1 Then
            If Not IsDBNull(objDBDataSet.Tables("CADInterface").Rows(0).Item("CustomFields")) Then
                ' The CustomFields column holds XML text. Its InnerXml is read into a separate
                ' DataSet so that ReadXml can infer the CustomFields table schema from the
                ' elements.
                objCustXmlDocument.LoadXml(objDBDataSet.Tables("CADInterface").Rows(0).Item("CustomFields").ToString)
                objCustomStringReader = New System.IO.StringReader(objCustXmlDocument.InnerXml)
                objCustomFieldDataSet.ReadXml(objCustomStringReader)
                ' ReadXml creates a CustomFields table only if the XML has elements by that name,
                ' so the table can be missing.
                If objCustomFieldDataSet.Tables("CustomFields") IsNot Nothing Then
                    ' Adds SystemObjectID when the stored XML lacks it, so the parsed table has
                    ' the same column as the empty table built below.
                    If Not objCustomFieldDataSet.Tables("CustomFields").Columns.Contains("SystemObjectID") Then
                        objCustomFieldDataSet.Tables("CustomFields").Columns.Add("SystemObjectID", GetType(System.Int32))
                    End If
                    ' Copied because the parsed table still belongs to objCustomFieldDataSet.
                    objDBDataSet.Tables.Add(objCustomFieldDataSet.Tables("CustomFields").Copy)
                End If
            End If
        End If

        ' Exactly two tables means no custom-field table was added above, for example when the
        ' CustomFields value was NULL. An empty table with the expected columns is added so
        ' callers still find CustomFields at index 2.
        If objDBDataSet.Tables.Count = 2 Then
            objDBDataSet.Tables.Add()
            objDBDataSet.Tables(2).Columns.Add("ColumnName", GetType(System.String))
            objDBDataSet.Tables(2).Columns.Add("ColumnMapping", GetType(System.String))
            objDBDataSet.Tables(2).Columns.Add("DataType", GetType(System.Byte))
            objDBDataSet.Tables(2).Columns.Add("SystemObjectID", GetType(System.Int32))
        End If
        ' Tables.Add() with no name gives the new table a default name, so index 2 is renamed here
        ' in either case.
        objDBDataSet.Tables(2).TableName = "CustomFields"
        Return objDBDataSet
    End Function
#End Region

    ''' <summary>
    ''' Gets all user fields for a system object
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Overrides Function GetUserFieldData(ByVal SystemObjectID As Integer) As DataSet
        Dim objUserFieldDataSet As New DataSet
        Dim objDatabase As Database
        Dim objUserFieldInfoDataTable As DataTable
        Dim objResultDataSet As New DataSet
        Dim objUserfieldDataRow As DataRow

        Dim objDataRow As DataRow
        Dim intIndex As Integer

        Dim strSystemObjectName As String = String.Empty

        ' Any SystemObjectID outside these four cases leaves the name empty, and that empty name
        ' is still sent to p_obj_userfield_get.
        Select Case SystemObjectID
            Case SystemObjects.ContractMark
                strSystemObjectName = "ContractMark"
            Case SystemObjects.ContractMarkItem
                strSystemObjectName = "ContractMarkItem"
            Case SystemObjects.ContractPrelimMark
                strSystemObjectName = "ContractPrelimMark"
            Case SystemObjects.ItemListing
                strSystemObjectName = "ItemListing"
        End Select

        objDatabase = New Database("p_obj_userfield_get", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@SystemObjectName", strSystemObjectName)

        objUserFieldDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objUserFieldInfoDataTable = New DataTable("UserFieldInfo")
        objUserFieldInfoDataTable.Columns.Add("Label", GetType(System.String))
        objUserFieldInfoDataTable.Columns.Add("Value", GetType(System.String))
        objUserFieldInfoDataTable.Columns.Add("DataType", GetType(System.String))
        objUserFieldInfoDataTable.Columns.Add("ColumnName", GetType(System.String))
        objUserFieldInfoDataTable.Columns.Add("Mandatory", GetType(System.Boolean))
        objUserFieldInfoDataTable.Columns.Add("ColumnMapping", GetType(System.String))
        objUserFieldInfoDataTable.Columns.Add("SystemObjectID", GetType(System.Int32))

        ' With no settings row, only the empty UserFieldInfo schema is returned.
        If objUserFieldDataSet.Tables(0).Rows.Count = 0 Then
            ' Return Empty DataSet with schema for UserFieldInfo
            objResultDataSet.Tables.Add(objUserFieldInfoDataTable)
            Return objResultDataSet
        Else
            ' For the first row of the table UserFieldList. (Values are in one row)
            objUserfieldDataRow = objUserFieldDataSet.Tables(0).Rows(0)

            '1) STRING
            For intIndex = 1 To 22
                ' Each slot reads three columns built from the group name and slot number, for
                ' example String3Active, String3Label and String3Mandatory. Slots run 1 to 22 for
                ' String, 1 to 8 for Float, 1 to 6 for DateTime and 1 to 4 for Bool.
                If CBool(objUserfieldDataRow.Item("String" & CStr(intIndex) & "Active")) = True Then
                    objDataRow = objUserFieldInfoDataTable.NewRow
                    objDataRow.Item("Label") = objUserfieldDataRow.Item("String" & CStr(intIndex) & "Label")
                    objDataRow.Item("ColumnName") = "String" & CStr(intIndex)
                    ' The DataType codes are 1 for String, 2 for Float, 3 for DateTime and 4 for
                    ' Bool, stored as text because the column is a String. Value and ColumnMapping
                    ' are left unset.
                    objDataRow.Item("DataType") = 1
                    objDataRow.Item("Mandatory") = objUserfieldDataRow.Item("String" & CStr(intIndex) & "Mandatory")
                    objUserFieldInfoDataTable.Rows.Add(objDataRow)
                End If
            Next

            '2) FLOAT
            For intIndex = 1 To 8
                ' Rows are added grouped by type and then by slot number. If only String2 and
                ' Float1 are active, the table holds String2 with DataType "1" first, then Float1
                ' with DataType "2".
                If CBool(objUserfieldDataRow.Item("Float" & CStr(intIndex) & "Active")) = True Then
                    objDataRow = objUserFieldInfoDataTable.NewRow
                    objDataRow.Item("Label") = objUserfieldDataRow.Item("Float" & CStr(intIndex) & "Label")
                    objDataRow.Item("ColumnName") = "Float" & CStr(intIndex)
                    objDataRow.Item("DataType") = 2
                    objDataRow.Item("Mandatory") = objUserfieldDataRow.Item("Float" & CStr(intIndex) & "Mandatory")
                    objUserFieldInfoDataTable.Rows.Add(objDataRow)
                End If
            Next

            '3) DATETIME
            For intIndex = 1 To 6
                If CBool(objUserfieldDataRow.Item("DateTime" & CStr(intIndex) & "Active")) = True Then
                    objDataRow = objUserFieldInfoDataTable.NewRow
                    objDataRow.Item("Label") = objUserfieldDataRow.Item("DateTime" & CStr(intIndex) & "Label")
                    objDataRow.Item("ColumnName") = "DateTime" & CStr(intIndex)
                    objDataRow.Item("DataType") = 3
                    objDataRow.Item("Mandatory") = objUserfieldDataRow.Item("DateTime" & CStr(intIndex) & "Mandatory")
                    objUserFieldInfoDataTable.Rows.Add(objDataRow)
                End If
            Next
            '4) BOOLEAN
            For intIndex = 1 To 4
                If CBool(objUserfieldDataRow.Item("Bool" & CStr(intIndex) & "Active")) = True Then
                    objDataRow = objUserFieldInfoDataTable.NewRow
                    objDataRow.Item("Label") = objUserfieldDataRow.Item("Bool" & CStr(intIndex) & "Label")
                    objDataRow.Item("ColumnName") = "Bool" & CStr(intIndex)
                    objDataRow.Item("DataType") = 4
                    objDataRow.Item("Mandatory") = objUserfieldDataRow.Item("Bool" & CStr(intIndex) & "Mandatory")
                    objUserFieldInfoDataTable.Rows.Add(objDataRow)
                End If
            Next

            'Add the object ID for use later
            For Each dlrow As DataRow In objUserFieldInfoDataTable.Rows
                ' Every row gets the requested SystemObjectID, including the ID that had no name
                ' mapped above.
                dlrow("SystemObjectID") = SystemObjectID
            Next

            objResultDataSet.Tables.Add(objUserFieldInfoDataTable)
            Return objResultDataSet
        End If
    End Function

End Class
End Namespace
