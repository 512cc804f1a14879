' Provides data access for estimate extras. The constructor configures only the main table, its
' meta table and the insert, update, delete and get-by-ID procedures, leaving search empty. The
' other methods each run one stored procedure under the current user name: they add an extra group
' to an estimate, copy extras between subsections, or look up item extra rates.
Namespace Estimating

Public Class EstimateExtra
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "EstimateExtra"
        TableAlias2 = "EstimateExtra_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAlias5 = ""
        TableAlias6 = ""
        TableAlias7 = ""
        TableAlias8 = ""
        TableAlias9 = ""
        TableAlias10 = ""
        TableAliasSearch = ""

        StoredProcInsert = "p_obj_estimate_extra_insert"
        StoredProcUpdate = "p_obj_estimate_extra_update"
        StoredProcDelete = "p_obj_estimate_extra_delete"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_estimate_extra_getbyid"
        StoredProcDeleteByID = "p_obj_estimate_extra_deletebyid"

    End Sub

    Public Sub AddExtraGroup(ByVal tnEstimateID As Integer, ByVal tnExtraGroupID As Integer, ByVal tnEstimateSubSectionID As Integer, ByVal tnItemListingID As Integer, ByVal tlFinalExtra As Boolean)
        'V3.2.299B/770 - Added Final Extra flag.
        Dim oCmd As New Support.Database("p_obj_estimate_extragroup_add", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@ExtraGroupID", tnExtraGroupID)
            .Add("@EstimateID", tnEstimateID)
            .Add("@EstimateSubSectionID", tnEstimateSubSectionID)
            .Add("@ItemListingID", tnItemListingID)
            .Add("@FinalExtra", tlFinalExtra)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With

    End Sub
    ''' <summary>
    ''' Source and target subsections are scoped to the same estimate ID. The procedure's scalar
    ''' result is discarded.
    ''' </summary>
    Public Sub SubSectionCopyExtra(ByVal tnEstimateID As Integer, ByVal tnSourceSubsectionID As Integer, ByVal tnTargetSubsectionID As Integer)
        Dim oCmd As New Support.Database("p_obj_estimate_subsection_copy_extras", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@EstimateID", tnEstimateID)
            .Add("@SourceSubsectionID", tnSourceSubsectionID)
            .Add("@TargetSubsectionID", tnTargetSubsectionID)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With
    End Sub
    ''' <summary>
    ''' The whole input DataSet is sent as XML. The first result table is renamed ItemExtraRate, so
    ''' an empty result would make Tables(0) throw.
    ''' </summary>
    Public Function GetItemExtraRates(ByVal ItemExtraRates As DataSet) As DataSet
        'V3.2.351B/900
        Dim oCmd As New Support.Database("p_obj_estimate_extra_get_item_rates", ConnectString, True, False, True)
        With oCmd
            .Add("@username", UserName)
            .Add("@xml", ItemExtraRates.GetXml)
            Dim results As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
            results.Tables(0).TableName = "ItemExtraRate"
            Return results
        End With
    End Function

End Class

End Namespace
