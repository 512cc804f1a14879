' Collects administrative calls against the server: database backup, dongle checks through an
' extended procedure in master, grade import from an XML file, licence lookup, installation and
' server information, and name-to-ID lookup for business objects. Each method builds its own
' Database call and none uses the table aliases or standard procedure names, which the constructor
' leaves empty. Several procedures are called without the user name. The licence methods always
' send the fixed user name Admin with id 0.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

Namespace SystemSettings

    Public Class SystemTools

        Inherits BaseBusinessObject

#Region " Constants "

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = ""
            Me.TableAlias2 = ""
            Me.TableAliasSearch = ""
            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = ""
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = ""

        End Sub

#End Region

        ''' <summary>
        ''' Sends the file name and the name of the machine running this code, taken from
        ''' Environment.MachineName, which need not be the database server. The result is the first
        ''' cell of the first table as a string.
        ''' </summary>
        Public Function BackupDatabase(ByVal tsrBackupFile As String) As String

            Dim mstrServerName As String = System.Environment.MachineName
            Dim mPD As New Database("p_obj_systemtools_backup_database", Me.ConnectString, True, False, True)
            mPD.Add("@UserName", Me.UserName)
            mPD.Add("@FileName", tsrBackupFile)
            mPD.Add("@ServerName", mstrServerName)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            BackupDatabase = CStr(mDS.Tables(0).Rows(0).Item(0))

        End Function

        ''' <summary>
        ''' Runs master..sp_help on xp_dongle first, then calls master..xp_dongle with the program
        ''' ID and the GUID sent through AddVarchar, returning that call's data set unchanged.
        ''' </summary>
        Public Function ValidateDongleSecurity( _
            ByVal tintProgID As Short, _
            ByVal tstrGUID As String _
         ) As System.Data.DataSet


            'check to see if the extended_stored_procedure is there
            Dim mPDCheck As New Database("master..sp_help", Me.ConnectString, True, False, True)
            mPDCheck.Add("@objname", "xp_dongle")
            Dim mDSCheck As DataSet = CType(mPDCheck.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Dim mPD As New Database("master..xp_dongle", Me.ConnectString, True, False, True)
            mPD.Add("@progid", tintProgID)
            mPD.AddVarchar("@guid", tstrGUID)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return mDS


        End Function

        ''' <summary>
        ''' Sends exactly the same calls and parameters as ValidateDongleSecurity, so both return
        ''' the same result for the same program ID and GUID.
        ''' </summary>
        Public Function WriteDongleSecurity( _
                ByVal tintProgID As Short, _
                ByVal tstrGUID As String _
             ) As System.Data.DataSet


            'check to see if the extended_stored_procedure is there
            Dim mPDCheck As New Database("master..sp_help", Me.ConnectString, True, False, True)
            mPDCheck.Add("@objname", "xp_dongle")
            Dim mDSCheck As DataSet = CType(mPDCheck.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Dim mPD As New Database("master..xp_dongle", Me.ConnectString, True, False, True)
            mPD.Add("@progid", tintProgID)
            mPD.AddVarchar("@guid", tstrGUID)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return mDS


        End Function

        Public Sub ImportStruCadGrades(ByVal tstrGradeXMLFile As String, ByVal tintRegionID As Integer)

            Dim mxmlDoc As New XmlDocument
            ' Clearing XmlResolver stops Load from fetching external DTDs or entities named in the
            ' file. The loaded document is then sent whole, as InnerXml, with the region ID.
            mxmlDoc.XmlResolver = Nothing
            mxmlDoc.Load(tstrGradeXMLFile)

            'Pass the XML to the Import Stored Procedure
            Dim mPD As New Database("p_obj_systemtools_import_strucad_grades", Me.ConnectString, True, False, True)
            mPD.Add("@UserName", Me.UserName)
            mPD.Add("@RegionID", tintRegionID)
            mPD.Add("@XML", mxmlDoc.InnerXml)
            mPD.Execute(Database.ResultType.Scalar, False, True)

            mxmlDoc = Nothing


        End Sub

        ''' <summary>
        ''' Runs without any parameters, not even the user name, and returns the procedure's tables
        ''' with their names unchanged.
        ''' </summary>
        Public Function GetSystemDetails() As DataSet

            Dim mPD As New Database("p_obj_system_details", Me.ConnectString, True, False, True)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return mDS

        End Function

        Public Function GetServerDatabases() As DataTable

            ' Runs the query through sp_executesql, then drops master, tempdb, msdb and model and
            ' sorts by name; for master, Sales and Archive the result is Archive then Sales.
            Dim mPD As New Database("master..sp_executesql", Me.ConnectString, True, False, True)
            mPD.Add("@statement", "SELECT name FROM master.sys.sysdatabases")
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Dim mView As New DataView(mDS.Tables(0), "name not in ('master','tempdb','msdb','model')", "name", DataViewRowState.CurrentRows)
            Dim mDT As DataTable = mView.ToTable

            ' Copies the filtered rows into a new table with a single untyped name column.
            Dim mNewDT As New DataTable
            mNewDT.Columns.Add("name")
            For Each mDR As DataRow In mDT.Rows
                Dim mNewDR As DataRow = mNewDT.NewRow()
                mNewDR("name") = mDR("name")
                mNewDT.Rows.Add(mNewDR)
            Next

            Return mNewDT

        End Function

        ''' <summary>
        ''' Three overloads call the same procedure, adding Version and then HotFixVersion as the
        ''' arguments grow; each renames the first table InstallationLog.
        ''' </summary>
        Public Function GetServerInstallationLog() As DataSet

            Dim mPD As New Database("p_sup_get_installation_log", Me.ConnectString, True, False, True)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            mDS.Tables(0).TableName = "InstallationLog"
            Return mDS

        End Function

        Public Function GetServerInstallationLog(ByVal pVersion As String) As DataSet

            Dim mPD As New Database("p_sup_get_installation_log", Me.ConnectString, True, False, True)
            mPD.Add("@Version", pVersion)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            mDS.Tables(0).TableName = "InstallationLog"
            Return mDS

        End Function

        Public Function GetServerInstallationLog(ByVal pVersion As String, ByVal pHotfixNumber As Integer) As DataSet

            Dim mPD As New Database("p_sup_get_installation_log", Me.ConnectString, True, False, True)
            mPD.Add("@Version", pVersion)
            mPD.Add("@HotFixVersion", pHotfixNumber)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            mDS.Tables(0).TableName = "InstallationLog"
            Return mDS

        End Function
        Public Function GetLastInstalled() As DataSet

            Dim mPD As New Database("p_sup_get_last_installed_version", Me.ConnectString, True, False, True)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            mDS.Tables(0).TableName = "LastInstalled"
            Return mDS

        End Function

        Public Function GetServerInformation() As DataSet

            Dim mPD As New Database("p_sup_get_server_info", Me.ConnectString, True, False, True)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' Expects at least two tables: the first is named ServerInfo and the second
            ' FixedDriveInfo.
            mDS.Tables(0).TableName = "ServerInfo"
            mDS.Tables(1).TableName = "FixedDriveInfo"
            Return mDS

        End Function

        ''' <summary>
        ''' Scans the returned tables, comparing the Value in each first row with the key regardless
        ''' of case, and returns that row's Data trimmed. For key "seats" and a row with Value SEATS
        ''' and Data " 10 ", it returns "10". No match, or any exception, returns an empty string.
        ''' </summary>
        Public Function GetLicenceDetails(ByVal pKey As String) As String

            Try
                Dim mPD As New Database("p_obj_Licence_getbyid", Me.ConnectString, True, False, True)
                mPD.Add("@UserName", "Admin")
                mPD.Add("@id", 0)
                Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
                'Search for the key and return it's data if we can find it
                Dim intCount As Integer
                For intCount = 0 To mDS.Tables.Count
                    If UCase(mDS.Tables(intCount).Rows(0).Item("Value")) = pKey.ToUpper Then
                        Return Trim(CType(mDS.Tables(intCount).Rows(0).Item("Data"), String))
                    End If
                Next

                Return ""

            Catch ex As Exception
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Returns the same licence data set as the keyed overload, without searching it.
        ''' </summary>
        Public Function GetLicenceDetails() As System.Data.DataSet

            Dim mPD As New Database("p_obj_Licence_getbyid", Me.ConnectString, True, False, True)
            mPD.Add("@UserName", "Admin")
            mPD.Add("@id", 0)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)


            Return mDS

        End Function

        ''' <summary>
        ''' Sends only the two names, with no user name, and converts the scalar result with CInt.
        ''' </summary>
        Public Function GetBusinessObjectIDFromName(ByVal ObjectName As String, ByVal BusinessObjectName As String) As Integer

            Dim mPD As New Database("p_obj_systemobject_get_id_from_name", Me.ConnectString, True, False, True)
            mPD.Add("@ObjectName", ObjectName)
            mPD.Add("@BusinessObjectName", BusinessObjectName)
            Dim mintReturnValue As Integer = CInt(mPD.Execute(Database.ResultType.Scalar, False, True))
            Return mintReturnValue

        End Function

    End Class

End Namespace
