' Configures an item-production inventory object on the shared base. It sets aliases for
' production, outgoing and incoming records, plus five procedure names. It also adds a lookup of
' the cuts for one item reservation.
Namespace Obsolete
Public Class ItemProduction
  Inherits Base.BaseBusinessObject

  Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
    MyBase.New(tstrUserName, tstrConnectString, "", "")

    ' Table alias
    TableAlias1 = "ItemInventoryProduction"
    TableAlias2 = "ItemInventoryProduction_Meta"
    TableAlias3 = "ItemInventoryOut"
    TableAlias4 = "ItemInventoryOut_Meta"
    TableAlias5 = "ItemInventoryIn"
    TableAlias6 = "ItemInventoryIn_Meta"
    TableAliasSearch = "ItemInventoryTransfer"

    ' Stored Proceudure Names
    StoredProcInsert = "p_obj_iteminventoryProduction_insert"
    StoredProcUpdate = "p_obj_iteminventoryProduction_update"
    StoredProcDelete = "p_obj_iteminventoryProduction_delete"
    StoredProcSearch = "p_obj_iteminventoryProduction_search"
    ' No import, export or delete-by-ID procedure is set for this object.
    StoredProcGetByID = "p_obj_iteminventoryProduction_getbyid"

  End Sub
  Public Function GetItemCuts(ByVal pintReservationID As Integer, ByVal pintItemID As Integer) As DataSet
    ' Unlike the other calls in these classes, no user name is passed. Only the reservation and
    ' item IDs go to the procedure, and the data set comes back without renaming.
    Dim aDatabase As New Support.Database("p_obj_ItemReservation_Getcuts", ConnectString, True, False, True)
    aDatabase.Add("@ItemReservationID", pintReservationID)
    aDatabase.Add("@ItemID", pintItemID)
    Return aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
  End Function

End Class
End Namespace
