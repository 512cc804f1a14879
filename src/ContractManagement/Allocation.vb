Imports VelveTra.Support

Namespace ContractManagement
''' <summary>
''' Reserves stock against a contract. Only the insert and get-by-ID procedure names are set, while
''' update, delete and search are left empty.
''' </summary>
Public Class Allocation
    Inherits VelveTra.Base.BaseBusinessObject

#Region "Properties"
    ''' <summary>
    ''' Allows you to pass the type of item reservation through to the database
    ''' </summary>
    ''' <remarks>Need to match this up with SystemType table PX-4515</remarks>
    Public Enum enuReservationtype
        Manual = 0
        Prelim = 1
        Detail = 2
        EDI = 3
        CustomerListing = 4
        Free = 5
    End Enum
#End Region

#Region "New"

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "Allocation" 'aka alias 1
        TableAlias2 = "Allocation_Meta" 'aka alias 2   
        TableAliasSearch = ""

        StoredProcInsert = "p_obj_itemreservation_reserve"
        StoredProcUpdate = ""  ' = update / if this is empty then insert statement if no update
        StoredProcDelete = ""  ' = delete
        StoredProcSearch = "" ' = Search
        StoredProcGetByID = "p_obj_ItemReservation_getbyid" ' = select by ID
    End Sub

#End Region

#Region "Custom Insert"

    ''' <summary>
    ''' Inserts values into the ItemReservation table
    ''' </summary>
    ''' <param name="ReservationType">An integer identifying the reservation Type (not like the other insert function)</param>
    ''' <param name="QtyOnOrder">QtyOnOrder</param>
    ''' <param name="Qty_Allocated">Quantity allocated</param>
    ''' <param name="Qty_Welded">Quantity welded</param>
    ''' <param name="ContractID">Contract ID</param>
    ''' <param name="PhaseId">Phase ID</param>
    ''' <param name="ItemTypeID">Item type ID</param>
    ''' <returns>The ID of the record inserted</returns>
    Public Function Insert(ByVal ReservationType As Integer, ByVal QtyOnOrder As Double, ByVal Qty_Allocated As Double, ByVal Qty_Welded As Double, ByVal ContractID As Integer, ByVal PhaseId As Integer, ByVal ItemTypeID As Integer) As Integer
        Dim objDatabase As New Database("p_obj_itemreservation_reserve", ConnectString, True, False, True)
        ' This overload always sends 0 as the reservation ID.
        objDatabase.Add("@ItemReservationID", 0)
        objDatabase.Add("@ReservationType", ReservationType)
        objDatabase.Add("@Qty_Ordered", QtyOnOrder) 'qty on order - tblcontractitem
        objDatabase.Add("@Qty_Allocated", Qty_Allocated)
        objDatabase.Add("@Qty_Welded", Qty_Welded)
        Dim ContractPhase As String = "<ContractPhase>"
        ContractPhase += "<ContractID>" & ContractID.ToString & "</ContractID>"
        ' The PhaseID element is left out when PhaseId is 0. For example, ContractID 12 with phase
        ' 0 sends "<ContractPhase><ContractID>12</ContractID></ContractPhase>", and phase 3 adds
        ' "<PhaseID>3</PhaseID>" before the closing tag.
        If PhaseId <> 0 Then ContractPhase += "<PhaseID>" & PhaseId.ToString & "</PhaseID>"
        ContractPhase += "</ContractPhase>"
        objDatabase.Add("@ContractPhase", ContractPhase)
        objDatabase.Add("@ItemTypeID", ItemTypeID)
        ' The ID is read from the first row of the first result table. If the procedure returns no
        ' row, this throws instead of returning 0.
        Return objDatabase.Execute(Database.ResultType.DataSet, False, True).Tables(0).rows(0).item("ItemReservationID")
    End Function
#End Region
End Class

End Namespace
