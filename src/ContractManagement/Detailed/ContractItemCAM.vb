' Reads and writes CAM data for contract items through stored procedures. Most calls pass the user
' name and either an item, instance or contract ID, or a DataSet serialized to XML. The read
' methods name the returned DataSet after TableAlias1 plus "Object" (except
' GetContractItemDetails) and pass it to the inherited RenameDataTables before returning it. The
' three insert overloads call the same insert procedure and differ only in which extra parameters
' they add.
Imports VelveTra.Base

Namespace ContractManagement.Detailed

    Public Class ContractItemCAM
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractItemCAM"
            TableAlias2 = "ContractItemCAM_Meta"
            TableAliasSearch = "ContractItemCAM"
            StoredProcInsert = "p_obj_contractitemcam_insert"
            StoredProcUpdate = "p_obj_contractitemcam_update"
            StoredProcDelete = "p_obj_contractitemcam_delete"
            StoredProcDeleteByID = "p_obj_contractitemcam_deletebyid"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contractitemcam_getbyid"
        End Sub

        ''' <summary>
        ''' The optional IDs default to -1 and are always sent, so -1 reaches the procedure meaning
        ''' "not given". Both Boolean flags default to False.
        ''' </summary>
        Public Overridable Function GetLatest(ByVal ContractItemID As Integer, ByVal ProductionProcessID As Integer, ByVal WorkstationID As Integer, Optional ByVal NestedCAM As Boolean = False, Optional WorkOrderCAM As Boolean = False, Optional ContractMarkItemInstanceID As Integer = -1, Optional ByVal ContractItemCAMID As Integer = -1) As DataSet
            Dim objdb As New Support.Database("p_obj_contractitemcam_getlatest", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@id", ContractItemID)
            objdb.Add("@ProductionProcessID", ProductionProcessID)
            objdb.Add("@WorkstationID", WorkstationID)
            objdb.Add("@NestedCAM", NestedCAM)
            objdb.Add("@WorkOrderCAM", WorkOrderCAM)
            objdb.Add("@ContractMarkItemInstanceID", ContractMarkItemInstanceID)
            objdb.Add("@ContractItemCAMID", ContractItemCAMID)
            Dim RtnDs As DataSet = objdb.Execute(Support.Database.ResultType.DataSet, False)
            ' With TableAlias1 set to "ContractItemCAM", the returned DataSet is named
            ' "ContractItemCAMObject".
            RtnDs.DataSetName = TableAlias1 & "Object"
            RenameDataTables(RtnDs)
            Return RtnDs
        End Function


        ''' <summary>
        ''' Adds only the user name and XML, so the procedure receives no process, workstation or
        ''' CAM-type parameters.
        ''' </summary>
        Public Sub ContractItemCamInsert(ByRef pobjDS As DataSet)
            Dim objdb As New Support.Database("p_obj_contractitemcam_insert", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@XML", pobjDS.GetXml())
            objdb.Execute(Support.Database.ResultType.Scalar, False)
        End Sub

        ''' <summary>
        ''' Calling with two Integer values selects this overload. For example,
        ''' ContractItemCamInsert(ds, 1, 2) sends process 1 and workstation 2.
        ''' </summary>
        Public Sub ContractItemCamInsert(ByRef pobjDS As DataSet, ProductionProcessID As Integer, ProductionWorkStationID As Integer)
            Dim objdb As New Support.Database("p_obj_contractitemcam_insert", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@ProductionProcessID", ProductionProcessID)
            objdb.Add("@WorkstationID", ProductionWorkStationID)
            objdb.Add("@XML", pobjDS.GetXml())
            objdb.Execute(Support.Database.ResultType.Scalar, False)
        End Sub

        ''' <summary>
        ''' Calling with two Boolean values selects this overload instead of the Integer one, so the
        ''' argument types decide which parameters reach the procedure.
        ''' </summary>
        Public Sub ContractItemCamInsert(ByRef pobjDS As DataSet, NestedCAM As Boolean, WorkOrderCAM As Boolean)
            Dim objdb As New Support.Database("p_obj_contractitemcam_insert", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@NestedCAM", NestedCAM)
            objdb.Add("@WorkOrderCAM", WorkOrderCAM)
            objdb.Add("@XML", pobjDS.GetXml())
            objdb.Execute(Support.Database.ResultType.Scalar, False)
        End Sub

        Public Function CheckForNonMasterCAM(ByVal ContractItemID As Integer, ByVal ContractMarkItemInstanceID As Integer) As DataSet
            Dim objdb As New Support.Database("p_obj_contractitemcam_getbyid", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@id", ContractItemID)
            objdb.Add("@MasterCAMOnly", 0)
            objdb.Add("@ContractMarkItemInstanceID", ContractMarkItemInstanceID)
            Dim RtnDs As DataSet = objdb.Execute(Support.Database.ResultType.DataSet, False)
            RtnDs.DataSetName = TableAlias1 & "Object"
            RenameDataTables(RtnDs)
            Return RtnDs
        End Function

        Public Function CheckForNonMasterCAMForContract(ByVal ContractID As Integer) As DataSet
            Dim objdb As New Support.Database("p_obj_contract_detailedlisting_get_contractitemcam", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@ContractID", ContractID)
            objdb.Add("@NonMasterCAM", 1)
            Dim RtnDs As DataSet = objdb.Execute(Support.Database.ResultType.DataSet, False)
            RtnDs.DataSetName = TableAlias1 & "Object"
            RenameDataTables(RtnDs)
            Return RtnDs
        End Function


        ''' <summary>
        ''' Both IDs default to -1 and are always sent. Unlike the other read methods, the DataSet
        ''' name is left as the procedure returns it, and only the tables are renamed.
        ''' </summary>
        Public Function GetContractItemDetails(Optional contractItemID As Integer = -1, Optional contractListingID As Integer = -1) As DataSet
            Dim objdb As New Support.Database("p_obj_contractitemcam_getitemdetails", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@contractItemID", contractItemID)
            objdb.Add("@contractListingID", contractListingID)

            Dim RtnDs As DataSet = objdb.Execute(Support.Database.ResultType.DataSet, False)
            RenameDataTables(RtnDs)

            Return RtnDs
        End Function

    End Class

End Namespace
