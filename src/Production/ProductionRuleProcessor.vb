' Stores production rule processor records using the same Insert and Update pattern as the
' required task extractor: the DataSet goes to the procedure both as XML and, separately, as the
' Script value of its first row. Each override does nothing when its procedure name is empty.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Xml
Imports System.Data

Namespace Production

    Public Class ProductionRuleProcessor
        Inherits BaseBusinessObject

#Region "Constructors"

        Public Sub New(tstrUserName As String, tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ProductionRuleProcessor"
            TableAlias2 = "ProductionRuleProcessor_Meta"
            TableAliasSearch = "ProductionRuleProcessor"
            StoredProcInsert = "p_obj_productionruleprocessor_insert"
            StoredProcUpdate = "p_obj_productionruleprocessor_update"
            StoredProcDelete = "p_obj_productionruleprocessor_delete"
            StoredProcSearch = "p_obj_productionruleprocessor_search"
            StoredProcGetByID = "p_obj_productionruleprocessor_getbyid"
            StoredProcDeleteByID = "p_obj_productionruleprocessor_deletebyid"
        End Sub

#End Region

#Region "Data Access"

        Public Overloads Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            If StoredProcInsert <> "" Then
                Dim objDatabase As New Database(StoredProcInsert, ConnectString)
                objDatabase.Add("@UserName", UserName)
                objDatabase.Add("@XML", tobjDataSet.GetXml())
                ' Rows(0) fails if the first table has no rows, and a missing Script column fails
                ' before any procedure is called.
                objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0)("Script"))
                Insert = CInt(objDatabase.Execute(Database.ResultType.Scalar, False))
            End If
        End Function

        ''' <summary>
        ''' Takes Object, so GetXml and Tables bind late; the call runs only for its effect and the
        ''' scalar result is dropped.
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

    End Class

End Namespace
