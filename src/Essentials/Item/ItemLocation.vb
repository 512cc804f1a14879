' Reads the location list as a DataSet and writes edited rows back as XML, with each call passing
' the current user name to its own stored procedure.
Namespace Essentials.Item

  Public Class ItemLocation
    Inherits VelveTra.Base.BaseBusinessObject

    Public Function GetLocationList() As DataSet
      Dim objDatabase As New Support.Database("p_obj_essentials_locations_getlist", Me.ConnectString, True, False, True)
      Dim dsLocations As DataSet

      objDatabase.Add("@username", Me.UserName)
      dsLocations = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dsLocations.DataSetName = "EssentialsLocations"
      ' Tables.Count() is converted to Boolean, so the first table is renamed Locations only when
      ' at least one table came back; an empty result keeps its default names.
      If dsLocations.Tables.Count() Then
        dsLocations.Tables(0).TableName = "Locations"
      End If

      Return dsLocations
    End Function

    Public Sub UpdateLocationList(ByVal dsUpdates As DataSet)
      Dim objDatabase As New Support.Database("p_obj_essentials_locations_update", Me.ConnectString, True, False, True)
      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@xml", dsUpdates.GetXml())
      objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")
    End Sub
  End Class
End Namespace
