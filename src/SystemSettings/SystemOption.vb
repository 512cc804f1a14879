' Reads and writes system option rows: the full listing, setting one option's value, fetching one
' option, and single values such as the database version, client supported versions and currency
' code. GetDBVersion and GetClientSupportedVersions both run the get-all procedure and filter its
' first table in memory by SystemOptionID. Both fall back to the string "0" when no row matches.
' Every call passes the user name given at construction.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

    Public Class SystemOption

        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "SystemOption"
            Me.TableAlias2 = "SystemOption_Meta"
            Me.TableAliasSearch = "SystemOption"
            Me.StoredProcInsert = "p_obj_SystemOption_insert"
            Me.StoredProcUpdate = "p_obj_SystemOption_update"
            Me.StoredProcDelete = "p_obj_SystemOption_delete"
            Me.StoredProcSearch = "p_obj_SystemOption_search"
            Me.StoredProcGetByID = "p_obj_SystemOption_getbyid"

        End Sub

        ''' <summary>
        ''' Names the data set SystemOptionObject from TableAlias1 before handing it to the base
        ''' class's RenameDataTables.
        ''' </summary>
        Public Function GetAll() As DataSet

            Dim mobjDatabase As New Database("p_obj_systemoption_getall", Me.ConnectString, True, False, True)

            mobjDatabase.Add("@username", Me.UserName)
            Dim mobjDataSet As DataSet

            mobjDataSet = CType(mobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            mobjDataSet.DataSetName = TableAlias1 + "Object"

            Me.RenameDataTables(mobjDataSet)

            Return mobjDataSet

        End Function
        ''' <summary>
        ''' Sends the option ID and the new value as a string; the procedure's scalar result is
        ''' discarded.
        ''' </summary>
        Public Sub SetValue(ByVal tnSystemOptionID As Integer, ByVal tcNewValue As String)

            Dim mobjDatabase As New Database("p_obj_systemoption_set_value", Me.ConnectString, True, False, True)

            mobjDatabase.Add("@UserName", Me.UserName)
            mobjDatabase.Add("@id", tnSystemOptionID)
            mobjDatabase.Add("@value", tcNewValue)

            mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Function GetDBVersion() As String

            Dim mobjDatabase As New Database("p_obj_systemoption_getall", Me.ConnectString, True, False, True)
            mobjDatabase.Add("@UserName", Me.UserName)
            Dim mobjDataSet As DataSet = CType(mobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' Filters in memory rather than in SQL. Of all option rows, the view keeps only
            ' SystemOptionID 0 and returns its Value column as a string, or "0" when that row is
            ' absent.
            Dim mobjView As New DataView(mobjDataSet.Tables(0))
            mobjView.RowFilter = "SystemOptionID = 0"
            If mobjView.Count > 0 Then
                GetDBVersion = CType(mobjView(0)("Value"), String)
            Else
                GetDBVersion = "0"
            End If

        End Function
        Public Function GetClientSupportedVersions() As String

            Dim mobjDatabase As New Database("p_obj_systemoption_getall", Me.ConnectString, True, False, True)
            mobjDatabase.Add("@UserName", Me.UserName)
            Dim mobjDataSet As DataSet = CType(mobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Dim mobjView As New DataView(mobjDataSet.Tables(0))
            ' Same pattern as GetDBVersion with SystemOptionID 95; for example, a row with ID 95
            ' and Value "abc" returns "abc", and no such row returns "0".
            mobjView.RowFilter = "SystemOptionID = 95"
            If mobjView.Count > 0 Then
                GetClientSupportedVersions = CType(mobjView(0)("Value"), String)
            Else
                GetClientSupportedVersions = "0"
            End If

        End Function
        Public Function GetSystemCurrencyCode() As String

            Dim mobjDatabase As New Database("p_obj_systemoption_getcurrency", Me.ConnectString, True, False, True)
            mobjDatabase.Add("@UserName", Me.UserName)
            Dim mobjDataSet As DataSet = CType(mobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' Reads the second column (index 1) of the first row rather than a named column, so
            ' the procedure's column order decides the result. No rows gives an empty string.
            If mobjDataSet.Tables(0).Rows.Count > 0 Then
                GetSystemCurrencyCode = CStr(mobjDataSet.Tables(0).Rows(0)(1))
            Else
                GetSystemCurrencyCode = ""
            End If

        End Function
        Public Function GetSpecificOption(ByVal pOptionID As Integer) As DataSet
            ' Any exception from building or running the call is swallowed and Nothing is
            ' returned, so callers must test for Nothing rather than catch.
            Try

                Dim mobjDatabase As New Database("p_obj_systemoption_getoptionbyid", Me.ConnectString, True, False, True)
                mobjDatabase.Add("@UserName", Me.UserName)
                mobjDatabase.Add("@id", pOptionID)
                Dim mobjDataSet As DataSet = CType(mobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
                Return mobjDataSet
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


    End Class

End Namespace
