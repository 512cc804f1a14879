' Configures the assembly-item fitting object and adds two calls beyond the base operations.
' AddFittingGroup runs an insert procedure for a fitting group on an assembly item with a
' quantity. SaveAsNew sends a dataset as XML and returns the procedure's scalar as an Integer.
' Both use the user name and connection string fixed at construction.
Imports VelveTra.Support

Namespace Estimating

  Public Class EstimateAssemblyItemFitting
     Inherits Base.BaseBusinessObject

#Region " Constructors "

	   Public Sub New(
          ByVal tstrUserName As String,
          ByVal tstrConnectString As String
          )
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      ' Fittings also carry a process table, each with its _Meta partner. The first two names
      ' match those set by EstimateAssemblyItem.GetFittings.
      Me.TableAlias1 = "EstimateAssemblyItemFitting"
      Me.TableAlias2 = "EstimateAssemblyItemFitting_Meta"
      Me.TableAlias3 = "EstimateAssemblyItemFittingProcess"
      Me.TableAlias4 = "EstimateAssemblyItemFittingProcess_Meta"


      Me.TableAliasSearch = "EstimateAssemblyItemFitting"
      Me.StoredProcInsert = "p_obj_EstimateAssemblyItemFitting_insert"
      Me.StoredProcUpdate = "p_obj_EstimateAssemblyItemFitting_update"
      Me.StoredProcDelete = "p_obj_EstimateAssemblyItemFitting_delete"
      Me.StoredProcSearch = "p_obj_EstimateAssemblyItemFitting_search"
      Me.StoredProcGetByID = "p_obj_EstimateAssemblyItemFitting_getbyid"
      Me.StoredProcImport = "p_obj_EstimateAssemblyItemFitting_import"
      Me.StoredProcExport = "p_obj_EstimateAssemblyItemFitting_export"
      Me.StoredProcDeleteByID = "p_obj_EstimateAssemblyItemFitting_deletebyid"

    End Sub

#End Region

#Region " Functions "

    Public Function AddFittingGroup(
            pintEstimateAssemblyItemID As Integer,
            pintFittingGroupID As Integer,
            pintQuantity As Integer
            ) As Boolean
      Dim datDatabase As Database
      datDatabase = New Database(
            "p_obj_estimateassemblyitemfittinggroup_insert",
            Me.ConnectString,
            True, False, True
              )
      datDatabase.Add("@username", Me.UserName)
      datDatabase.Add("@EstimateAssemblyItemID", pintEstimateAssemblyItemID)
      datDatabase.Add("@FittingGroupID", pintFittingGroupID)
      datDatabase.Add("@Quantity", pintQuantity)

      ' The scalar passes through CInt and then CBool, so any nonzero result such as 1 or 2 gives
      ' True and 0 gives False. A DBNull result would make CInt throw.
      Return CBool(CInt(datDatabase.Execute(Database.ResultType.Scalar, False, True)))

    End Function

    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer

      Dim datDatabase As Database = New Database("p_obj_estimateassemblyitemfitting_save_as_new", ConnectString, True, False, True)
      With datDatabase
        .Add("@username", UserName)
        .Add("@XML", pobjDataSet.GetXml)
        ' Return within the With block ends the function once the scalar is converted.
        Return CInt(.Execute(Database.ResultType.Scalar, False, True))
      End With

    End Function

#End Region

  End Class

End Namespace 'EndNamespace
