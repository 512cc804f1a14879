' Contract lot access: the constructor sets only the update and get-by-id procedures and leaves
' the others empty. Two further methods read and write user-defined lot dates as a DataSet whose
' XML goes back to the database.
Imports VelveTra.Base
Imports VelveTra.Support
Namespace ContractManagement
Public Class ContractLot
    Inherits BaseBusinessObject
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "ContractLot"
        TableAlias2 = "ContractLot_Meta"
        TableAlias3 = "ContractLotDates"
        TableAlias4 = "ContractLotDatesInfo"
        TableAliasSearch = "ContractLot"

        StoredProcInsert = ""
        StoredProcUpdate = "p_obj_contract_lot_update"
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_contract_lot_getbyid"

        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = ""
    End Sub

    ''' <summary>
    ''' Names the DataSet LotDatesObject and renames its first two tables, and GetXml uses these as
    ''' element names. A DataSet from here can therefore be passed to UpdateLotDates with those
    ''' names. The procedure must return at least two tables, or the renames throw.
    ''' </summary>
    Public Function GetLotDates() As System.Data.DataSet
        Dim objDatabase As New Support.Database("p_obj_contract_lot_dates_get", ConnectString, True, False, True)
        Dim result As DataSet
        objDatabase.Add("@username", UserName)
        result = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        result.DataSetName = "LotDatesObject"
        result.Tables(0).TableName = "ContractLotUserDate"
        result.Tables(1).TableName = "ContractLotUserDateProcess"

        Return result
    End Function

    Public Sub UpdateLotDates(ByVal dsDates As DataSet)
        Dim objDatabase As New Support.Database("p_obj_contract_lot_dates_update", ConnectString, True, False, True)
        Dim result As DataSet
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", dsDates.GetXml())
        result = CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), DataSet)
    End Sub

End Class
End Namespace
