' Sets up a payment-terms business object: the constructor passes the user name and connection
' string to the base class, with empty strings for its last two arguments, and registers the table
' aliases and six stored procedure names used by inherited operations.
Imports System.Data.SqlClient

Namespace Suppliers
Public Class PaymentTerms
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        'Set up table aliases
        Me.TableAlias1 = "PaymentTerms"
        Me.TableAlias2 = "PaymentTerms_Meta"
        Me.TableAliasSearch = "PaymentTerms"

        ' Setup the stored procedures
        Me.StoredProcInsert = "p_obj_PaymentTerms_insert"
        Me.StoredProcUpdate = "p_obj_PaymentTerms_update"
        Me.StoredProcDelete = "p_obj_PaymentTerms_delete"
        Me.StoredProcSearch = "p_obj_PaymentTerms_search"
        Me.StoredProcGetByID = "p_obj_PaymentTerms_getbyid"
        Me.StoredProcDeleteByID = "p_obj_PaymentTerms_deletebyid"

    End Sub
End Class
End Namespace
