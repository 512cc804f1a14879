' Loads and saves nesting options, optionally for one production workstation, and stores or
' deletes nest results. Callers set ProductionWorkStationID before calling GetByID or Update; when
' it is positive, GetByID goes through GetByWorkstationID. Update writes the workstation ID into
' the first row before the base save. Once Update has had to add that column, it keeps the saw
' blade, grip end zone and angle filler gap in public fields, and later GetByID calls copy them
' over the loaded first row. This state lives in the instance, so it lasts only while one object
' is reused.
Imports System.Data.SqlClient
Namespace Nesting
Public Class Nesting
    Inherits Base.BaseBusinessObject
    ''' <summary>
    ''' Zero or less makes GetByID use its plain procedure call. Update writes this value into every
    ''' saved set, so 0 is saved when it was never assigned.
    ''' </summary>
    Public ProductionWorkStationID As Integer
    ''' <summary>
    ''' Set by Update when the data set had no workstation column; once set, each Update takes the
    ''' three values below from the data set again. GetByID then overwrites the first row with them.
    ''' </summary>
    Public workstationvalueset As Boolean
    ''' <summary>
    ''' These values are read with CDbl during Update, so a DBNull in any of the three columns makes
    ''' Update throw before the base save.
    ''' </summary>
    Public workstationsawblade As Double
    Public workstationendzone As Double
    Public workstationAngleFillerGap As Double
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' Table alias
        TableAlias1 = "Nesting"
        TableAlias2 = "Nesting_Meta"
        TableAliasSearch = "NestingOption"

        ' Stored Proceudure Names
        StoredProcInsert = ""
        StoredProcUpdate = "p_obj_Nesting_update"
        StoredProcDelete = "p_obj_contractnesting_deletebyid"
        StoredProcDeleteByID = "p_obj_contractnesting_deletebyid"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_Nesting_getbyid"
    End Sub

    Public Sub InsertItemNest(ByVal tobjDataSet As DataSet, ByVal tintSourceTypeID As Integer, ByVal tintSourceKey As Integer, ByVal tintSourceSubkey As Integer, ByVal tintItemID As Integer)
      ' Sends the nest result set as one XML string together with the source type, key, subkey and
      ' item it belongs to. The scalar result is dropped.
      Dim aDatabase As New Support.Database("p_obj_nest_insert_result", ConnectString, True, False, True)

      aDatabase.Add("@UserName", UserName)
      aDatabase.Add("@XML", tobjDataSet.GetXml)
      aDatabase.Add("@SourceTypeID", tintSourceTypeID)
      aDatabase.Add("@SourceKey", tintSourceKey)
      aDatabase.Add("@SourceSubKey", tintSourceSubkey)
      aDatabase.Add("@ItemID", tintItemID)

      aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    Public Function GetByWorkstationID(ByVal tintEntityID As Integer, ByVal tintWorkStationID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False) As DataSet
        ' Uses the get-by-ID procedure with an extra workstation parameter, and always runs as the
        ' current user. The cancel flag is sent as bit 1 only when it is true; otherwise the
        ' parameter is left out.
        Dim aDatabase As New Support.Database(StoredProcGetByID, ConnectString, True, False, True)
        Dim aDataSet As DataSet

        aDatabase.Add("@username", UserName)
        aDatabase.Add("@id", tintEntityID)
        aDatabase.Add("@ProductionWorkStationID", tintWorkStationID)
        If tblnCancelRecentlyUsed Then
            aDatabase.Add("@CancelRecentlyUsed", 1) 'bit
        End If

        aDataSet = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        aDataSet.DataSetName = TableAlias1 & "Object"
        RenameDataTables(aDataSet)

        Return (aDataSet)
    End Function
    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        If ProductionWorkStationID > 0 Then
            Dim nestds As DataSet = GetByWorkstationID(tintEntityID, ProductionWorkStationID, tblnCancelRecentlyUsed)
            ' The kept values win over what the procedure returned. For example, a loaded
            ' SawBladeThick of 3 is replaced by 4.5 kept from the last Update. This requires the
            ' first table to have at least one row.
            If workstationvalueset = True Then
                nestds.Tables(0).Rows(0)("SawBladeThick") = workstationsawblade
                nestds.Tables(0).Rows(0)("GripEndZone") = workstationendzone
                nestds.Tables(0).Rows(0)("AngleFillerGap") = workstationAngleFillerGap
            End If
            Return nestds
        End If


        Dim aDatabase As Support.Database
        Dim aDataSet As DataSet

        If StoredProcGetByID = "" Then
            Throw New Exception(("This object does not support GetByID functionality"))
        End If

        ' An empty run-as name falls back to the current user, so "" and an omitted name behave
        ' the same. The workstation path above ignores strRunAsUser entirely.
        If strRunAsUser = "" Then strRunAsUser = UserName

        aDatabase = New Support.Database(StoredProcGetByID, ConnectString, True, False, True)

        aDatabase.Add("@username", strRunAsUser)
        aDatabase.Add("@id", tintEntityID)
        If tblnCancelRecentlyUsed Then
            aDatabase.Add("@CancelRecentlyUsed", 1) 'bit
        End If

        aDataSet = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        aDataSet.DataSetName = TableAlias1 & "Object"

        RenameDataTables(aDataSet)

        Return aDataSet
    End Function

    Public Overridable Overloads Sub Update(ByVal tobjDataSet As Object)

        ' DataTable column lookup ignores case when the name is unique. So
        ' "ProductionWorkStationID" and "ProductionWorkstationID" reach the same column.
        If DirectCast(tobjDataSet, DataSet).Tables(0).Columns.Contains("ProductionWorkStationID") Then
            CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("ProductionWorkstationID") = ProductionWorkStationID
            ' Once the values are kept, each later save refreshes them from this set, so GetByID
            ' hands back what was last saved.
            If workstationvalueset = True Then
                workstationsawblade = CDbl(CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("SawBladeThick"))
                workstationendzone = CDbl(CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("GripEndZone"))
                workstationAngleFillerGap = CDbl(CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("AngleFillerGap"))
            End If

        Else
            ' Columns.Add with only a name creates a String column, so the ID is stored as text.
            ' Setting the flag here makes every later GetByID overwrite the loaded values.
            CType(tobjDataSet, DataSet).Tables(0).Columns.Add("ProductionWorkstationID")
            CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("ProductionWorkstationID") = ProductionWorkStationID
            workstationvalueset = True
            workstationsawblade = CDbl(CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("SawBladeThick"))
            workstationendzone = CDbl(CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("GripEndZone"))
            workstationAngleFillerGap = CDbl(CType(tobjDataSet, DataSet).Tables(0).Rows(0).Item("AngleFillerGap"))

        End If
        ' The base save runs after the ID is written, so the workstation ID goes out with the row.
        MyBase.Update(tobjDataSet)


    End Sub


    Public Sub DeleteNest(ByVal tintSourceTypeID As Integer, ByVal tintSourceKey As Integer)
      ' Identifies results by source type and key only, without the subkey or item that
      ' InsertItemNest sends.
      Dim aDatabase As New Support.Database("p_obj_nest_delete_result", ConnectString, True, False, True)

      aDatabase.Add("@UserName", UserName)
      aDatabase.Add("@SourceTypeID", tintSourceTypeID)
      aDatabase.Add("@SourceKey", tintSourceKey)
      aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

End Class
End Namespace
