' Contract data access: the constructor assigns table names and stored procedure names to
' inherited properties, and every other method builds a Support.Database call to one stored
' procedure, adds parameters and returns or discards its result. Most calls send the user name
' along with the ids, while GetByIDLight sends only the id. GetByID takes the base class result
' and links related tables by name, so those names must match the aliases set in the constructor.
' Phase updates go back as the XML of a whole DataSet, and the archive calls return nothing.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace ContractManagement

Public Class Contract
    Inherits BaseBusinessObject

    ''' <summary>
    ''' Assigns table aliases and procedure names through inherited properties. The Address,
    ''' Contact, OffSiteAddress, OffSiteContact, ChangeOrderClientChangeOrder and ChangeOrder
    ''' strings are the same names GetByID looks up, so keep the two in step when changing either.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "Contract"
        TableAlias2 = "Contract_Meta"
        TableAlias3 = "ContractPhase"
        TableAlias4 = "ContractPhase_Meta"
        TableAlias5 = "ContractInvoiceSchedule"
        TableAlias6 = "ContractInvoiceSchedule_Meta"
        TableAlias7 = "ContractInvoiceTotals"
        TableAlias8 = "Address"
        TableAlias9 = "Address_Meta"
        TableAlias10 = "Contact"
        TableAlias11 = "Contact_Meta"
        TableAlias12 = "OffSiteAddress"
        TableAlias13 = "OffSiteAddress_Meta"
        TableAlias14 = "OffSiteContact"
        TableAlias15 = "OffSiteContact_Meta"
        TableAlias16 = "ContractContact"
        TableAlias17 = "ContractContact_Meta"
        TableAlias18 = "ChangeOrderClientChangeOrder"
        TableAlias19 = "ChangeOrderClientChangeOrder_Meta"
        TableAlias20 = "ChangeOrder"
        TableAlias21 = "Documents"
        TableAliasSearch = "Contract"

        StoredProcInsert = "p_obj_Contract_insert"
        StoredProcUpdate = "p_obj_Contract_update"
        StoredProcDelete = "p_obj_Contract_delete"
        StoredProcSearch = "p_obj_Contract_search"
        StoredProcGetByID = "p_obj_Contract_getbyid"
        StoredProcDeleteByID = "p_obj_Contract_deletebyid"
    End Sub

    ''' <summary>
    ''' Loads the contract through the base GetByID, then adds three DataRelations so forms can move
    ''' from an address to its contacts and from a client change order to its change orders. Every
    ''' table named here must already be in the DataSet, or Tables(...) gives Nothing and the
    ''' Columns call throws. Relations.Add with two columns also creates a unique constraint on the
    ''' parent column and a foreign key on the child, so duplicate parent ids or child ids with no
    ''' parent make Add throw.
    ''' </summary>
    Public Overloads Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As System.Data.DataSet
        Dim base As System.Data.DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

        'Add Relations for Forms
        base.Relations.Add("Contact", base.Tables("Address").Columns("AddressID"), base.Tables("Contact").Columns("AddressID"))
        ' Offsite contacts point at their address through a column named AddressID, so the child
        ' column name differs from the parent's OffSiteAddressID.
        base.Relations.Add("OffSiteContact", base.Tables("OffSiteAddress").Columns("OffSiteAddressID"), base.Tables("OffSiteContact").Columns("AddressID"))
        base.Relations.Add("ClientChangeOrder", base.Tables("ChangeOrderClientChangeOrder").Columns("ChangeOrderClientChangeOrderID"), base.Tables("ChangeOrder").Columns("ChangeOrderClientChangeOrderID"))

        Return base
    End Function

    Public Function GetByIDLight(ByVal pintContractID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_sup_contract_getbyid", ConnectString, True, False, True)
        objDatabase.Add("@id", pintContractID)
        GetByIDLight = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        With GetByIDLight
            .Tables(0).TableName = "Contract"
        End With
    End Function

    ''' <summary>
    ''' The first table is renamed ContractPhase. GetXml names its elements after the tables, so
    ''' this is the name UpdateContractPhases sends if the same DataSet is passed to it.
    ''' </summary>
    Public Function GetContractPhases(ByVal pintContractID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_phase_getbyid", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintContractID)
        GetContractPhases = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        With GetContractPhases
            .Tables(0).TableName = "ContractPhase"
        End With
    End Function

    ''' <summary>
    ''' Sends the whole DataSet as data-only XML from GetXml, without a schema, and returns the
    ''' procedure's scalar result converted to Integer.
    ''' </summary>
    Public Function UpdateContractPhases(ByVal pobjDataSet As System.Data.DataSet) As Integer
        Dim objDatabase As New Support.Database("p_obj_contract_phase_update", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@XML", pobjDataSet.GetXml())
        UpdateContractPhases = CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
    End Function

    Public Function GetContractLots(ByVal pintContractID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_get_Lots", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintContractID)
        GetContractLots = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetContractLots(ByVal pintContractID As Integer, pintPhaseID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_get_Lots", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintContractID)
        objDatabase.Add("@PhaseID", pintPhaseID)
        GetContractLots = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetContractBatches(ByVal pintContractID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_get_Batches", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintContractID)
        GetContractBatches = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetContractMarkPhaseLotMarks(ByVal pintContractID As Integer, pintPhaseID As Integer, pintLotID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarks", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintContractID)
        objDatabase.Add("@PhaseID", pintPhaseID)
        objDatabase.Add("@LotID", pintLotID)
        GetContractMarkPhaseLotMarks = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    ''' <summary>
    ''' Returns True only when the result has at least one table with at least one row and that
    ''' first row's HasLines equals 1. No tables, an empty table, or any other HasLines value (for
    ''' example 0 or 2) gives False.
    ''' </summary>
    Public Function CheckPhaseHasMarks(ByVal pintPhaseID As Integer) As Boolean
        Dim objDatabase As New Support.Database("p_obj_contract_phase_hasmarks", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@PhaseID", pintPhaseID)
        Dim ds As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If (ds.Tables.Count > 0) AndAlso (ds.Tables(0).Rows.Count > 0) Then
            If ds.Tables(0).Rows(0).Item("HasLines") = 1 Then
                CheckPhaseHasMarks = True
            Else
                CheckPhaseHasMarks = False
            End If
        Else
            CheckPhaseHasMarks = False
        End If
    End Function

    Public Function GetContractMarkPhaseLotMarkItems(ByVal pintContractID As Integer, pintPhaseID As Integer, pintLotID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarkItems", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintContractID)
        objDatabase.Add("@PhaseID", pintPhaseID)
        objDatabase.Add("@LotID", pintLotID)
        GetContractMarkPhaseLotMarkItems = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetContractChildItems(ByVal pintContractID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_getchildobject_ids", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractID", pintContractID)
        GetContractChildItems = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetContractReports(ByVal pintModuleID As Integer, ByVal pintContractID As Integer, ByVal pBlnMyReports As Boolean) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_getreports", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ModuleID", pintModuleID)
        objDatabase.Add("@ContractID", pintContractID)
        objDatabase.Add("@MyReports", pBlnMyReports)
        GetContractReports = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetContractReportsModules(ByVal pintContractID As Integer, ByVal pBlnMyReports As Boolean) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_getreportmodules", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractID", pintContractID)
        objDatabase.Add("@MyReports", pBlnMyReports)
        GetContractReportsModules = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    ''' <summary>
    ''' Returns the procedure's DataSet with its tables left unnamed. Archive does not call this
    ''' itself, so any check before archiving is up to the caller.
    ''' </summary>
    Public Function CheckIfCanArchive(ByVal pintContractID As Integer) As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_archive_checkcanarchive", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ID", pintContractID)
        CheckIfCanArchive = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    ''' <summary>
    ''' Runs the archive procedure only for its effect. The scalar it returns is discarded, and
    ''' DeleteNestingData is passed as a Boolean.
    ''' </summary>
    Public Sub Archive(ByVal pintContractID As Integer, ByVal pboolDeleteNestingData As Boolean)
        Dim objDatabase As New Support.Database("p_obj_contract_archive", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ID", pintContractID)
        objDatabase.Add("@DeleteNestingData", pboolDeleteNestingData)
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Takes only the contract id, with no counterpart to the DeleteNestingData flag. The scalar
    ''' result is discarded.
    ''' </summary>
    Public Sub UnArchive(ByVal pintContractID As Integer)
        Dim objDatabase As New Support.Database("p_obj_contract_unarchive", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ID", pintContractID)
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

End Class

End Namespace
