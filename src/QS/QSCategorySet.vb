' Configures a QS category set business object entirely in its constructor. It hands table aliases
' and stored procedure names to the base class, and no data access appears in this class itself.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace QS
    Public Class QSCategorySet : Inherits BaseBusinessObject

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            ' Aliases one to four name the set and its categories, each followed by a _Meta
            ' companion, while aliases five and six are left empty.
            Me.TableAlias1 = "QSCategorySet"
            Me.TableAlias2 = "QSCategorySet_Meta"
            Me.TableAlias3 = "QSCategorySetCategory"
            Me.TableAlias4 = "QSCategorySetCategory_Meta"
            Me.TableAlias5 = ""
            Me.TableAlias6 = ""

            Me.TableAliasSearch = "QSCategorySet"

            Me.StoredProcInsert = "p_obj_qs_category_set_insert"
            Me.StoredProcUpdate = "p_obj_qs_category_set_update"
            Me.StoredProcDelete = "p_obj_qs_category_set_delete"
            Me.StoredProcSearch = "p_obj_qs_category_set_search"
            Me.StoredProcGetByID = "p_obj_qs_category_set_getbyid"
            ' Import and export get empty procedure names, unlike the other six operations.
            Me.StoredProcImport = ""
            Me.StoredProcExport = ""
            Me.StoredProcDeleteByID = "p_obj_qs_category_set_deletebyid"
        End Sub

#End Region
    End Class
End Namespace
