''' <summary>
''' Abstract business object that wires the inherited data access to addition records. It passes the
''' user name and connection string to the base with two empty strings, names the Addition and
''' Addition_Meta tables, blanks every other table alias including search, and names the six insert,
''' update, delete, search, fetch-by-ID and delete-by-ID procedures.
''' </summary>
Public MustInherit Class Additions
    Inherits Base.BaseBusinessObject

    Private _additions As DataSet

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "Addition"
        TableAlias2 = "Addition_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAlias5 = ""
        TableAlias6 = ""
        TableAlias7 = ""
        TableAlias8 = ""
        TableAlias9 = ""
        TableAlias10 = ""
        TableAliasSearch = ""

        StoredProcInsert = "p_obj_addition_insert"
        StoredProcUpdate = "p_obj_addition_update"
        StoredProcDelete = "p_obj_addition_delete"
        StoredProcSearch = "p_obj_addition_search"
        StoredProcGetByID = "p_obj_addition_getbyid"
        StoredProcDeleteByID = "p_obj_addition_deletebyid"
    End Sub

End Class
