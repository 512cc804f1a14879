' Reads system information. The constructor sets TableAlias1 to SystemInfo and blanks the other
' aliases and procedure names, and GetInfo runs p_obj_system_About and returns its DataSet without
' renaming anything.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
    Public Class SystemAbout
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)

            Me.TableAlias1 = "SystemInfo"
            Me.TableAlias2 = ""

            Me.TableAliasSearch = ""

            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = ""
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = ""
        End Sub

        ''' <summary>
        ''' Retrieves system version data
        ''' </summary>
        ''' <returns>DataSet</returns>
        Public Function GetInfo() As DataSet
            ' No parameters are added, not even the user name that every other procedure call in
            ' these classes receives.
            Dim ldb_database As New Database("p_obj_system_About", ConnectString, True, False, True)
            Return CType(ldb_database.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Function

    End Class
End Namespace
