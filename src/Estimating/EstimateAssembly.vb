' Exposes estimate assemblies through the base business object plus three extra procedures.
' GetEstimateAssemblyItems loads an assembly's items. SaveAsNew sends a dataset as XML and returns
' the procedure's scalar as an Integer. RemoveItemsByFacility runs a procedure keyed by assembly
' and facility. Every call passes the current user name first, on the connection string given at
' construction.
Imports VelveTra.Support

Namespace Estimating

  Public Class EstimateAssembly
		Inherits Base.BaseBusinessObject

#Region " Constructors "

    Public Sub New(
            ByVal tstrUserName As String,
            ByVal tstrConnectString As String
            )

      MyBase.New(tstrUserName, tstrConnectString, "", "")

			' Assembly rows and item rows each have a data table and a _Meta table, four aliases
			' in all.
			Me.TableAlias1 = "EstimateAssembly"
			Me.TableAlias2 = "EstimateAssembly_Meta"

			Me.TableAlias3 = "EstimateAssemblyItem"
			Me.TableAlias4 = "EstimateAssemblyItem_Meta"

      Me.TableAliasSearch = "EstimateAssembly"
			' Besides the insert, update, delete, search and getbyid set, import and export
			' procedures are registered too. The Enquiry object does not set these.
			Me.StoredProcInsert = "p_obj_EstimateAssembly_insert"
			Me.StoredProcUpdate = "p_obj_EstimateAssembly_update"
			Me.StoredProcDelete = "p_obj_EstimateAssembly_delete"
			Me.StoredProcSearch = "p_obj_EstimateAssembly_search"
			Me.StoredProcGetByID = "p_obj_EstimateAssembly_getbyid"
			Me.StoredProcImport = "p_obj_EstimateAssembly_import"
			Me.StoredProcExport = "p_obj_EstimateAssembly_export"
      Me.StoredProcDeleteByID = "p_obj_EstimateAssembly_deletebyid"

    End Sub

#End Region

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the EstimateAssemblyItems for an EstimateAssembly record
    ''' </summary>
    ''' <param name="pintEstimateAssemblyID">The "ID" of the EstimateAssembly record
    ''' in the intranet database</param>
    ''' <returns>A dataset containing the EstimateAssemblyItem</returns>
    ''' --------------------------------------------------------------------------------
    Public Function GetEstimateAssemblyItems(ByVal pintEstimateAssemblyID As Integer) As DataSet

      Dim dstData As DataSet
      ' The procedure name is fixed here rather than taken from the configured procedure
      ' properties.
      Dim datDatabase As New Database(
              "p_obj_estimateassembly_get_estimateassemblyitems",
              Me.ConnectString, True, False, True
                )

      'Add the ID parameter
      datDatabase.Add("@username", Me.UserName)
      datDatabase.Add("@id", pintEstimateAssemblyID)

      'Execute the procedure and return
      dstData = DirectCast(datDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

      'Set the names for the tables
      If dstData.Tables.Count Then
				' Only the first result set is named; any others keep their default names. A zero
				' count skips the renaming and returns the dataset as is.
				dstData.Tables(0).TableName = "EstimateAssemblyItem"
      End If

      Return dstData

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <param name="pobjDataSet">The dataset with the data to save</param>
    ''' --------------------------------------------------------------------------------
    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer

      Dim datDatabase As Database = New Database("p_obj_estimateassembly_save_as_new", ConnectString, True, False, True)

      With datDatabase
        .Add("@username", UserName)
        .Add("@XML", pobjDataSet.GetXml)
        ' Return inside With exits the function directly. CInt throws if the scalar is DBNull or
        ' not numeric.
        Return CInt(.Execute(Database.ResultType.Scalar, False, True))
      End With

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <param name="EstimateAssemblyID">The ID of estimateassembly</param>
    ''' <param name="FacilityID">The Facility ID</param>
    ''' --------------------------------------------------------------------------------
    Public Sub RemoveItemsByFacility(EstimateAssemblyID As Integer, FacilityID As Integer)

      Dim dtsData As DataSet
      Dim datDatabase As Database = New Database("p_obj_estimateassembly_remove_items_by_facility", ConnectString, True, False, True)

      With datDatabase
        .Add("@username", UserName)
        .Add("@ID", EstimateAssemblyID)
        .Add("@FacilityID", FacilityID)
        ' Any effect lies in the procedure itself; nothing is returned to the caller.
        dtsData = DirectCast(.Execute(Database.ResultType.DataSet, False, True), DataSet)
      End With

    End Sub

  End Class 'EndClass

End Namespace 'EndNamespace
