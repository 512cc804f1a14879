' Runs each step of the EDI file workflow through one stored procedure per method. The steps are:
' finding suppliers, creating fabricator or supplier files, recording received files, reading,
' resending, cancelling and nesting them, and marking them sent. Every method builds a fresh
' Support.Database, passes the user name first and executes it. Data sets passed in travel as a
' single XML string from GetXml. The create, send-again and resend calls rename their first two
' result tables to "EMail" and "Table". Those calls therefore rely on the procedures returning at
' least two tables in that order.
Imports System.Data.SqlClient

Namespace Nesting
Public Class EDI
  Inherits Base.BaseBusinessObject

  Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
    MyBase.New(tstrUserName, tstrConnectString, "", "")

    ' Table alias
    TableAlias1 = ""
    TableAlias1 = ""
    TableAlias2 = ""
    TableAliasSearch = ""


    ' Stored Proceudure Names
    StoredProcInsert = ""
    StoredProcUpdate = ""
    ' Delete-by-ID is the only procedure set here. The insert, update, search and get-by-ID names
    ' stay blank, so this class does its work through its own methods.
    StoredProcDeleteByID = "p_obj_production_edifile_deletebyid"
    StoredProcSearch = ""
    StoredProcGetByID = ""

  End Sub
  ''' <summary>
  ''' The whole source set is serialized by GetXml, so the procedure receives all its tables and
  ''' rows as one XML string. SourceItems must not be Nothing, because GetXml would then throw.
  ''' intMode is passed through unchanged.
  ''' </summary>
  Public Function GetSuppliers(ByVal intMode As Integer, ByVal SourceItems As DataSet) As DataSet

    Dim aDatabase As New Support.Database("p_obj_Production_EDI_Suppliers_Select", ConnectString, True, False, True)

    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@Mode", intMode)
    aDatabase.Add("@SourceItems", SourceItems.GetXml)

    Return aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

  End Function

  ''' <summary>
  ''' Passes the batch number as a string, with the contract and nesting result IDs, to find
  ''' suppliers not yet sent to.
  ''' </summary>
  Public Function GetSuppliersNotSentTo(strEDIBatchNo As String, intContractID As Integer, intNestingResultID As Integer) As DataSet

    Dim aDatabase As New Support.Database("p_obj_Production_EDI_Suppliers_Select_Not_Sent_To", ConnectString, True, False, True)

    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@EDIBatchNo", strEDIBatchNo)
    aDatabase.Add("@ContractID", intContractID)
    aDatabase.Add("@NestingResultID", intNestingResultID)

    Return aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

  End Function

  ''' <summary>
  ''' exportEdiFile is always sent, as False when the caller omits it, so the procedure gets the
  ''' parameter on every call.
  ''' </summary>
  Public Function GetSentEDIFiles(ByVal pintLicenceMode As Byte, ByVal pstrContractIDs As String, ByVal pintContractListingTypeID As Integer, Optional exportEdiFile As Boolean = False) As DataSet
    'AWIP-66 Modified to include a parameter for whether a file generated or is download only
    Dim aDatabase As New Support.Database("p_obj_production_edifiles_sent", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@LicenceMode", pintLicenceMode)
    aDatabase.Add("@ContractIDs", pstrContractIDs)
    aDatabase.Add("@ContractListingTypeID", pintContractListingTypeID)
    aDatabase.Add("@ExportEdiFile", exportEdiFile)
    Return (aDatabase.Execute(Support.Database.ResultType.DataSet, False, True))
  End Function

  Public Function GetReceivedEDIFiles(ByVal pintLicenceMode As Byte, Optional ByVal pintCadInterfaceTypeID As Byte = 0) As DataSet
    Dim aDatabase As New Support.Database("p_obj_production_edifiles_received", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@LicenceMode", pintLicenceMode)
    ' The interface type is always sent. When the caller gives none, 0 is sent.
    aDatabase.Add("@CadInterfaceTypeID", pintCadInterfaceTypeID)
    Return (aDatabase.Execute(Support.Database.ResultType.DataSet, False, True))
  End Function

  Public Function EDIFileFabricatorInsert(ByVal intEDIFileType As Integer, ByVal strXML As String, ByVal intSupplierId As Integer, ByVal intNestingResultId As Integer, ByVal intPurchaseOrderID As Integer, ByVal intBatchNo As Integer, ByVal intWorkstationID As Integer, ByVal blnCutToLength As Boolean) As DataSet

    Dim aDatabase As Support.Database = Nothing

    ' Only type 2 picks the preliminary procedure; every other value, including unexpected ones,
    ' picks the detailed one. For example, 2 calls createprelim without @CutToLength, and 3 calls
    ' createdetailed with it.
    If intEDIFileType = 2 Then '2 = ProductionEDIFileTypeID.Preliminary
      aDatabase = New Support.Database("p_obj_production_edifile_fabricator_createprelim", ConnectString, True, False, True)
    Else
      aDatabase = New Support.Database("p_obj_production_edifile_fabricator_createdetailed", ConnectString, True, False, True)
    End If

    With aDatabase
      .Add("@UserName", UserName)
      .Add("@XMLMarkItems", strXML)
      .Add("@SupplierId", intSupplierId)
      .Add("@NestingResultId", intNestingResultId)
      .Add("@PurchaseOrderID", intPurchaseOrderID)
      .Add("@BatchNo", intBatchNo)
      .Add("@WorkstationID", intWorkstationID)
      ' This test must stay in step with the one that chose the procedure, so that the
      ' cut-to-length flag reaches only the detailed procedure.
      If intEDIFileType <> 2 Then '2 = ProductionEDIFileTypeID.Preliminary
        .Add("@CutToLength", blnCutToLength)
      End If
    End With

    Dim dsPrelimXML As DataSet
    dsPrelimXML = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

    ' Indexes 0 and 1 require two result tables; fewer raises an index error. After renaming,
    ' later code can find the tables as "EMail" and "Table".
    dsPrelimXML.Tables(0).TableName = "EMail"
    dsPrelimXML.Tables(1).TableName = "Table"

    aDatabase = Nothing

    Return dsPrelimXML

  End Function

  Public Function EDIFileSupplierInsert(ByVal intContractID As Integer, ByVal intEDIFileType As Integer) As DataSet

    Dim aDatabase As Support.Database = Nothing

    ' The supplier side uses type 4 for preliminary files, not the 2 that the fabricator insert
    ' uses. Any other value gives the detailed procedure.
    If intEDIFileType = 4 Then
      aDatabase = New Support.Database("p_obj_production_edifile_supplier_createprelim", ConnectString, True, False, True)
    Else
      aDatabase = New Support.Database("p_obj_production_edifile_supplier_createdetailed", ConnectString, True, False, True)
    End If

    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@ContractID", intContractID)

    Dim dsPrelimXML As DataSet
    dsPrelimXML = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

    dsPrelimXML.Tables(0).TableName = "EMail"
    dsPrelimXML.Tables(1).TableName = "Table"

    aDatabase = Nothing

    Return dsPrelimXML

  End Function

  Public Function EDIFileReceived(ByVal strID As String, ByVal strXML As String, ByVal strEMail As String) As Integer

    Dim aDatabase As Support.Database
    Dim intEDIFileID As Integer

    aDatabase = New Support.Database("p_obj_Production_EDIFile_Received", ConnectString, True, False, True)

    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@ID", strID)
    aDatabase.Add("@XML", strXML)
    aDatabase.Add("@EMail", strEMail)

    ' The procedure's scalar result is handed back unchanged as the file ID.
    intEDIFileID = aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    Return intEDIFileID

  End Function

  Public Function GetEDIFileData(ByVal intEDIFileID As Integer, ByVal pintEDIFileTypeID As Byte, ByVal pintEDISentReceived As Byte) As DataSet

    Dim aDatabase As Support.Database
    Dim dsReturn As DataSet

    aDatabase = New Support.Database("p_obj_production_edifile_getfromtable", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@EDIFileID", intEDIFileID)
    aDatabase.Add("@FileType", pintEDIFileTypeID)
    aDatabase.Add("@SentReceived", pintEDISentReceived)
    dsReturn = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    ' With the set named "CADFile" and its first table named "Item", XML written from this set has
    ' a CADFile root holding one Item element per row.
    dsReturn.DataSetName = "CADFile"
    dsReturn.Tables(0).TableName = "Item"


    Return dsReturn

  End Function

  ''' <summary>
  ''' Produces the same result shape as the create calls: two tables renamed "EMail" and "Table".
  ''' </summary>
  Public Function EDIFileSendAgain(ByVal intSupplierID As Integer, ByVal intContractID As Integer, ByVal intNestingResultID As Integer) As DataSet

    Dim aDatabase As Support.Database
    Dim dsReturn As DataSet

    aDatabase = New Support.Database("p_obj_Production_EDIFile_Send_Again", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@SupplierID", intSupplierID)
    aDatabase.Add("@ContractID", intContractID)
    aDatabase.Add("@NestingResultID", intNestingResultID)
    dsReturn = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    dsReturn.Tables(0).TableName = "EMail"
    dsReturn.Tables(1).TableName = "Table"


    Return dsReturn

  End Function

  Public Function EDIFileCancel(ByVal intEDIFileId As Integer) As DataSet

    Dim aDatabase As Support.Database
    Dim dsReturn As DataSet

    aDatabase = New Support.Database("p_obj_Production_EDIFile_Cancel", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@EDIFileId", intEDIFileId)
    ' The tables come back without renaming, so they keep whatever names the data layer gives
    ' them.
    dsReturn = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

    Return dsReturn

  End Function

  ''' <summary>
  ''' The file type goes as a string here, while GetEDIFileData takes it as a byte.
  ''' </summary>
  Public Function EDIFileResend(ByVal intEDIFileId As Integer, ByVal strEDIFileType As String, ByVal pintLicenceMode As Byte) As DataSet

    Dim aDatabase As New Support.Database("p_obj_production_edifile_resend", ConnectString, True, False, True)
    With aDatabase
      .Add("@UserName", UserName)
      .Add("@EDIFileId", intEDIFileId)
      .Add("@FileType", strEDIFileType)
      .Add("@LicenceMode", pintLicenceMode)
    End With
    Dim dsReturn As DataSet
    dsReturn = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    dsReturn.Tables(0).TableName = "EMail"
    dsReturn.Tables(1).TableName = "Table"

    Return dsReturn

  End Function

  Public Function EDIFileSelectItems(ByVal intEDIFileID As Integer, ByVal intCADInterfaceType As Integer) As DataSet
    'Nestls a Barcmpli with its associated marks
    Dim aDatabase As Support.Database

    ' Interface type 4 reads the preliminary items; every other value reads the detailed ones.
    If intCADInterfaceType = 4 Then ' DPS
      aDatabase = New Support.Database("p_obj_production_edifiles_fabricator_select_prelim_items", ConnectString, True, False, True)
    Else  'Ocid or dxf
      aDatabase = New Support.Database("p_obj_production_edifiles_fabricator_select_detailed_items", ConnectString, True, False, True)
    End If

    Dim aDataset As DataSet

    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@EDIFileId", intEDIFileID)

    aDataset = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

    'set table names
    aDataset.Tables(0).TableName = "ParentBar"
    aDataset.Tables(1).TableName = "Marks"
    aDataset.Tables(2).TableName = "BarCMPLIID"
    aDataset.Tables(3).TableName = "NotCovered"

    ' The procedure must return the four tables in the order named above. Both ParentBar and Marks
    ' need BarNo and StatusID columns for the relation below, or the column lookups return Nothing
    ' and building the relation fails.
    Dim colParent(1) As DataColumn
    Dim colMarks(1) As DataColumn
    Dim dtrCmpliMark As DataRelation

    colParent(0) = aDataset.Tables("ParentBar").Columns("BarNo")
    colParent(1) = aDataset.Tables("ParentBar").Columns("StatusID")

    colMarks(0) = aDataset.Tables("Marks").Columns("BarNo")
    colMarks(1) = aDataset.Tables("Marks").Columns("StatusID")


    ' Links each ParentBar row to the Marks rows that share both BarNo and StatusID. Adding the
    ' relation also adds a unique constraint on the parent pair and a foreign key on the marks. So
    ' duplicate pairs in ParentBar, or a mark whose pair matches no bar, make Add throw.
    dtrCmpliMark = New DataRelation("Marks", colParent, colMarks)
    aDataset.Relations.Add(dtrCmpliMark)

    ' With Nested set, GetXml and WriteXml write each Marks row inside its ParentBar element
    ' instead of as a separate list. For example, a bar with two marks becomes one ParentBar
    ' element holding two Marks elements.
    dtrCmpliMark.Nested = True

    aDatabase = Nothing

    Return aDataset

  End Function
  Public Function EDIFileNestingInsert(ByVal intEDIFileID As Integer, ByVal intSupplierID As Integer, ByVal dsItems As DataSet, ByVal pintCadInterfaceTypeID As Byte, ByVal AutoReleasePO As Boolean) As DataSet

    Dim aDatabase As New Support.Database("p_obj_production_edifiles_nesting_insert", ConnectString, True, False, True)
    Dim aDataset As DataSet

    With aDatabase
      .Add("@UserName", UserName)
      .Add("@EDIFileId", intEDIFileID)
      .Add("@SupplierID", intSupplierID)
      ' The items set goes through GetXml. Its DataSetName, table names and any nested relations
      ' therefore decide the XML element layout the procedure receives.
      .Add("@XML", dsItems.GetXml)
      .Add("@CadInterfaceTypeID", pintCadInterfaceTypeID)
      .Add("@AutoReleasePO", AutoReleasePO)
    End With

    aDataset = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    ' Only the first result table is renamed, to "PurchaseOrders"; any others keep their default
    ' names.
    aDataset.Tables(0).TableName = "PurchaseOrders"

    Return aDataset

  End Function

  Public Function EDIFileSalesOrderInsert(ByVal intContractID As Integer, ByVal dsResults As DataSet) As Integer

    Dim aDatabase As New Support.Database("p_obj_contractnesting_salesorder_insert", ConnectString, True, False, True)

    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@ContractID", intContractID)
    aDatabase.Add("@XML", dsResults.GetXml)

    ' The results set goes as XML, and the procedure's scalar comes straight back to the caller.
    Return aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

  End Function
  ''' <summary>
  ''' The count comes back as a data set rather than a scalar value.
  ''' </summary>
  Public Function ReceivedEDIFileCount(ByVal pintLicenceMode As Byte) As DataSet
    Dim aDatabase As New Support.Database("p_obj_production_edifiles_received_count", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@LicenceMode", pintLicenceMode)
    Return (aDatabase.Execute(Support.Database.ResultType.DataSet, False, True))
  End Function
  ''' <summary>
  ''' Runs only for its effect; the scalar is dropped. The licence mode is an Integer here but a
  ''' Byte in the other calls.
  ''' </summary>
  Public Sub UpdateEDIFileToSent(ByVal pEDIFileID As Integer, ByVal pLicenceMode As Integer)
    Dim aDatabase As New Support.Database("p_obj_production_edifiles_updatetosent", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@EDIFileID", pEDIFileID)
    aDatabase.Add("@LicenceMode", pLicenceMode)
    aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
  End Sub
  ''' <summary>
  ''' Returns nothing: the scalar is dropped, so the check's outcome shows only in the database or
  ''' as an exception.
  ''' </summary>
  Public Sub EDIFileCheckIfSent(ByVal pEDIFileID As Integer)
    Dim aDatabase As New Support.Database("p_obj_production_edifiles_checkifsent", ConnectString, True, False, True)
    aDatabase.Add("@UserName", UserName)
    aDatabase.Add("@EDIFileID", pEDIFileID)
    aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
  End Sub
End Class
End Namespace
