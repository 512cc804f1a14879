' Handles estimate subsections through stored procedures. The constructor sets the standard
' insert, update, delete and get-by-ID names for the base business object, and the other methods
' call fixed procedures for subsection sets, copying, extras, item listings and moving or deleting
' items. Each call builds a Database command with the current user name and either runs it for its
' effect or returns a DataSet whose tables are named by position. The loaders return Nothing when
' StoredProcGetByID is empty.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Estimating
Public Class EstimateSubSection
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' Only two aliases are used, for subsection rows and their metadata; TableAlias1 also
        ' gives the DataSetName EstimateSubSectionObject in the loaders below.
        TableAlias1 = "EstimateSubSection"
        TableAlias2 = "EstimateSubSection_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAlias5 = ""
        TableAlias6 = ""
        TableAlias7 = ""
        TableAlias8 = ""
        TableAlias9 = ""
        TableAlias10 = ""
        TableAliasSearch = ""

        'MUST HAVE THIS
        StoredProcInsert = "p_obj_estimate_subsection_insert"
        StoredProcUpdate = "p_obj_estimate_subsection_update"
        StoredProcDelete = "p_obj_estimate_subsection_delete"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_estimate_subsection_getbyid"
        StoredProcDeleteByID = "p_obj_estimate_subsection_deletebyid"
    End Sub


#Region "Methods"

    ''' <summary>
    ''' Runs the procedure only for its effect; the scalar result is discarded.
    ''' </summary>
    Public Sub AddSubsectionSet(ByVal tnEstimateID As Integer, ByVal tnSubsectionSetID As Integer)
        Dim objData As Database

        objData = New Database("p_obj_estimate_subsection_set", ConnectString, True, False, True)

        objData.Add("@username", UserName)
        objData.Add("@EstimateID", tnEstimateID)
        objData.Add("@SubsectionSetID", tnSubsectionSetID)
        objData.Execute(Database.ResultType.Scalar, False, True)

    End Sub
    ''' <summary>
    ''' Returns the copy procedure's scalar as an Integer; startNumber and increment are always
    ''' sent, so the procedure receives -1 for each when the caller gives none.
    ''' </summary>
    Public Function CopySubsection(ByVal tnEstimateID As Integer, ByVal tnSourceSubsectionID As Integer, ByVal tcTargetSubsectionName As String, ByVal tnQuantity As Double, ByVal tcDescription As String, _
                                   ByVal tnUnitID As Integer, ByVal tnMergeSubsection As Byte, Optional ByVal startNumber As Integer = -1, Optional ByVal increment As Integer = -1) As Integer
        Dim objData As Database

        objData = New Database("p_obj_estimate_subsection_copy", ConnectString, True, False, True)

        objData.Add("@username", UserName)
        objData.Add("@EstimateID", tnEstimateID)
        objData.Add("@SourceSubsectionID", tnSourceSubsectionID)
        objData.Add("@TargetSubsectionName", tcTargetSubsectionName)
        objData.Add("@Quantity", tnQuantity)
        objData.Add("@Description", tcDescription)
        objData.Add("@StartNumber", startNumber)
        objData.Add("@Increment", increment)
        ' A unit ID of 0 means none: @UnitID is then left off the call entirely, so the procedure
        ' gets no value for it rather than 0.
        If tnUnitID <> 0 Then
            objData.Add("@UnitID", tnUnitID)
        End If
        objData.Add("@MergeSubsection", tnMergeSubsection)
        Return CInt(objData.Execute(Database.ResultType.Scalar, False, True))

    End Function
    Public Overridable Function GetExtras(ByVal tintEntityID As Integer) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        ' Returns Nothing rather than throwing when no get-by-ID procedure is configured; the
        ' constructor sets one, so this matters only if it is cleared.
        If StoredProcGetByID = "" Then
            Return Nothing
        End If

        objData = New Database("p_obj_estimate_subsection_get_extras", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintEntityID)


        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = TableAlias1 & "Object"
        ' Named by position, extras first and metadata second, using the same table names as
        ' EstimateItemListing.GetExtras.
        objDataSet.Tables(0).TableName = "EstimateExtra"
        objDataSet.Tables(1).TableName = "EstimateExtra_Meta"

        Return objDataSet
    End Function
    Public Overridable Function GetItemListing(ByVal tintEntityID As Integer, Optional ByVal includeFittings As Boolean = False) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        If StoredProcGetByID = "" Then
            Return Nothing
        End If

        objData = New Database("p_obj_estimate_subsection_get_itemlisting", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintEntityID)
        ' The flag defaults to False; whatever its value, the naming below touches only the first
        ' two tables.
        objData.Add("@IncludeFittings", includeFittings)


        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = TableAlias1 & "Object"
        objDataSet.Tables(0).TableName = "ItemListing"
        objDataSet.Tables(1).TableName = "ItemListing_Meta"

        Return objDataSet
    End Function
    Public Overridable Function GetItemListing_Lite(ByVal tintEntityID As Integer) As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet

        If StoredProcGetByID = "" Then
            Return Nothing
        End If

        ' Same shape and naming as GetItemListing, without the fittings flag.
        objData = New Database("p_obj_estimate_subsection_get_itemlisting_Lite", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@id", tintEntityID)

        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = TableAlias1 & "Object"
        objDataSet.Tables(0).TableName = "ItemListing"
        objDataSet.Tables(1).TableName = "ItemListing_Meta"

        Return objDataSet
    End Function

    Public Sub MoveToSubsection(ByVal pintEstimateSubsectionID As Integer, ByVal pstrXML As String)
        Dim objData As Database

        ' Calls an item listing procedure rather than a subsection one; pstrXML is sent exactly as
        ' the caller built it, together with the target subsection ID.
        objData = New Database("p_obj_estimate_itemlisting_move_to_subsection", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@EstimateSubsectionID", pintEstimateSubsectionID)
        objData.Add("@XML", pstrXML)
        objData.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Deletes extras by name within one subsection, running only for effect and ignoring the
    ''' scalar.
    ''' </summary>
    Public Sub DeleteItemExtras(ByVal EstimateSubsectionID As Integer, ByVal ExtraName As String)
        Dim objData As Database

        objData = New Database("p_obj_estimate_subsection_delete_item_extras", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objData.Add("@EstimateSubsectionID", EstimateSubsectionID)
        objData.Add("@ExtraName", ExtraName)
        objData.Execute(Database.ResultType.Scalar, False, True)
    End Sub

#End Region

End Class
End Namespace
