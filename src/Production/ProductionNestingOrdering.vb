Imports System.Collections.Generic
Imports VelveTra.Support.Database
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    ''' <summary>
    ''' Read-only business object for nesting ordering listings. Insert, update, delete, import and
    ''' export procedures are blank, so only search and get-by-id go through the base.
    ''' </summary>
    Public Class ProductionNestingOrdering
        Inherits BaseBusinessObject

        ''' <summary>
        ''' TableAliasSearch differs from TableAlias1, so search results and get-by-id results come
        ''' back under different table names.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)
            TableAlias1 = "ContractPhaseLot"
            TableAlias2 = "ContractData"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ProductionNestingOrdering"
            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcSearch = "p_obj_production_nestingordering_search"
            StoredProcGetByID = "p_obj_production_nestingordering_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = ""
        End Sub

#Region "Lot Methods"
        Public Overridable Function GetListings(ByVal tobjContractSelection As DataSet, ByVal SplitPartCovered As Boolean, Optional ByVal DisplayInstances As Boolean = False, Optional ByVal filters As List(Of Object) = Nothing) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_nestingordering_get_listings", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            ' The selected contract, phase and lot rows go to the procedure as XML, so the
            ' selection set's table and column names must match what the procedure reads.
            objDatabase.Add("@ContractPhaseLotXML", tobjContractSelection.GetXml())
            objDatabase.Add("@DisplayInstances", DisplayInstances)
            ' Sent on every call, alongside the user name, the XML selection and the instance
            ' flag.
            objDatabase.Add("@SplitPartCovered", SplitPartCovered)   ' split part cover
            ' filter parameters passed from the nesting ordering filter window
            If filters IsNot Nothing Then
                ' @ItemType is added whenever a filter list is given, even when that entry is
                ' Nothing.
                objDatabase.Add("@ItemType", filters(0))
                ' The comparison is late bound on an Object. Under Visual Basic string comparison,
                ' Nothing counts as an empty string, so either one leaves @Name out. The same
                ' holds for @CuttingPlans.
                If filters(1) <> String.Empty Then
                    objDatabase.Add("@Name", filters(1))
                End If
                ' This only tests for Nothing. A zero ID or an empty value still reaches the
                ' procedure.
                If filters(2) Is Nothing = False Then
                    objDatabase.Add("@SectionTypeID", filters(2))
                End If
                If filters(3) Is Nothing = False Then
                    objDatabase.Add("@SectionSize", filters(3))
                End If
                If filters(4) Is Nothing = False Then
                    objDatabase.Add("@ItemID", filters(4))
                End If
                If filters(5) <> String.Empty Then
                    objDatabase.Add("@CuttingPlans", filters(5))
                End If
                If filters(6) Is Nothing = False Then
                    objDatabase.Add("@BatchID", filters(6))
                End If
                If filters(7) Is Nothing = False Then
                    objDatabase.Add("@BundleID", filters(7))
                End If
                If filters(8) Is Nothing = False Then
                    objDatabase.Add("@WorkstationID", filters(8))
                End If
            End If
            ' The result is renamed to ContractListing, the same set name the lotting queries use.
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.DataSetName = "ContractListing"
            Return objDataReturn
        End Function

        Public Overridable Function GetListings(ByVal contractID As Integer, Optional ByVal DisplayInstances As Boolean = False) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_nestingordering_get_listings", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ContractID", contractID)
            objDatabase.Add("@DisplayInstances", DisplayInstances)
            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.DataSetName = "ContractListing"
            Return objDataReturn
        End Function
#End Region

    End Class
End Namespace
