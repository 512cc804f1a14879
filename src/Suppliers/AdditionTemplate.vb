' Business object for addition templates. The constructor names the AdditionTemplate table and its
' meta table, blanks the other aliases and the export and import procedures, and names the insert,
' update, delete, search, fetch-by-ID and delete-by-ID procedures that the base class runs.
Option Explicit On

Imports VelveTra.Base
Imports VelveTra.Support

Namespace Suppliers
Public Class AdditionTemplate
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "AdditionTemplate"
        TableAlias2 = "AdditionTemplate_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAlias5 = ""
        TableAlias6 = ""
        TableAliasSearch = "AdditionTemplate"
        StoredProcInsert = "p_obj_additiontemplate_insert"
        StoredProcUpdate = "p_obj_additiontemplate_update"
        StoredProcDelete = "p_obj_additiontemplate_delete"
        StoredProcSearch = "p_obj_additiontemplate_search"
        StoredProcGetByID = "p_obj_additiontemplate_getbyid"
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = "p_obj_additiontemplate_deletebyid"

    End Sub

    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer


        Dim mdb As Database 'Database Object
        mdb = New Database("p_obj_additiontemplate_save_as_new", Me.ConnectString, True, False, True)
        mdb.Add("@username", Me.UserName)
        mdb.Add("@XML", pobjDataSet.GetXml())
        SaveAsNew = mdb.Execute(Database.ResultType.Scalar, False, True)

    End Function

End Class
End Namespace
