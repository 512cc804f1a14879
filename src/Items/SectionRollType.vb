' Configures the section roll type business object with only the update and get-by-id procedures
' named. Insert, delete, search, delete-by-id, export and import are set to empty strings, and all
' other members come from BaseBusinessObject.
Imports BrivoRix.ClientServices
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Items
    Public Class SectionRollType
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "SectionRollType"
            TableAlias2 = "SectionRollType_Meta"
            TableAliasSearch = "SectionRollType"
            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_sectionrolltype_update"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_sectionrolltype_getbyid"
            StoredProcDeleteByID = ""
            StoredProcExport = ""
            StoredProcImport = ""
        End Sub
    End Class
End Namespace
