' Wraps the container stored procedures so callers can load a container, gather candidate
' processes, packages and movements, attach them, and read or remove container items. Each custom
' method turns a caller's DataSet into XML with GetXml and sends it, with the current user name,
' to one named procedure. Read methods then rename the returned tables by position so callers can
' address them by name. The read and write methods pair up over the same three kinds of data:
' processes or items, packages and movements.
Option Strict Off
Option Explicit On

Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    ''' <summary>
    ''' The ProductionContainer business object class
    ''' </summary>
    Public Class ProductionContainer
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Instantiate a new ProductionContainer object
        ''' </summary>
        ''' <param name="tstrUserName">the current username</param>
        ''' <param name="tstrConnectString">the database connect string</param>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' Passes empty strings for the base constructor's last two arguments, then stores the
            ' table aliases and procedure names in inherited members, with TableAliasSearch
            ' reusing the main table name.
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionContainer"
            TableAlias2 = "ProductionContainer_Meta"
            TableAlias3 = "ProductionContainerItem"
            TableAlias4 = "ProductionContainerItem_Meta"
            TableAliasSearch = "ProductionContainer"

            StoredProcInsert = "p_obj_productioncontainer_insert"
            StoredProcUpdate = "p_obj_productioncontainer_update"
            StoredProcDelete = "p_obj_productioncontainer_delete"
            StoredProcSearch = "p_obj_productioncontainer_search"
            StoredProcGetByID = "p_obj_productioncontainer_getbyid"
            ' No export or import procedure exists for containers, so both names are left as empty
            ' strings.
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productioncontainer_deletebyid"
        End Sub

        ''' <summary>
        ''' Needs at least six result tables from the inherited load, renames the fifth and sixth by
        ''' index, then links three tables into a chain. The renaming must come first because the
        ''' relations look tables up by name. A missing name gives Nothing from Tables(...), and the
        ''' Columns call then throws. Passing False adds no constraints, so orphan child rows or
        ''' repeated parent keys load without error. Example: an item with ProductionContainerItemID
        ''' 7 parents the MovementPackageItem rows whose ProductionContainerItemID is 7, and each of
        ''' those parents the ProductionPackageItem rows that share its
        ''' ProductionProposedMovementItemID.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer,
                                           Optional ByVal tblnCancelRecentlyUsed As Boolean = False,
                                           Optional ByVal strRunAsUser As String = "") As DataSet
            Dim dsReturn As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
            dsReturn.Tables(4).TableName = "MovementPackageItem"
            dsReturn.Tables(5).TableName = "ProductionPackageItem"
            dsReturn.Relations.Add("MovementPackage", dsReturn.Tables("ProductionContainerItem").Columns("ProductionContainerItemID"),
                                   dsReturn.Tables("MovementPackageItem").Columns("ProductionContainerItemID"), False)
            dsReturn.Relations.Add("ProductionPackage", dsReturn.Tables("MovementPackageItem").Columns("ProductionProposedMovementItemID"),
                                   dsReturn.Tables("ProductionPackageItem").Columns("ProductionProposedMovementItemID"), False)
            Return dsReturn
        End Function

        ''' <summary>
        ''' Sends the work orders as XML and expects four result sets back, renamed by position;
        ''' fewer than four makes the renaming throw IndexOutOfRangeException.
        ''' </summary>
        Public Function GetProcessesToAdd(ByVal WorkOrders As DataSet) As DataSet
            Dim lobjDatabase = New Database(
                    "p_obj_productioncontainer_getprocesses_toadd", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", WorkOrders.GetXml())
            ' The parameter is added only when the inherited DisplayInstance flag is True; when it
            ' is False, @DisplayInstances is left out entirely rather than sent as False, unlike
            ' GetContainerItems, which always sends it.
            If DisplayInstance Then
                lobjDatabase.Add("@DisplayInstances", True)
            End If

            Dim dsProcess As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            dsProcess.Tables(0).TableName = "ProductionContainerItem"
            dsProcess.Tables(1).TableName = "ProductionContainers"
            dsProcess.Tables(2).TableName = "ProductionWorkOrderProcesses"
            dsProcess.Tables(3).TableName = "ProductionWorkOrderProcessesOnContainers"

            Return dsProcess
        End Function

        ''' <summary>
        ''' Same pattern for packages: three result sets renamed by position, with the third named
        ''' InvalidPackageContainers, so one call gives both the candidates and that list.
        ''' </summary>
        Public Function GetPackagesToAdd(ByVal pobjDataSet As DataSet) As DataSet
            Dim lobjDatabase = New Database(
                    "p_obj_productioncontainer_getpackages_toadd", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())

            Dim dsPackage As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            dsPackage.Tables(0).TableName = "ProductionContainerPackage"
            dsPackage.Tables(1).TableName = "ProductionContainers"
            dsPackage.Tables(2).TableName = "InvalidPackageContainers"

            Return dsPackage
        End Function

        ''' <summary>
        ''' Mirrors GetPackagesToAdd with its own procedure, naming the first and third tables
        ''' ProductionContainerMovement and InvalidMovementContainers.
        ''' </summary>
        Public Function GetMovementsToAdd(ByVal pobjDataSet As DataSet) As DataSet
            Dim lobjDatabase = New Database(
                    "p_obj_productioncontainer_getmovements_toadd", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())

            Dim dsMovement As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            dsMovement.Tables(0).TableName = "ProductionContainerMovement"
            dsMovement.Tables(1).TableName = "ProductionContainers"
            dsMovement.Tables(2).TableName = "InvalidMovementContainers"

            Return dsMovement
        End Function

        ''' <summary>
        ''' Writes the given work-order rows through the items-add procedure; nothing is returned to
        ''' the caller.
        ''' </summary>
        Public Sub AddContainerItems(ByVal WorkOrders As DataSet)
            Dim lobjDatabase = New Database("p_obj_productioncontainer_items_add", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", WorkOrders.GetXml())

            Dim dsItems As DataSet = lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Same write pattern for packages, using the packages-add procedure.
        ''' </summary>
        Public Sub AddContainerPackages(ByVal pobjDataSet As DataSet)
            Dim lobjDatabase = New Database("p_obj_productioncontainer_packages_add", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())

            Dim dsPackages As DataSet = lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Same write pattern for movements, using the movements-add procedure.
        ''' </summary>
        Public Sub AddContainerMovements(ByVal pobjDataSet As DataSet)
            Dim lobjDatabase = New Database("p_obj_productioncontainer_movements_add", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())

            Dim dsMovements As DataSet = lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' The caller chooses DisplayInstances, and it is always sent; only the first result table
        ''' is renamed, so any further tables keep their default names.
        ''' </summary>
        Public Function GetContainerItems(ByVal pobjDataSet As DataSet, ByVal DisplayInstances As Boolean) As DataSet
            Dim lobjDatabase = New Database("p_obj_productioncontainer_items_get", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())
            lobjDatabase.Add("@DisplayInstances", DisplayInstances)

            Dim dsReturn As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            dsReturn.Tables(0).TableName = "ProductionContainerItem"

            Return dsReturn
        End Function

        ''' <summary>
        ''' Sends the serialised rows to the delete-items procedure and discards its result.
        ''' </summary>
        Public Sub DeleteContainerItems(ByVal pobjDataSet As DataSet)
            Dim lobjDatabase = New Database("p_obj_productioncontainer_delete_items", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

    End Class
End Namespace
