' Gives cost-centre records a business object that reaches its data either through the inherited
' database operations or through a web-service client. Both constructors run Setup, so the table
' aliases and stored-procedure names are the same whichever one is used. Every public override
' checks the inherited WebServiceMode flag. When the flag is set, the call builds a new client
' from the web-service URL, user name and token, forwards through the client's Entity base type,
' and disposes the client when the Using block ends. Otherwise the call goes straight to the base
' implementation.
#Region " Imports "

Imports VelveTra.Base
Imports System.Web.Services
Imports VelveTra.Constants
Imports VelveTra.Support

#End Region

Namespace SystemSettings
''' <summary>
''' Access CostCentre objects
''' </summary>
Public Class CostCentre
    Inherits BaseBusinessObject

#Region " Constructors "

    ''' <summary>
    ''' Database-only form: passes the user name and connection string to the base, then applies the
    ''' shared names.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal connectString As String)

        MyBase.New(username, connectString)
        Setup()
    End Sub

    ''' <summary>
    ''' Also takes the web-service URL and authentication token, which the overrides read back
    ''' through StrumisWebServiceUrl and AuthenticationToken when they build a client.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal connectString As String, ByVal strumisWebServiceUrl As String, ByVal authenticationToken As String)
        MyBase.New(username, connectString, strumisWebServiceUrl, authenticationToken)
        Setup()
    End Sub

    ''' <summary>
    ''' Called by both constructors, so the two forms assign identical names.
    ''' </summary>
    Private Sub Setup()
        TableAlias1 = "CostCentre"
        TableAlias2 = "CostCentre_Meta"
        TableAliasSearch = "CostCentre"
        StoredProcInsert = "p_obj_CostCentre_insert"
        StoredProcUpdate = "p_obj_CostCentre_update"
        StoredProcDelete = "p_obj_CostCentre_delete"
        StoredProcSearch = "p_obj_CostCentre_search"
        StoredProcGetByID = "p_obj_CostCentre_getbyid"
        StoredProcImport = "p_obj_costcentre_import"
        StoredProcExport = "p_obj_costcentre_export"
        StoredProcDeleteByID = "p_obj_costcentre_deletebyid"
    End Sub

#End Region

#Region " Overrides "

#Region " Get By Id "

    ''' <summary>
    ''' In web-service mode the cancel-recently-used flag and the run-as user are not passed on;
    ''' only the id reaches the client.
    ''' </summary>
    Public Overrides Function GetByID(ByVal id As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As System.Data.DataSet
        If WebServiceMode Then
            Using webService = New BrivoRixWebClient.SystemManagement.CostCentre(StrumisWebServiceUrl, UserName, AuthenticationToken)
                Return DirectCast(webService, BrivoRixWebClient.BaseClasses.Entity).GetById(id)
            End Using
        Else
            Return MyBase.GetByID(id, tblnCancelRecentlyUsed, strRunAsUser)
        End If
    End Function

#End Region

#Region " Search "

    Public Overrides Function Search(ByVal tarrParameters() As Object) As System.Data.DataSet
        If WebServiceMode Then
            Using webService = New BrivoRixWebClient.SystemManagement.CostCentre(StrumisWebServiceUrl, UserName, AuthenticationToken)
                Return DirectCast(webService, BrivoRixWebClient.BaseClasses.Entity).Search(tarrParameters)
            End Using
        Else
            Return MyBase.Search(tarrParameters)
        End If
    End Function

#End Region

#Region " Update "

    Public Overrides Sub Update(ByVal dataSet As Object)
        If WebServiceMode Then
            Using webService = New BrivoRixWebClient.SystemManagement.CostCentre(StrumisWebServiceUrl, UserName, AuthenticationToken)
                ' The id is read from the CostCentreId of the first row in the CostCentre table,
                ' so the data set must hold that table with at least one row or the lookup throws;
                ' the whole data set is sent along with that one id.
                DirectCast(webService, BrivoRixWebClient.BaseClasses.Entity).Update(CInt(CType(dataSet, System.Data.DataSet).Tables("CostCentre").Rows(0).Item("CostCentreId")), CType(dataSet, System.Data.DataSet))
            End Using
        Else
            MyBase.Update(dataSet)
        End If
    End Sub

#End Region

#Region " Insert "

    Public Overrides Function Insert(ByVal dataSet As System.Data.DataSet) As Integer
        If WebServiceMode Then
            Using webService = New BrivoRixWebClient.SystemManagement.CostCentre(StrumisWebServiceUrl, UserName, AuthenticationToken)
                Return DirectCast(webService, BrivoRixWebClient.BaseClasses.Entity).Insert(dataSet)
            End Using
        Else
            Return MyBase.Insert(dataSet)
        End If
    End Function

#End Region

#Region " Delete "

    Public Overrides Sub Delete(ByVal dataSet As Object)
        If WebServiceMode Then
            ' Reads the id the same way as Update and then calls the integer overload, which
            ' creates the client itself.
            Delete(CInt(CType(dataSet, System.Data.DataSet).Tables("CostCentre").Rows(0).Item("CostCentreId")))
        Else
            MyBase.Delete(dataSet)
        End If
    End Sub

    Public Overrides Sub Delete(ByVal entityId As Integer)
        If WebServiceMode Then
            Using webService = New BrivoRixWebClient.SystemManagement.CostCentre(StrumisWebServiceUrl, UserName, AuthenticationToken)
                DirectCast(webService, BrivoRixWebClient.BaseClasses.Entity).Delete(entityId)
            End Using
        Else
            MyBase.Delete(entityId)
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
