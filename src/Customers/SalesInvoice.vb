' Sales invoices and their item lines are read through stored procedures, and contract and
' QS-analysis marks are fetched for an invoice. Each method opens a fresh Database command, adds
' the user name first and executes it. Where callers expect named tables, result tables are
' renamed by position, so the order in which each procedure returns its results is part of the
' contract. Milestone filters are sent only when the ID is positive.
Option Strict Off

Namespace Customers

    Public Class SalesInvoice
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.DeleteMetadataOnSave = False

            Me.TableAlias1 = "SalesInvoice"
            Me.TableAlias2 = "SalesInvoice_Meta"
            Me.TableAlias3 = "SalesInvoiceItem"
            Me.TableAlias4 = "SalesInvoiceItem_Meta"

            Me.TableAliasSearch = "SalesInvoice"

            ' The insert procedure named here belongs to the salesorderdelivery group, while the
            ' other four names follow the SalesInvoice pattern.
            Me.StoredProcInsert = "p_obj_salesorderdelivery_createinvoice"
            Me.StoredProcUpdate = "p_obj_SalesInvoice_update"
            Me.StoredProcDelete = "p_obj_SalesInvoice_delete"
            Me.StoredProcSearch = "p_obj_SalesInvoice_search"
            Me.StoredProcGetByID = "p_obj_SalesInvoice_getbyid"
            Me.StoredProcDeleteByID = "p_obj_SalesInvoice_deletebyid"

        End Sub

        Public Function GetSalesInvoiceLines(ByVal pSalesInvoiceID As Integer) As DataSet

            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesinvoice_getlines", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@SalesInvoiceID", pSalesInvoiceID)
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            ' Renaming by position assumes lines come first and their metadata second, matching
            ' TableAlias3 and TableAlias4; fewer than two result tables makes this throw.
            objDataSet.Tables(0).TableName = "SalesInvoiceItem"
            objDataSet.Tables(1).TableName = "SalesInvoiceItem_Meta"

            Return objDataSet

        End Function

        Public Function GetContractMarks(ByVal pContractID As Integer, pSalesInvoiceID As Integer, ByVal pMilestoneID As Integer) As DataSet

            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesinvoice_getcontractmarks", ConnectString, True, False)

            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@ID", pContractID)
            objDatabase.Add("@SalesInvoiceID", pSalesInvoiceID)

            ' Zero or a negative ID leaves the parameter out so the procedure's default applies;
            ' e.g. pMilestoneID = 0 sends only @UserName, @ID and @SalesInvoiceID.
            If pMilestoneID > 0 Then
                objDatabase.Add("@ContractInvoiceScheduleID", pMilestoneID)
            End If

            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            ' Only the first result table is named; any further tables keep the names Execute gave
            ' them.
            objDataSet.Tables(0).TableName = "ContractMarks"

            Return objDataSet

        End Function

        Public Function GetQSAnalysisMarks(ByVal pSalesInvoiceID As Integer, ByVal pQSAnalysisID As Integer, ByVal pQSAnalysisCategories As DataSet, ByVal pInvoiceMilestone As Integer) As DataSet

            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesinvoice_getqsanalysismarks", ConnectString, True, False)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@SalesInvoiceID", pSalesInvoiceID)
            objDatabase.Add("@QSAnalysisID", pQSAnalysisID)
            ' GetXml serialises the whole categories DataSet, every table and row, into one XML
            ' string; passing Nothing throws before the command runs.
            objDatabase.Add("@QSAnalysisCategories", pQSAnalysisCategories.GetXml)
            If pInvoiceMilestone > 0 Then objDatabase.Add("@ContractInvoiceScheduleID", pInvoiceMilestone)

            Return objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

        End Function

    End Class

End Namespace
