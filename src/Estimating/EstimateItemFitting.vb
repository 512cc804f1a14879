' Provides data access for fittings on estimate item listings. The constructor names the fitting
' and fitting-process tables with their meta tables and sets the insert, update, delete and
' get-by-ID procedures, with no search procedure. AddFittingGroup runs one stored procedure under
' the current user name to add a fitting group to an item listing.
Namespace Estimating

Public Class EstimateItemFitting
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "EstimateItemFitting"
        TableAlias2 = "EstimateItemFitting_Meta"
        TableAlias3 = "EstimateItemFittingProcess"
        TableAlias4 = "EstimateItemFittingProcess_Meta"
        TableAlias5 = ""
        TableAlias6 = ""
        TableAlias7 = ""
        TableAlias8 = ""
        TableAlias9 = ""
        TableAlias10 = ""
        TableAliasSearch = ""

        StoredProcInsert = "p_obj_estimate_itemlisting_fitting_insert"
        StoredProcUpdate = "p_obj_estimate_itemlisting_fitting_update"
        StoredProcDelete = "p_obj_estimate_itemlisting_fitting_delete"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_estimate_itemlisting_fitting_getbyid"
        StoredProcDeleteByID = "p_obj_estimate_itemlisting_fitting_deletebyid"

    End Sub

    ''' <summary>
    ''' Adds the fitting group with the given quantity to one item listing; the scalar result is
    ''' discarded.
    ''' </summary>
    Public Sub AddFittingGroup(ByVal tnItemListingID As Integer, ByVal tnFittingGroupID As Integer, tnQuantity As Integer)
        Dim oCmd As New Support.Database("p_obj_estimate_fittinggroup_add", ConnectString, True, False, True)
        With oCmd
            .Add("@username", UserName)
            .Add("@FittingGroupID", tnFittingGroupID)
            .Add("@ItemListingID", tnItemListingID)
            .Add("@Quantity", tnQuantity)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With

    End Sub

End Class
End Namespace
