Imports VelveTra.Base
Imports System.Data.SqlClient
Imports VelveTra.Support

Namespace SystemSettings
    ''' <summary>
    ''' Has no logic of its own; the constructor only fills inherited BaseBusinessObject properties
    ''' with table aliases and stored procedure names.
    ''' </summary>
    Public Class TaxCode
        Inherits BaseBusinessObject


        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' The base constructor runs first with the user name and connection string; its last
            ' two arguments are empty strings.
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "TaxCode"
            Me.TableAlias2 = "TaxCode_Meta"
            ' Search uses the same alias as TableAlias1, not the meta table.
            Me.TableAliasSearch = "TaxCode"
            ' Each procedure name is p_obj_TaxCode_ followed by the operation.
            Me.StoredProcInsert = "p_obj_TaxCode_insert"
            Me.StoredProcUpdate = "p_obj_TaxCode_update"
            Me.StoredProcDelete = "p_obj_TaxCode_delete"
            Me.StoredProcSearch = "p_obj_TaxCode_search"
            Me.StoredProcGetByID = "p_obj_TaxCode_getbyid"
            ' Besides the usual insert, update, delete, search and get-by-ID procedures, tax codes
            ' also set export, import and delete-by-ID procedures.
            Me.StoredProcExport = "p_obj_TaxCode_export"
            Me.StoredProcImport = "p_obj_TaxCode_import"
            Me.StoredProcDeleteByID = "p_obj_TaxCode_deletebyid"


        End Sub

    End Class
End Namespace
