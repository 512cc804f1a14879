' Reads and writes process-workstation data for the current user through two stored procedures.
' GetProcesses fetches four result sets and names them, and UpdateProcesses sends an edited
' DataSet back as XML. Both pass the user name held by the base object.
Imports VelveTra.Support

Namespace Essentials.Production

Public Class ProcessWorkStation
  Inherits Base.BaseBusinessObject


#Region " Constructors "

  Public Sub New(
          ByVal tstrUserName As String,
          ByVal tstrConnectString As String
          )
    MyBase.New(tstrUserName, tstrConnectString, "", "")
  End Sub


#End Region

#Region " Functions "

  Public Function GetProcesses() As DataSet
    Dim datDatabase As New Database(
            "p_obj_essentials_processworkstation_getlist",
            Me.ConnectString, True, False, True
            )
    Dim dstData As DataSet

    datDatabase.Add("@username", Me.UserName)
    dstData = DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

    dstData.DataSetName = "EssentialsProcessWorkstations"
    ' A nonzero table count converts to True. The renaming then relies on the procedure returning
    ' at least four result sets, in this order.
    If dstData.Tables.Count Then
      dstData.Tables(0).TableName = "ProductionTemplates"
      dstData.Tables(1).TableName = "MarkItemProcesses"
      dstData.Tables(2).TableName = "MarkProcesses"
      dstData.Tables(3).TableName = "ProcessCAM"
    End If
    Return dstData
  End Function

  Public Sub UpdateProcesses(ByVal NewData As DataSet)
    Dim datDatabase As New Database(
            "p_obj_essentials_processworkstation_update",
            Me.ConnectString, True, False, True
            )

    datDatabase.Add("@username", Me.UserName)
    ' If NewData came from GetProcesses, its XML elements carry the table names assigned there.
    datDatabase.Add("@xml", NewData.GetXml)
    datDatabase.Execute(Database.ResultType.Scalar, False, True)


  End Sub

#End Region

End Class
End Namespace 'EndNamespace
