Imports VelveTra.Support

Namespace Estimating
	Public Class EstimateAssemblyItem

		Inherits Base.BaseBusinessObject

#Region " Constructors "

		Public Sub New(
            ByVal tstrUserName As String,
            ByVal tstrConnectString As String
            )
			MyBase.New(tstrUserName, tstrConnectString, "", "")

			Me.TableAlias1 = "EstimateAssemblyItem"
			Me.TableAlias2 = "EstimateAssemblyItem_Meta"

			' Aliases 3 and 4 carry the item's usage processes and their metadata, next to the
			' item table and its metadata.
			Me.TableAlias3 = "EstimateAssemblyItemUsageProcess"
			Me.TableAlias4 = "EstimateAssemblyItemUsageProcess_Meta"


      Me.TableAliasSearch = "EstimateAssemblyItem"
			Me.StoredProcInsert = "p_obj_EstimateAssemblyItem_insert"
			Me.StoredProcUpdate = "p_obj_EstimateAssemblyItem_update"
			Me.StoredProcDelete = "p_obj_EstimateAssemblyItem_delete"
			Me.StoredProcSearch = "p_obj_EstimateAssemblyItem_search"
			Me.StoredProcGetByID = "p_obj_EstimateAssemblyItem_getbyid"
			Me.StoredProcImport = "p_obj_EstimateAssemblyItem_import"
			Me.StoredProcExport = "p_obj_EstimateAssemblyItem_export"
      Me.StoredProcDeleteByID = "p_obj_EstimateAssemblyItem_deletebyid"

    End Sub

#End Region

