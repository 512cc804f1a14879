' Reuses the general production-process object except that inserts go through an
' essentials-specific stored procedure. The procedure name is set after the base constructor, so
' it replaces any value set there.
Imports VelveTra.Support

Namespace Essentials.Production

  Public Class ProductionProcess
    Inherits VelveTra.Production.ProductionProcess

#Region " Constructors "

    Public Sub New(
            ByVal tstrUserName As String,
            ByVal tstrConnectString As String
            )
      MyBase.New(tstrUserName, tstrConnectString)

      Me.StoredProcInsert = "p_obj_essentials_productionprocess_insert"

    End Sub

#End Region


  End Class
End Namespace 'EndNamespace
