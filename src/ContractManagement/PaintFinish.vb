Imports VelveTra.Support
Imports Library.Interface
Imports Library.Utility
Imports System.Data

Namespace ContractManagement


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' An instance of this class represents a set of paint coats.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class PaintFinish
        Inherits Base.BaseBusinessObject

        ''' <summary>
        ''' One finish with its preparation and coat tables under aliases 3 to 6. This class also
        ''' sets import and export procedures, which the other classes here do not.
        ''' </summary>
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            'Objects own alias should be set in TableAlias1
            'When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.

            TableAlias1 = "PaintFinish"
            TableAlias2 = "PaintFinish_Meta"
            TableAlias3 = "PaintFinish_Preparation"
            TableAlias4 = "PaintFinish_Preparation_Meta"
            TableAlias5 = "PaintFinish_Coat"
            TableAlias6 = "PaintFinish_Coat_Meta"
            TableAliasSearch = "PaintFinish"
            StoredProcInsert = "p_obj_ItemFinish_insert"
            StoredProcUpdate = "p_obj_ItemFinish_update"
            StoredProcDelete = "p_obj_ItemFinish_delete"
            StoredProcSearch = "p_obj_ItemFinish_search"
            StoredProcGetByID = "p_obj_ItemFinish_getbyid"
            StoredProcImport = "p_obj_ItemFinish_import"
            StoredProcExport = "p_obj_ItemFinish_export"
            StoredProcDeleteByID = "p_obj_ItemFinish_deletebyid"

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates All Valid Paint Finishes for a Contract
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Public Function Update_All(ByVal pDataset As DataSet) As Integer

            ' The whole dataset is sent as XML, so the procedure decides which finishes change.
            ' CType on a DBNull scalar throws InvalidCastException.
            Dim objDB As New Database("p_obj_itemfinish_update_all", ConnectString, True, False, True)
            objDB.Add("@UserName", UserName)
            objDB.Add("@XML", pDataset.GetXml())

            Return CType(objDB.Execute(Database.ResultType.Scalar, False, True), Integer)

        End Function

    End Class

End Namespace