#Region "Functions"


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Gets the different usages for a given item</para>
    ''' <para>Returns number of values corresponding to no of Usages</para>
    ''' </summary>
    ''' <param name="pintItemID">The PK of a record in the StockMaster table </param>
    ''' --------------------------------------------------------------------------------
    Public Function GetItemUsages(ByVal pintItemID As Integer, Optional FacilityID As Integer = 1) As DataTable

      Dim dstData As DataSet
      Dim datDatabase As New Database(
            "p_obj_estimate_itemlisting_getitemusages",
            Me.ConnectString, True, False, True)

      ' And add the parameters required for the stored procedure
      datDatabase.Add("@username", Me.UserName)
      datDatabase.Add("@ItemID", pintItemID)
      ' FacilityID is 1 when the caller leaves it out.
      datDatabase.Add("@FacilityID", FacilityID)

      ' Execute the procedure and return
      dstData = DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
      ' Anything other than exactly one result set, whether none or several, gives Nothing.
      ' Callers must check before use.
      If dstData.Tables.Count = 1 Then
        Return dstData.Tables(0)
      Else
        Return Nothing
      End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' <para>Gets the different usages and the processes </para>
    ''' <para>Returns number of values corresponding to no of Usages</para>
    ''' </summary>
    ''' <param name="pintItemUsageID">The PK of a record in the ItemUsage table </param>
    ''' <param name="pintItemID">The FK of a record in the StockMaster table according to Itemid</param>
    ''' <param name="pdblLength">The total length to calculate the number of processes a usage should go through</param>
    ''' <param name="pdblWidth">The total width to calculate the number of processes a usage should go through</param>
    ''' --------------------------------------------------------------------------------
    Public Function GetItemUsageProcesses(ByVal pintItemUsageID As Integer, ByVal pintItemID As Integer,
                                          ByVal pdblLength As Double, ByVal pdblWidth As Double) As DataTable

      Dim dstData As DataSet
      Dim datDatabase As New Database(
                  "p_obj_estimate_itemlisting_getusageprocesses",
                  Me.ConnectString, True, False, True)

      ' And add the parameters required for the stored procedure
      datDatabase.Add("@username", Me.UserName)
      datDatabase.Add("@ItemUsageID", pintItemUsageID)
      datDatabase.Add("@ItemID", pintItemID)
      ' The procedure works out how many processes a usage goes through from these sizes, so they
      ' are passed through unchanged.
      datDatabase.Add("@Length", pdblLength)
      datDatabase.Add("@Width", pdblWidth)

      ' Execute the procedure and return
      dstData = DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
      ' As with usages, only a single result set is returned; any other count gives Nothing.
      If dstData.Tables.Count = 1 Then
        Return dstData.Tables(0)
      Else
        Return Nothing
      End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the extras for an EstimateAssemblyItem record
    ''' </summary>
    ''' <param name="pintEstimateAssemblyItemID">The "ID" of the EstimateAssemblyItem record
    ''' in the intranet database</param>
    ''' <returns>A dataset containing the EstimateAssemblyItemExtra</returns>
    ''' --------------------------------------------------------------------------------
    Public Overridable Function GetExtras(ByVal pintEstimateAssemblyItemID As Integer) As DataSet

      Dim dstData As DataSet
      Dim datDatabase As Database

      'If there is no getbyid procedure then we can't get the information.
      If Me.StoredProcGetByID = "" Then
        ' This gate checks the get-by-ID procedure, though a different procedure is called below.
        ' A subclass that clears StoredProcGetByID also turns off GetExtras and GetFittings.
        Return Nothing
      End If

      datDatabase = New Database(
              "p_obj_estimateassemblyitem_get_extras",
              Me.ConnectString, True, False, True
                )

      'Add the ID parameter
      datDatabase.Add("@username", Me.UserName)
      datDatabase.Add("@id", pintEstimateAssemblyItemID)

      'Execute the procedure and return
      dstData = DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

      'Set the names for the tables
      dstData.DataSetName = Me.TableAlias1 & "Object"
      ' The procedure must return item rows first and metadata second. These names match the
      ' aliases set in EstimateAssemblyItemExtra, and the dataset is named
      ' "EstimateAssemblyItemObject".
      dstData.Tables(0).TableName = "EstimateAssemblyItemExtra"
      dstData.Tables(1).TableName = "EstimateAssemblyItemExtra_Meta"

      Return dstData

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the fittings for an EstimateAssemblyItem record
    ''' </summary>
    ''' <param name="pintEstimateAssemblyItemID">The "ID" of the EstimateAssemblyItem record
    ''' in the intranet database</param>
    ''' <returns>A dataset containing the EstimateAssemblyItemFitting</returns>
    ''' --------------------------------------------------------------------------------
    Public Overridable Function GetFittings(ByVal pintEstimateAssemblyItemID As Integer) As DataSet

      Dim dstData As DataSet
      Dim datDatabase As Database

      'If there is no getbyid procedure then we can't get the information.
      If Me.StoredProcGetByID = "" Then
        Return Nothing
      End If

      datDatabase = New Database(
              "p_obj_estimateassemblyitem_get_fittings",
              Me.ConnectString, True, False, True
                )

      'Add the ID parameter
      datDatabase.Add("@username", Me.UserName)
      datDatabase.Add("@id", pintEstimateAssemblyItemID)

      'Execute the procedure and return
      dstData = DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

      'Set the names for the tables
      dstData.DataSetName = Me.TableAlias1 & "Object"
      ' Only the fitting table and its metadata are named here, in that result-set order. The
      ' fitting process aliases of EstimateAssemblyItemFitting are not filled by this call.
      dstData.Tables(0).TableName = "EstimateAssemblyItemFitting"
      dstData.Tables(1).TableName = "EstimateAssemblyItemFitting_Meta"

      Return dstData

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <param name="pobjDataSet">The dataset with the data to save</param>
    ''' --------------------------------------------------------------------------------
    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer

      ' Sends the whole dataset as XML and returns the procedure's scalar as an integer.
      Dim datDatabase As Database = New Database("p_obj_estimateassemblyitem_save_as_new", ConnectString, True, False, True)

      With datDatabase
        .Add("@username", UserName)
        .Add("@XML", pobjDataSet.GetXml)
        Return CInt(.Execute(Database.ResultType.Scalar, False, True))
      End With

    End Function

#End Region

  End Class

End Namespace 'EndNamespace
