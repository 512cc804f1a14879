#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Constants
Imports VelveTra.Support
Imports System.Data

#End Region

Namespace SystemSettings
''' <summary>
''' Access Currency Conversion Objects
''' </summary>
Public Class CurrencyConversion
    Inherits BaseBusinessObject

#Region " Constructors "

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "CurrencyConversion"
        TableAlias2 = "CurrencyConversion_Meta"
        TableAliasSearch = "CurrencyConversion"
        StoredProcInsert = "p_obj_currencyconversion_insert"
        StoredProcUpdate = "p_obj_currencyconversion_update"
        StoredProcDelete = "p_obj_currencyconversion_delete"
        StoredProcSearch = "p_obj_currencyconversion_search"
        StoredProcGetByID = "p_obj_currencyconversion_getbyid"

    End Sub

#End Region


#Region " Methods "

    ''' <summary>
    ''' Get Exchange rate from the database
    ''' </summary>
    ''' <param name="FromCurrencyID">CurrencyKey</param>
    ''' <param name="ToCurrencyID">CurrencyKey</param>
    ''' <param name="RateDate">Rate Date</param>
    ''' <returns>Exchange Rate from the database(Return 1.0 if there is no exchange rate defined or is an invalid conversion)</returns>
    Public Overridable Function GetCurrencyRate(ByVal FromCurrencyID As Integer, ByVal ToCurrencyID As Integer, ByVal RateDate As Date) As Double
        Dim pobjDatabase As Database
        Dim pdsData As DataSet
        Dim pdblRate As Double

        pobjDatabase = New Database("p_obj_currencyconversion_getcurrencyrate", ConnectString, True, False, True)
        pobjDatabase.Add("username", UserName)
        pobjDatabase.Add("FromCurrencyID", FromCurrencyID)
        pobjDatabase.Add("ToCurrencyID", ToCurrencyID)
        pobjDatabase.Add("Date", RateDate)
        pdsData = pobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        'Ok if there is no exchange rate define return 1.0
        If pdsData.Tables(0).Rows.Count = 0 Then
            pdblRate = 1.0
        Else
            ' The rate is the first column of the first row, converted implicitly to Double.
            pdblRate = pdsData.Tables(0).Rows(0)(0)
        End If

        Return pdblRate
    End Function

#End Region


End Class

End Namespace
