' Defines two business objects, one for production process records and one for production stage
' records. Both are configured in their constructors with the table aliases and stored procedure
' names that the base class uses for its standard operations. ProductionProcess adds lookups by
' production required task strategy and by PWOC ID. Each lookup builds a command for one stored
' procedure, passes UserName and its arguments, executes it, and in most cases renames the first
' result table so callers can find it by name. ProductionStage adds nothing beyond its
' configuration.
Imports VelveTra.Support.Database
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    ''' <summary>
    ''' Uses eight aliases: the process table and its role, CamXRef and sequence tables, each paired
    ''' with a _Meta alias.
    ''' </summary>
    Public Class ProductionProcess
        Inherits BaseBusinessObject

#Region "Class Variables"

#End Region

#Region "Constructor"
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)
            TableAlias1 = "ProductionProcess"
            TableAlias2 = "ProductionProcess_Meta"
            TableAlias3 = "ProductionProcessRole"
            TableAlias4 = "ProductionProcessRole_Meta"
            TableAlias5 = "ProductionProcessCamXRef"
            TableAlias6 = "ProductionProcessCamXRef_Meta"
            TableAlias7 = "ProductionProcessSequence"
            TableAlias8 = "ProductionProcessSequence_Meta"
            TableAliasSearch = "ProductionProcess"
            StoredProcInsert = "p_obj_ProductionProcess_insert"
            StoredProcUpdate = "p_obj_ProductionProcess_update"
            StoredProcDelete = "p_obj_ProductionProcess_delete"
            StoredProcSearch = "p_obj_ProductionProcess_search"
            StoredProcGetByID = "p_obj_ProductionProcess_getbyid"
            ' Export and import get empty procedure names, unlike every other operation configured
            ' here.
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_ProductionProcess_deletebyid"
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Every lookup that renames Tables(0) expects the procedure to return at least one result
        ''' set. An empty DataSet makes the indexer throw IndexOutOfRangeException before anything
        ''' is returned.
        ''' </summary>
        Public Function GetByProductionRequiredTaskStrategyID(ByVal tintEntityID As Integer) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ProductionRequiredTaskStrategyID", tintEntityID)
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            ' Three lookups name their first table ProductionProcess, so code reading
            ' Tables("ProductionProcess") can take the result of any of them.
            objDataReturn.Tables(0).TableName = "ProductionProcess"
            Return objDataReturn
        End Function

        ''' <summary>
        ''' Returns the production work orders for a PWOC, narrowed by process; the quantity is an
        ''' Integer here, not the Double the cutting methods send.
        ''' </summary>
        Public Function GetProductionWorkOrderForPWOC(ByVal tintPWOCID As Integer, ByVal tintQuantity As Integer, ByVal tintProductionProcessID As Integer) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_process_get_PWOs_for_PWOC", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@PWOCID", tintPWOCID)
            objDatabase.Add("@Quantity", tintQuantity)
            objDatabase.Add("@ProcessID", tintProductionProcessID)
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            ' Named so callers can read the rows as Tables("ProductionWorkOrder").
            objDataReturn.Tables(0).TableName = "ProductionWorkOrder"
            Return objDataReturn
        End Function

        ''' <summary>
        ''' Returns the current process for one PWOC, with its table named the same as the other
        ''' process lookups.
        ''' </summary>
        Public Function GetCurrentProductionProcessForPWOC(ByVal tintPWOCID As Integer) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_process_get_current_for_PWOC", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@PWOCID", tintPWOCID)
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.Tables(0).TableName = "ProductionProcess"
            Return objDataReturn
        End Function

        ''' <summary>
        ''' Returns WIP batch IDs for a PWOC in a table renamed ProductionWorkstationWIP.
        ''' </summary>
        Public Function GetWIPBatchIDsForPWOC(ByVal tintPWOCID As Integer) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_process_get_WIP_batch_for_PWOC", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@PWOCID", tintPWOCID)
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.Tables(0).TableName = "ProductionWorkstationWIP"
            Return objDataReturn
        End Function

        Public Function GetProcessesForPWOC(ByVal tintPWOCID As Integer, Optional ByVal tDirection As Integer = 0) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_process_get_processes_for_pwoc", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@PWOCID", tintPWOCID)
            ' Always sent, so a caller that omits tDirection still passes @Direction = 0; the
            ' meaning of other values rests with the procedure.
            objDatabase.Add("@Direction", tDirection)
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.Tables(0).TableName = "ProductionProcess"
            Return objDataReturn
        End Function

        ''' <summary>
        ''' Unlike the other PWOC lookups, this one calls the barcode RF procedure, also takes a
        ''' note ID, and returns the DataSet as produced, without renaming any table.
        ''' </summary>
        Public Function RFGetProcessesForDeliveryNote(ByVal pintPWOCID As Integer, ByVal pintNoteID As Integer) As DataSet
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_barcode_rf_get_processes_for_pwoc", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@PWOCID", pintPWOCID)
            objDatabase.Add("@NoteID", pintNoteID)
            Return objDatabase.Execute(ResultType.DataSet, False, True)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' ProductionStage uses two aliases and clears TableAlias3 and TableAlias4 to empty strings. It
    ''' has no methods of its own, so all its behaviour comes from the base class working with these
    ''' names.
    ''' </summary>
    Public Class ProductionStage
        Inherits BaseBusinessObject

#Region "Class Variables"

#End Region

#Region "Constructor"
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)
            TableAlias1 = "ProductionStage"
            TableAlias2 = "ProductionStage_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ProductionStage"
            StoredProcInsert = "p_obj_productionstage_insert"
            StoredProcUpdate = "p_obj_productionstage_update"
            StoredProcDelete = "p_obj_productionstage_delete"
            StoredProcSearch = "p_obj_productionstage_search"
            StoredProcGetByID = "p_obj_productionstage_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productionstage_deletebyid"

        End Sub
#End Region

    End Class
End Namespace
