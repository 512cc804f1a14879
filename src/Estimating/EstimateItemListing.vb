' Loads and saves estimate item listings and their related rows by calling named stored
' procedures, building each call as a Database command that carries the current user name and
' returning DataSets, single tables or single rows. The base business object supplies UserName,
' ConnectString, the table aliases and the procedure names set in the constructor. GetByID uses
' those configured names, while the other methods name their procedures directly. GetByID also
' reads EstimateSubsectionId, so that property has to be set before the call. Data going to the
' server travels as DataSet XML, and InsertExtras trims the caller's item listing table before
' sending it.
Imports VelveTra.Base
Imports VelveTra.Support

''' -----------------------------------------------------------------------------
''' Project	 : Estimating
''' Class	 : EstimateItemListing
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This object will hold all information required for the EstimateItemListing class
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Namespace Estimating
Public Class EstimateItemListing
    Inherits BaseBusinessObject

#Region "Class Variables"

    Private _EstimateSubsectionId As Integer

#End Region

#Region "Properties"

    Public Property EstimateSubsectionId() As Integer
        Get
            Return _EstimateSubsectionId
        End Get
        Set(ByVal Value As Integer)
            _EstimateSubsectionId = Value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The constructor will setup the table aliases and stored procedures
    ''' used by the EstimateItemListing object
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' Four aliases cover item listing rows, their metadata, usage process rows and their
        ' metadata; TableAlias1 also builds the DataSetName, giving ItemListingObject in the
        ' loaders below.
        TableAlias1 = "ItemListing"
        TableAlias2 = "ItemListing_Meta"
        TableAlias3 = "EstimateItemUsageProcess"
        TableAlias4 = "EstimateItemUsageProcess_Meta"
        TableAlias5 = ""
        TableAlias6 = ""
        TableAlias7 = ""
        TableAlias8 = ""
        TableAlias9 = ""
        TableAlias10 = ""
        TableAliasSearch = ""

        ' Of the procedures configured here, search is the one left empty; GetByID below treats an
        ' empty procedure name as an unsupported operation.
        StoredProcInsert = "p_obj_estimate_itemlisting_insert"
        StoredProcUpdate = "p_obj_estimate_itemlisting_update"
        StoredProcDelete = "p_obj_estimate_itemlisting_delete"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_estimate_itemlisting_getbyid"
        StoredProcDeleteByID = "p_obj_estimate_itemlisting_deletebyid"
    End Sub

#End Region

