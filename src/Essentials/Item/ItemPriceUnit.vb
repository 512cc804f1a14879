' Reuses VelveTra.Item.ItemPriceUnit but, after its constructor runs, swaps in the Essentials
' procedures for insert, update and import.
Namespace Essentials.Item
  Public Class ItemPriceUnit
    Inherits VelveTra.Item.ItemPriceUnit

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString)

      Me.StoredProcInsert = "p_obj_essentials_ItemPriceUnit_insert"
      Me.StoredProcUpdate = "p_obj_essentials_ItemPriceUnit_update"
      Me.StoredProcImport = "p_obj_essentials_ItemPriceUnit_Import"
    End Sub
  End Class
End Namespace
