' Stores production required task extractor records and reads a three-table list of contracts,
' marks and mark items from the test items procedure. The Insert and Update overrides send the
' DataSet to the procedures named in the constructor, both as XML and with its Script value as a
' separate parameter.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Xml
Imports System.Data

Namespace Production

    Public Class ProductionRequiredTaskExtractor
        Inherits BaseBusinessObject

#Region "Constructors"

        Public Sub New(tstrUserName As String, tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ProductionRequiredTaskExtractor"
            TableAlias2 = "ProductionRequiredTaskExtractor_Meta"
            TableAliasSearch = "ProductionRequiredTaskExtractor"
            StoredProcInsert = "p_obj_productionrequiredtaskextractor_insert"
            StoredProcUpdate = "p_obj_productionrequiredtaskextractor_update"
            StoredProcDelete = "p_obj_productionrequiredtaskextractor_delete"
            StoredProcSearch = "p_obj_productionrequiredtaskextractor_search"
            StoredProcGetByID = "p_obj_productionrequiredtaskextractor_getbyid"
            StoredProcDeleteByID = "p_obj_productionrequiredtaskextractor_deletebyid"
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Sends the XML plus the Script column of the first row of the first table, so that table
        ''' needs at least one row and a Script column. If StoredProcInsert is empty nothing runs
        ''' and the function returns 0, the Integer default; otherwise the scalar result goes
        ''' through CInt.
        ''' </summary>
        Public Overloads Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            If StoredProcInsert <> "" Then
                Dim objDatabase As New Database(StoredProcInsert, ConnectString)
                objDatabase.Add("@UserName", UserName)
                objDatabase.Add("@XML", tobjDataSet.GetXml())
                objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0)("Script"))
                Insert = CInt(objDatabase.Execute(Database.ResultType.Scalar, False))
            End If
        End Function

        ''' <summary>
        ''' The parameter is typed As Object, so GetXml and Tables are bound late at run time, and
        ''' an object without them fails only when this runs.
        ''' </summary>
        Public Overloads Overrides Sub Update(ByVal tobjDataSet As Object)
            If StoredProcUpdate <> "" Then
                Dim objDatabase As New Database(StoredProcUpdate, ConnectString)
                objDatabase.Add("@UserName", UserName)
                objDatabase.Add("@XML", tobjDataSet.GetXml())
                objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0)("Script"))
                objDatabase.Execute(Database.ResultType.Scalar, False)
            End If
        End Sub

#End Region


#Region "Methods"

        Public Function GetTestItemList(ContractID As Integer, MarkID As Integer) As DataSet

            Dim objDatabase As New Database("p_obj_productionrequiredtask_gettestitems", ConnectString)
            Dim objDataSet As DataSet

            objDatabase.Add("@UserName", UserName)

            ' MarkID is sent only when ContractID is also positive: ContractID 0 with MarkID 5
            ' sends just @UserName, while ContractID 3 with MarkID 5 sends both IDs.
            If ContractID > 0 Then
                objDatabase.Add("@ContractID", ContractID)
                If MarkID > 0 Then
                    objDatabase.Add("@MarkID", MarkID)
                End If
            End If

            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)

            ' The procedure must return at least three result sets for these renames to succeed.
            objDataSet.Tables(0).TableName = "Contract"
            objDataSet.Tables(1).TableName = "Mark"
            objDataSet.Tables(2).TableName = "MarkItem"

            Return objDataSet

        End Function

#End Region

    End Class

End Namespace
