' Declares the assembly-item extra object purely through configuration. The constructor names its
' data and metadata tables and the full set of stored procedures, and the base business object
' supplies the behaviour.
Imports VelveTra.Support

Namespace Estimating

  Public Class EstimateAssemblyItemExtra
     Inherits Base.BaseBusinessObject


#Region " Constructors "

    Public Sub New(
            ByVal tstrUserName As String,
            ByVal tstrConnectString As String
            )
      MyBase.New(tstrUserName, tstrConnectString, "", "")


      ' These names match the tables that EstimateAssemblyItem.GetExtras assigns, so either path
      ' yields the same table names.
      Me.TableAlias1 = "EstimateAssemblyItemExtra"
      Me.TableAlias2 = "EstimateAssemblyItemExtra_Meta"

      Me.TableAliasSearch = "EstimateAssemblyItemExtra"
      Me.StoredProcInsert = "p_obj_EstimateAssemblyItemExtra_insert"
      Me.StoredProcUpdate = "p_obj_EstimateAssemblyItemExtra_update"
      Me.StoredProcDelete = "p_obj_EstimateAssemblyItemExtra_delete"
      Me.StoredProcSearch = "p_obj_EstimateAssemblyItemExtra_search"
      Me.StoredProcGetByID = "p_obj_EstimateAssemblyItemExtra_getbyid"
      Me.StoredProcImport = "p_obj_EstimateAssemblyItemExtra_import"
      Me.StoredProcExport = "p_obj_EstimateAssemblyItemExtra_export"
      Me.StoredProcDeleteByID = "p_obj_EstimateAssemblyItemExtra_deletebyid"

    End Sub

#End Region


  End Class

End Namespace 'EndNamespace
