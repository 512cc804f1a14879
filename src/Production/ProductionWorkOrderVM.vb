' Reuses ProductionWorkOrder unchanged except that inserts and updates go to separate view-model
' stored procedures.
Namespace Production
    Public Class ProductionWorkOrderVM : Inherits ProductionWorkOrder

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' These are set after MyBase.New, so they replace any names the base constructor
            ' assigned.
            StoredProcInsert = "p_objVM_ProductionWorkOrder_insert"
            StoredProcUpdate = "p_objVM_ProductionWorkOrder_update"

        End Sub
#End Region

    End Class
End Namespace