#Region "Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Method to retieve a set of data to repopulate a object in edit mode.
    ''' </summary>
    ''' <param name="tintEntityID"></param>
    ''' <returns>DataSet</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        ' The constructor sets this name, so the exception fires only if StoredProcGetByID is
        ' cleared later.
        If StoredProcGetByID = "" Then
            Throw New System.Exception("This object does not support GetByID functionality")
        End If

        If strRunAsUser = "" Then
            'strRunAsUser is set to "" or nothing if not inputted as anything else
            strRunAsUser = UserName
        End If

        objData = New Database(StoredProcGetByID, ConnectString, True, False, True)
        objData.Add("@username", strRunAsUser)
        objData.Add("@id", tintEntityID)
        ' The subsection ID comes from the object's property, not a parameter, so callers set
        ' EstimateSubsectionId first; if it is never set, 0 is sent.
        objData.Add("@EstimateSubsectionID", EstimateSubsectionId)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)
        ' The set is named ItemListingObject here, but naming the tables is left to the base
        ' class's RenameDataTables rather than done by position as in GetExtras.
        objDataSet.DataSetName = TableAlias1 & "Object"

        'Rename the datatables
        RenameDataTables(objDataSet)

        Return objDataSet
    End Function

    Public Overridable Function GetExtras(ByVal tintEntityID As Integer) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        ' Same guard as GetByID, but it returns Nothing instead of throwing, so callers must check
        ' the result.
        If StoredProcGetByID = "" Then
            Return Nothing
        End If

        objData = New Database("p_obj_estimate_itemlisting_get_extras", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintEntityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = TableAlias1 & "Object"
        ' Tables are named by position, so the procedure must return the extras first and their
        ' metadata second; fewer than two tables makes these indexers throw.
        objDataSet.Tables(0).TableName = "EstimateExtra"
        objDataSet.Tables(1).TableName = "EstimateExtra_Meta"

        Return objDataSet
    End Function

    Public Overridable Function GetItemFittings(ByVal tintEntityID As Integer) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        If StoredProcGetByID = "" Then
            Return Nothing
        End If

        objData = New Database("p_obj_estimate_itemlisting_get_fittings", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintEntityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = TableAlias1 & "Object"
        ' Same positional naming as GetExtras, giving EstimateItemFitting and
        ' EstimateItemFitting_Meta.
        objDataSet.Tables(0).TableName = "EstimateItemFitting"
        objDataSet.Tables(1).TableName = "EstimateItemFitting_Meta"

        Return objDataSet
    End Function

    ''' <summary>
    ''' Looks up usages for one item at one facility; FacilityID is 1 when the caller omits it.
    ''' </summary>
    Public Function ItemGetItemUsages(ByVal tnItemID As Integer, Optional ByVal FacilityID As Integer = 1) As DataTable
        Dim objData As New Database("p_obj_estimate_itemlisting_getitemusages", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@ItemID", tnItemID)
        objData.Add("@FacilityID", FacilityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        ' Only exactly one returned table counts as a result; zero tables or two or more both give
        ' Nothing.
        If objDataSet.Tables.Count = 1 Then
            Return objDataSet.Tables(0)
        End If

        Return Nothing
    End Function

    Public Function ItemGetItemUsagesBatchUpdate(ByVal ds As DataSet, Optional ByVal FacilityID As Integer = 1) As DataTable
        Dim objData As New Database("p_obj_estimate_itemlisting_batchupdate_getitemusages", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@XML", ds.GetXml)
        objData.Add("@FacilityID", FacilityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)
        If objDataSet.Tables.Count = 1 Then
            Return objDataSet.Tables(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Length and width are sent as Double values with the usage and item IDs; as above, only a
    ''' single returned table is handed back.
    ''' </summary>
    Public Function GetItemUsageProcesses(ByVal tnItemUsageID As Integer, ByVal tnItemID As Integer, ByVal tnLength As Double, ByVal tnWidth As Double) As DataTable

        Dim objData As New Database("p_obj_estimate_itemlisting_getusageprocesses", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@ItemUsageID", tnItemUsageID)
        objData.Add("@ItemID", tnItemID)
        objData.Add("@Length", tnLength)
        objData.Add("@Width", tnWidth)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        If objDataSet.Tables.Count = 1 Then
            Return objDataSet.Tables(0)
        End If

        Return Nothing

    End Function

    Public Function ItemGetEstimateSupplier(ByVal tnItemID As Integer, ByVal tnEstimateSupplier As Byte, Optional ByVal FacilityID As Integer = 1) As DataRow

        Dim objData As New Database("p_obj_estimate_itemlisting_getsupplier", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@ItemID", tnItemID)
        objData.Add("@EstimateSupplier", tnEstimateSupplier)
        objData.Add("@FacilityID", FacilityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        ' This reads Tables(0) directly, so at least one table must come back; a row is returned
        ' only when that table holds exactly one row, so two matching rows give Nothing, not the
        ' first.
        If objDataSet.Tables(0).Rows.Count = 1 Then
            Return objDataSet.Tables(0).Rows(0)
        End If

        Return Nothing

    End Function

    Public Function GetFittingProperties(ByVal tnItemUsageID As Integer, ByVal tnLength As Double) As DataRow
        Dim objData As New Database("p_obj_estimate_itemlisting_getusagefittingpercentages", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@ItemUsageID", tnItemUsageID)
        objData.Add("@Length", tnLength)


        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        ' Same rule as ItemGetEstimateSupplier: exactly one row, otherwise Nothing.
        If objDataSet.Tables(0).Rows.Count = 1 Then
            Return objDataSet.Tables(0).Rows(0)
        End If

        Return Nothing
    End Function

    ' Retrieves only those fields/data necessary for references,
    ' in that it does not return METADATA for Usages etc.
    Public Overridable Function GetItemListingByID_Lite(ByVal tintEntityID As Integer) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        If StoredProcGetByID = "" Then
            Return Nothing
        End If

        objData = New Database("p_obj_estimate_itemlisting_getbyid_lite", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintEntityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = TableAlias1 & "Object"
        ' Names are fixed literals that match TableAlias1 and TableAlias2; the first two result
        ' sets must be the listing and its metadata.
        objDataSet.Tables(0).TableName = "ItemListing"
        objDataSet.Tables(1).TableName = "ItemListing_Meta"

        Return objDataSet
    End Function

    ''' <summary>
    ''' Sends the whole DataSet as XML and returns the procedure's single scalar converted with
    ''' CInt.
    ''' </summary>
    Public Function SaveAsNew(ByVal tobjDataSet As DataSet) As Integer
        Dim objData As New Database("p_obj_estimate_itemlisting_saveasnew", ConnectString, True, False, True)

        objData.Add("@UserName", UserName)
        objData.Add("@XML", tobjDataSet.GetXml)

        Return CInt(objData.Execute(Database.ResultType.Scalar, False, True))
    End Function

    Public Function AddAssembly(ByVal EstimateSubsectionID As Integer, ByVal EstimateAssemblyID As Integer, ByVal Name As String, ByVal Description As String, ByVal Quantity As Integer) As Integer
        Dim objData As New Database("p_obj_estimate_itemlisting_assembly_add", ConnectString, True, False, True)
        Dim intResult As Integer

        objData.Add("@UserName", UserName)
        ' VB names are case-insensitive, so the EstimateSubsectionID parameter hides the
        ' EstimateSubsectionId property here; the value sent is the argument, not the object's
        ' property.
        objData.Add("@EstimateSubsectionID", EstimateSubsectionID)
        objData.Add("@EstimateAssemblyID", EstimateAssemblyID)
        objData.Add("@Name", Name)
        objData.Add("@Description", Description)
        objData.Add("@Quantity", Quantity)

        intResult = CInt(objData.Execute(Database.ResultType.Scalar, False, True))

        Return intResult
    End Function

    Public Function GetAssembly(ByVal ItemListingID As Integer) As DataSet
        Dim objData As New Database("p_obj_estimate_itemlisting_assembly_get", ConnectString, True, False, True)
        Dim objDataSet As DataSet

        objData.Add("@username", UserName)
        objData.Add("@ItemListingID", ItemListingID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = TableAlias1 & "Object"

        ' Only the first table is renamed, to Assembly; any further result sets keep their default
        ' names.
        objDataSet.Tables(0).TableName = "Assembly"

        Return objDataSet
    End Function

    ''' <summary>
    ''' Assemblies are addressed by a GUID string here, whereas AddAssembly and GetAssembly use
    ''' integer IDs; the scalar result comes back as an Integer.
    ''' </summary>
    Public Function UpdateAssembly(ByVal AssemblyGUID As String, ByVal AssemblyName As String, ByVal AssemblyDescription As String, ByVal AssemblyQuantity As Integer) As Integer
        Dim objData As New Database("p_obj_estimate_itemlisting_assembly_update", ConnectString, True, False, True)

        objData.Add("@UserName", UserName)
        objData.Add("@AssemblyGUID", AssemblyGUID)
        objData.Add("@AssemblyName", AssemblyName)
        objData.Add("@AssemblyDescription", AssemblyDescription)
        objData.Add("@AssemblyQuantity", AssemblyQuantity)

        Return CInt(objData.Execute(Database.ResultType.Scalar, False, True))
    End Function

    Public Sub InsertExtras(ByVal ItemListingDataset As DataSet, ByVal NewItemExtra As DataSet)
        ' Walks the columns from last to first so that RemoveAt does not shift indexes still to be
        ' visited, and drops every column except ItemListingID and ItemID. For example, with
        ' columns ItemListingID, Name, ItemID and Qty it removes index 3 and then index 1. This
        ' changes the caller's DataSet itself.
        For i As Integer = ItemListingDataset.Tables(0).Columns.Count - 1 To 0 Step -1
            If ItemListingDataset.Tables(0).Columns(i).ColumnName <> "ItemListingID" And ItemListingDataset.Tables(0).Columns(i).ColumnName <> "ItemID" Then
                ItemListingDataset.Tables(0).Columns.RemoveAt(i)
            End If
        Next
        ' Drops the extras metadata table so only extra rows reach the XML;
        ' DataTableCollection.Remove throws ArgumentException if no table by that name exists, so
        ' NewItemExtra is expected to be shaped like GetExtras output.
        NewItemExtra.Tables.Remove("EstimateExtra_meta")
        Dim Data As New Database("p_obj_estimate_itemlisting_insert_extras", ConnectString, True, False, True)
        Data.Add("@username", UserName)
        Data.Add("@xml", ItemListingDataset.GetXml)
        Data.Add("@NewItemExtra", NewItemExtra.GetXml)
        Data.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Unlike InsertExtras, the DataSet is sent as XML untrimmed, so all its tables and columns go
    ''' to the procedure.
    ''' </summary>
    Public Sub DeleteExtras(ByVal ItemListingDataset As DataSet)
        Dim Data As New Database("p_obj_estimate_itemlisting_delete_extras", ConnectString, True, False, True)
        Data.Add("@username", UserName)
        Data.Add("@xml", ItemListingDataset.GetXml)
        Data.Execute(Database.ResultType.Scalar, False, True)
    End Sub

#End Region

End Class
End Namespace
