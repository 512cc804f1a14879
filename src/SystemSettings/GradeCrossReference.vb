' Sets up the grade cross reference business object, naming its table and _Meta companion. It
' fills in only the export and import procedure names, leaving the insert, update, delete, search
' and get-by-id names blank.
Imports VelveTra.Base

Namespace SystemSettings
    Public Class GradeCrossReference
        Inherits BaseBusinessObject
#Region "New"
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            Me.TableAlias1 = "GradeCrossReference"
            Me.TableAlias2 = "GradeCrossReference_Meta"
            Me.TableAliasSearch = "GradeCrossReference"

            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = ""
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = ""
            Me.StoredProcExport = "p_obj_gradecrossreference_export"
            Me.StoredProcImport = "p_obj_gradecrossreference_import"

        End Sub
#End Region

    End Class

End Namespace
