' Reads and writes item price matrices for a section type and facility, along with user defined
' item extra rates and their import and export. Reads name the returned set from TableAlias1 and
' leave table naming to the base class, while writes send DataSet XML together with a facility ID.
' Export and import reuse the base class's Export and Import by first pointing StoredProcExport or
' StoredProcImport at the item extra rates procedures.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Estimating
Public Class ItemPriceMatrix
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' PriceMatrix and UserDefinedColumns have no metadata alias, unlike the weight and
        ' transport addition tables.
        TableAlias1 = "PriceMatrix"
        TableAlias2 = "AdditionWeight"
        TableAlias3 = "AdditionWeight_Meta"
        TableAlias4 = "AdditionTransport"
        TableAlias5 = "AdditionTransport_Meta"
        TableAlias6 = "UserDefinedColumns"
        TableAliasSearch = ""

        'MUST HAVE THIS
        StoredProcInsert = ""
        ' No insert or delete procedure is configured, and the constructor sets no import or
        ' export procedure; the item extra rates methods at the end set those.
        StoredProcUpdate = "p_obj_itempricematrix_update"
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_itempricematrix_getbyid"
        Me.DeleteMetadataOnSave = False

    End Sub

    Public Function GetItemPriceMatrix(ByVal tintSectionTypeID As Integer, ByVal FacilityID As Integer, Optional ByVal tintGradeID As Integer = 0) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        ' Calls the get-by-ID procedure by its literal name so it can add the facility and the
        ' optional grade; @id here carries a section type ID.
        objData = New Database("p_obj_itempricematrix_getbyid", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintSectionTypeID)
        objData.Add("@FacilityID", FacilityID)
        ' A grade ID of 0, the default, leaves @gradeid off the call, so the procedure runs
        ' without a grade value.
        If tintGradeID <> 0 Then
            objData.Add("@gradeid", tintGradeID)
        End If

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        ' Named from TableAlias1. ImportItemExtraRates changes that alias only while its import
        ' runs, and sets it back afterwards.
        objDataSet.DataSetName = TableAlias1 & "Object"

        'Rename the datatables
        RenameDataTables(objDataSet)

        Return objDataSet

    End Function


    ''' <summary>
    ''' Overload of the base Update that also sends a facility; tobjDataSet is typed Object, so
    ''' GetXml is a late-bound call and the argument must expose that method, as a DataSet does.
    ''' </summary>
    Public Overloads Sub Update(ByVal tobjDataSet As Object, ByVal FacilityID As Integer)
        ' Overloads standard Update with a facility

        If StoredProcUpdate = "" Then
            ' Returns quietly when no update procedure is set, whereas EstimateItemListing.GetByID
            ' throws in the same situation.
            Return
        End If

        Dim objData As New Database(StoredProcUpdate, ConnectString, True, False, True)

        objData.Add("@UserName", UserName)
        objData.Add("@XML", tobjDataSet.GetXml)
        objData.Add("@FacilityID", FacilityID)
        objData.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub CopyGradePrices(ByVal tintSectionTypeID As Integer, ByVal tintFromGradeID As Integer, ByVal tintToGradeID As Integer, ByVal tblnStockist As Boolean, ByVal tblnMill As Boolean, ByVal tblnBOQStockist As Boolean, ByVal tblnBOQMill As Boolean, ByVal pblnMillDiscount As Boolean, ByVal pblnBOQMillDiscount As Boolean, ByVal pblnStockistDiscount As Boolean, ByVal pblnBOQStockistDiscount As Boolean)

        Dim objData As Database
        Dim objDataSet As DataSet

        ' Each of the eight Boolean flags is sent as its own parameter alongside the section type
        ' and the source and target grades; the procedure alone decides what each one selects.
        objData = New Database("p_obj_itempricematrix_copygradeprices", ConnectString, True, False, True)

        objData.Add("@username", UserName)
        objData.Add("@sectiontypeid", tintSectionTypeID)
        objData.Add("@fromgradeid", tintFromGradeID)
        objData.Add("@togradeid", tintToGradeID)
        objData.Add("@stockist", tblnStockist)
        objData.Add("@mill", tblnMill)
        objData.Add("@BOQstockist", tblnBOQStockist)
        objData.Add("@BOQmill", tblnBOQMill)
        objData.Add("@MillDiscount", pblnMillDiscount)
        objData.Add("@BOQMillDiscount", pblnBOQMillDiscount)
        objData.Add("@StockistDiscount", pblnStockistDiscount)
        objData.Add("@BOQStockistDiscount", pblnBOQStockistDiscount)


        objDataSet = objData.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' CHANGES (HW3444) User defined Item Extra rates
    ''' </summary>
    ''' <returns></returns>
    Public Function GetUserDefinedItemExtras(ByVal FacilityID As Integer) As DataSet
        Dim objData As New Database("p_obj_itempricematrix_get_user_defined_item_extras", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@FacilityID", FacilityID)
        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        ' Only the first table is named, so the result must hold at least one table.
        objDataSet.Tables(0).TableName = "UserDefinedItemExtra"

        Return objDataSet
    End Function

    ''' <summary>
    ''' CHANGES (HW3444) User defined Item Extra rates
    ''' Update the UserDefined Item Extra rates
    ''' </summary>
    ''' <param name="UserDefinedExtraRates"></param>
    Public Sub UpdateUserDefinedItemExtras(ByVal UserDefinedExtraRates As DataSet, ByVal FacilityID As Integer)
        Dim objData As New Database("p_obj_itempricematrix_update_user_defined_item_extras", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        ' The whole DataSet is sent as XML together with the facility, and nothing is returned to
        ' the caller.
        objData.Add("@xml", UserDefinedExtraRates.GetXml)
        objData.Add("@FacilityID", FacilityID)

        objDataSet = objData.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' 5590 - Export of Item Extra Rates
    ''' </summary>
    ''' <returns></returns>
    Public Function ExportItemExtraRates() As String
        ' Points the base Export at the item extra rates procedure and leaves it set, so any later
        ' Export on this object runs that procedure too; the empty argument goes straight to the
        ' base.
        StoredProcExport = "p_obj_item_extra_rates_export"
        Return MyBase.Export("")
    End Function

    ''' <summary>
    ''' 5590 - Import of Item Extra Rates
    ''' </summary>
    ''' <param name="pXMLFileName"></param>
    ''' <param name="pBatchSize"></param>
    ''' <param name="tarrParameters"></param>
    ''' <returns></returns>
    Public Function ImportItemExtraRates(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean
        ' The import procedure stays changed after this call. TableAlias1 is set back once the
        ' import ends, so later GetItemPriceMatrix calls keep their names.
        StoredProcImport = "p_obj_item_extra_rates_import"
        ' The current alias is kept so the Finally block can restore it even if the base Import
        ' throws.
        Dim strTableAlias1 As String = TableAlias1
        TableAlias1 = "ItemExtraRates"
        Try
            ' The base Import runs while TableAlias1 is ItemExtraRates.
            Return MyBase.Import(pXMLFileName, pBatchSize, tarrParameters)
        Finally
            TableAlias1 = strTableAlias1
        End Try
    End Function
End Class
End Namespace
