' Works on item suppliers through data keyed by a session GUID. Items are fetched for the session,
' and their DataSet can be passed back as XML to fetch suppliers; supplier edits are written back
' and can be passed again to fetch lengths, and length edits are written back. The GUID is the
' only value linking these calls, so one pass must use the same GUID throughout. Each getter names
' its DataSet EssentialsItemSuppliers and renames its first table, if there is one, to Items,
' Suppliers or Lengths.
Namespace Essentials.Item
  Public Class ItemSupplier
    Inherits VelveTra.Base.BaseBusinessObject

    Public Function GetItemList(ByVal SessionGUID As String) As DataSet
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_getlist", Me.ConnectString, True, False, True)
      Dim dsItems As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@SessionGUID", SessionGUID)
      dsItems = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dsItems.DataSetName = "EssentialsItemSuppliers"
      ' A count of zero converts to False, so an empty result keeps its default table names.
      If dsItems.Tables.Count() Then
        dsItems.Tables(0).TableName = "Items"
      End If

      Return dsItems
    End Function

    ''' <summary>
    ''' Items is serialized with GetXml, so the procedure receives the current rows with the DataSet
    ''' and table names as element names. A DataSet taken straight from GetItemList arrives as
    ''' EssentialsItemSuppliers containing Items elements.
    ''' </summary>
    Public Function GetSupplierList(ByVal SessionGUID As String, ByVal Items As DataSet) As DataSet
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_getsuppliers", Me.ConnectString, True, False, True)
      Dim dsItems As DataSet

      ' Only the GUID and the XML are sent; this procedure gets no user name.
      objDatabase.Add("@SessionGUID", SessionGUID)
      objDatabase.Add("@xml", Items.GetXml())
      dsItems = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dsItems.DataSetName = "EssentialsItemSuppliers"
      If dsItems.Tables.Count() Then
        dsItems.Tables(0).TableName = "Suppliers"
      End If

      Return dsItems
    End Function

    Public Sub UpdateSuppliers(ByVal SessionGUID As String, ByVal Items As DataSet)
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_updatesuppliers", Me.ConnectString, True, False, True)

      objDatabase.Add("@SessionGUID", SessionGUID)
      objDatabase.Add("@xml", Items.GetXml())
      objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Suppliers takes the same XML path, so a DataSet from GetSupplierList arrives with Suppliers
    ''' elements.
    ''' </summary>
    Public Function GetLengthsList(ByVal SessionGUID As String, ByVal Suppliers As DataSet) As DataSet
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_getlengths", Me.ConnectString, True, False, True)
      Dim dsSuppliers As DataSet

      objDatabase.Add("@SessionGUID", SessionGUID)
      objDatabase.Add("@xml", Suppliers.GetXml())
      dsSuppliers = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dsSuppliers.DataSetName = "EssentialsItemSuppliers"
      If dsSuppliers.Tables.Count() Then
        dsSuppliers.Tables(0).TableName = "Lengths"
      End If

      Return dsSuppliers
    End Function

    Public Sub UpdateLengths(ByVal SessionGUID As String, ByVal Suppliers As DataSet)
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_updatelengths", Me.ConnectString, True, False, True)

      objDatabase.Add("@SessionGUID", SessionGUID)
      objDatabase.Add("@xml", Suppliers.GetXml())
      objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Takes no DataSet, so the procedure has only the user name and the GUID to find the rows it
    ''' works on.
    ''' </summary>
    Public Sub UpdateItemSuppliers(ByVal SessionGUID As String)
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_update", Me.ConnectString, True, False, True)

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@SessionGUID", SessionGUID)
      objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Sends only the GUID, the same key every other method in this class uses for the session.
    ''' </summary>
    Public Sub CleanUpWorkArea(ByVal SessionGUID As String)
      Dim objDatabase As New Support.Database("p_obj_essentials_itemsuppliers_cleanup", Me.ConnectString, True, False, True)

      objDatabase.Add("@SessionGUID", SessionGUID)
      objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")
    End Sub
  End Class
End Namespace
