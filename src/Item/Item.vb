' Wraps item-related stored procedures behind an Item business object that inherits connection,
' user and stored-procedure settings from BaseBusinessObject. Each method builds a Database
' command from a procedure name and the connection string, adds @username plus its own parameters
' (often a DataSet serialized with GetXml), runs it, and then either returns the scalar, returns
' the DataSet, or renames and relates the returned tables before handing them back. The import
' helpers temporarily replace the inherited StoredProcImport and TableAlias1, call MyBase.Import,
' and restore both values in a Finally block. Option Strict Off is needed here: Update binds to an
' Object parameter at run time, and several results are converted implicitly to Integer, Double,
' DataSet or String.
Option Strict Off
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.ExceptionManagement
Imports System.IO
Imports System.Xml

Namespace Item
''' <summary>
''' The constructor fixes the table aliases and procedure names used by the inherited operations,
''' and the only per-instance flag is HasSuppliers. Most other methods call their procedure by a
''' hard-coded name and keep no state between calls.
''' </summary>
Public Class Item
    Inherits VelveTra.Base.BaseBusinessObject

#Region " Class Member Declarations "
	''' <summary>
	''' Defaults to False and stays set for the life of the instance. Only Insert reads it, so it
	''' affects every later Insert on this object until it is changed.
	''' </summary>
	Private m_HasSuppliers as boolean

#End Region    'Class Member Declarations

#Region "Public Properties"

    Public Property HasSuppliers As Boolean

        Get
            Return m_HasSuppliers
        End Get
        Set(ByVal value As Boolean)
            m_HasSuppliers = value
        End Set
    End Property

#End Region 'Public properties

#Region " Class Methods "
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        ' The twelve aliases name the tables that the stored procedures and the inherited code
        ' work with. TableAlias1 is the one value the import helpers below replace for the length
        ' of a single call.
        Me.TableAlias1 = "Item"
        Me.TableAlias2 = "Item_Meta"
        Me.TableAlias3 = "ItemSupplier"
        Me.TableAlias4 = "ItemSupplier_Meta"
        Me.TableAlias5 = "ItemSupplierLength"
        Me.TableAlias6 = "ItemCrossReference"
        Me.TableAlias7 = "ItemCustomer"
        Me.TableAlias8 = "ItemCustomer_Meta"
        Me.TableAlias9 = "ItemLength"
        Me.TableAlias10 = "ItemUsageItem"
        Me.TableAlias11 = "ItemParameter_Meta"
        Me.TableAlias12 = "ItemParameter"
        Me.TableAliasSearch = "Item"
        ' An empty procedure name makes Insert return 0 and makes Update do nothing.
        ' StoredProcImport is swapped by the three Import helpers and then restored to the value
        ' set here.
        Me.StoredProcInsert = "p_obj_Item_insert"
        Me.StoredProcUpdate = "p_obj_Item_update"
        Me.StoredProcDelete = "p_obj_Item_delete"
        Me.StoredProcSearch = "p_obj_Item_search"
        Me.StoredProcGetByID = "p_obj_Item_getbyid"
        Me.StoredProcDeleteByID = "p_obj_item_deletebyid"
        Me.StoredProcExport = "p_obj_item_export"
        Me.StoredProcImport = "p_obj_item_import"
    End Sub
    ''' <summary>
    ''' Insert a record to the database
    ''' </summary>
    ''' <param name="tobjDataSet">DataSet to be inserted</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
        Dim lcmdDB As Database

        ' With no insert procedure configured, nothing is sent to the database and the method
        ' falls through to return 0.
        If Me.StoredProcInsert <> "" Then
            lcmdDB = New Database(Me.StoredProcInsert, Me.ConnectString, True, False, True)
            lcmdDB.Add("@UserName", Me.UserName)
            lcmdDB.Add("@XML", tobjDataSet.GetXml)
            ' Notes are read from the first row of the first table, so the first table needs at
            ' least one row whenever a Notes column exists. A DBNull in that cell is sent as an
            ' empty string, and a table without the column also sends an empty string, so @Notes
            ' is always supplied.
            If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
                lcmdDB.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("Notes")), tobjDataSet.Tables(0).Rows(0)("Notes"), ""))
            Else
                lcmdDB.Add("@Notes", "")
            End If
            ' The parameter is added only when the flag is True. When it is False, @HasSuppliers
            ' is left out and the procedure's own handling of a missing parameter applies.
            If m_HasSuppliers Then
                lcmdDB.Add("@HasSuppliers", True)
            End If
            'Execute and return ID
            Return lcmdDB.Execute(Database.ResultType.Scalar, , True)
        End If

        ' A return of 0 tells the caller no procedure ran. When an insert does run, the scalar
        ' from Execute is converted to Integer, which relies on Option Strict Off.
        Return 0
    End Function

	Public Overrides Sub Update(ByVal tobjDataSet as Object)
		'************************************************************************************************************
		'*	Object	: Item
		'*	Schema	: Application
		'*	Component	: ItemVB.vb
		'*	Procedure	: Update
		'*  Written	:	24 Nov 2003
		'*	Overview	: Updates the record in the Item Table.
		'*
		'*	Parameters		Type		Use
		'*	tobjDataSet		DataSet		Contains the record information to be updated in Item
		'*************************************************************************************************************
		Dim lcmdDB as Database

		If Me.StoredProcUpdate <> "" then
			
			lcmdDB = New Database(Me.StoredProcUpdate, Me.ConnectString , True, False, True)
			lcmdDB.Add("@UserName", Me.UserName)
			lcmdDB.Add("@XML", tobjDataSet.GetXml)
            ' Applies the same Notes rule as Insert: the value comes from the first row of the
            ' first table, and an empty string is sent for DBNull or when the column is missing.
            If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
                lcmdDB.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))
            Else
                lcmdDB.Add("@Notes", "")
            End If
            lcmdDB.Execute(VelveTra.Support.Database.ResultType.Scalar, , True)
		End If
	End Sub '(Update)
    Public Overloads Sub BatchUpdate(ByVal tobjDataSet As DataSet, Optional ByVal ExcludeSystemSuppliers As Short = 0)
        Dim lcmdDB As Database
        lcmdDB = New Database("p_obj_item_batchupdate", ConnectString, True, False, True)
        lcmdDB.Add("@username", UserName)
        lcmdDB.Add("@XML", tobjDataSet.GetXML)
        lcmdDB.Add("@ExcludeSystemSuppliers", ExcludeSystemSuppliers)
        lcmdDB.Execute(VelveTra.Support.Database.ResultType.Scalar, , True)
    End Sub

    ''' <summary>
    ''' Before sending, the Item table is cut down to its ItemID column only. The rest of the
    ''' DataSet goes as XML together with the original and new supplier values and, when present,
    ''' the contract values.
    ''' </summary>
    Public Sub CopySupplierLengths(pDataSet As DataSet, pOriginalSupplier As Integer, pNewSupplier As Integer, originalContract As Integer, newContract As Integer)
        Dim lcmdDB As Database
        lcmdDB = New Database("p_obj_item_copysupplierlengths", ConnectString, True, False, True)

        Dim filteredDataSet As New DataSet
        ' Works on a copy so that the caller's DataSet keeps all its columns after the XML is
        ' built.
        filteredDataSet = pDataSet.Copy()
        If filteredDataSet.Tables.Contains("Item") Then
            ' The loop reads the column list of the original pDataSet but removes columns from the
            ' copy. This keeps the collection being enumerated unchanged while removal happens.
            ' For example, columns ItemID, Name and Grade leave only ItemID in the copy.
            For Each column As DataColumn In (From column1 In pDataSet.Tables("Item").Columns Where column1.ColumnName <> "ItemID" Select CType(column1, DataColumn))
                filteredDataSet.Tables("Item").Columns.Remove(column.ColumnName)
            Next
        End If
        lcmdDB.Add("@username", UserName)
        lcmdDB.Add("@XML", filteredDataSet.GetXml)
        lcmdDB.Add("@OriginalSupplier", pOriginalSupplier)
        lcmdDB.Add("@NewSupplier", pNewSupplier)
        ' Contract values of 1 or less are never sent. For example, originalContract = 0 and
        ' newContract = 5 sends only @NewContract.
        If originalContract > 1 Then lcmdDB.Add("@OriginalContract", originalContract)
        If newContract > 1 Then lcmdDB.Add("@NewContract", newContract)
        lcmdDB.Execute(VelveTra.Support.Database.ResultType.Scalar, , True)
    End Sub
    Public Function GetPriceMatrix(ByVal tintSectionTypeID As Integer) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet

        lcmdDB = New Database("p_obj_item_get_price_matrix", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@sectiontypeid", tintSectionTypeID)
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)

        ' Renames the first result table to PriceMatrix only when the procedure returned at least
        ' one table. An empty DataSet is returned unchanged.
        If ldtRecord.Tables.Count <> 0 Then
            ldtRecord.Tables(0).TableName = "PriceMatrix"
        End If
        Return ldtRecord
    End Function

    Public Sub UpdatePriceMatrix(ByVal tobjDataSet As DataSet)
        Dim lcmdDB As Database
        lcmdDB = New Database("p_obj_item_update_price_matrix", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@XML", tobjDataSet.GetXml)
        lcmdDB.Execute(Database.ResultType.Scalar, , True)
    End Sub

    Public Function ItemGetExtended(ByVal tnItemID As Integer) As DataRow

        Dim ldb As New Database("p_obj_item_getbyid_ex", Me.ConnectString, True, False, True)
        Dim ldtRecord As DataSet

        ldb.Add("@username", Me.UserName)
        ldb.Add("@id", tnItemID)
        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)

        ' Returns the row only when the first table has exactly one row. Zero rows or several rows
        ' both yield Nothing, so callers must test for Nothing and cannot tell those two cases
        ' apart.
        If ldtRecord.Tables(0).Rows.Count = 1 Then
            Return ldtRecord.Tables(0).Rows(0)
        Else
            Return Nothing
        End If

    End Function
    Public Function ItemGetSteelPickerSectionSize(ByVal tnSectionTypeID As Integer) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet
        lcmdDB = New Database("p_obj_item_get_steelpicker_sectionsize", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@id", tnSectionTypeID)
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)
        Return ldtRecord
    End Function
    ''' <summary>
    ''' Filters are sent only when they are meaningful: the ID and site only when greater than 0,
    ''' and the tracking ID whenever it is not 0, including negative values. The result tables are
    ''' then named, and the history, transactions and transaction details are chained by relations.
    ''' </summary>
    Public Function ItemHistory(ByVal pInvID As Integer, ByVal pInvSiteID As Integer, Optional ByVal pInvTrackingGuidID As Integer = 0) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet

        lcmdDB = New Database("p_obj_item_history", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        If pInvID > 0 Then
            lcmdDB.Add("@ID", pInvID)
        End If
        If pInvSiteID > 0 Then
            lcmdDB.Add("@SiteID", pInvSiteID)
        End If
        If pInvTrackingGuidID <> 0 Then
            lcmdDB.Add("@ItemInventoryTrackingGuidID", pInvTrackingGuidID)
        End If
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)


        'give proper names to each table
        ldtRecord.Tables(0).TableName = "Item_History"
        ' The second table is treated as Transactions only when it carries a TransactionName
        ' column. The relation links Item_History to it on ItemInventoryID. By default,
        ' DataRelation adds a unique constraint on the parent column, so duplicate ItemInventoryID
        ' values in Item_History make Relations.Add throw.
        If ldtRecord.Tables.Count > 1 AndAlso ldtRecord.Tables(1).Columns.Contains("TransactionName") Then
            ldtRecord.Tables(1).TableName = "Transactions"
            Dim rel As New DataRelation("Transactions", ldtRecord.Tables("Item_History").Columns("ItemInventoryID"), ldtRecord.Tables("Transactions").Columns("ItemInventoryID"))
            ldtRecord.Relations.Add(rel)
        End If
        ' This relation looks up the table named Transactions. It therefore depends on the step
        ' above having renamed the second table, and links the details to transactions on
        ' TransactionID.
        If ldtRecord.Tables.Count > 2 AndAlso ldtRecord.Tables(2).Columns.Contains("TransactionLineType") Then
            ldtRecord.Tables(2).TableName = "Transaction_Details"
            Dim rel As New DataRelation("Transaction_Details", ldtRecord.Tables("Transactions").Columns("TransactionID"), ldtRecord.Tables("Transaction_Details").Columns("TransactionID"))
            ldtRecord.Relations.Add(rel)
        End If
        Return ldtRecord
    End Function
    ''' <summary>
    ''' Runs the same status procedure as ItemStatus1 but accepts only an exact shape of 11 result
    ''' tables. Single-column relations are built from Item Details outward, and some of them are
    ''' gated on column checks.
    ''' </summary>
    Public Function ItemStatus(ByVal pItemID As Integer, Optional ByVal pProductionWorkOrderID As Integer = 0, Optional ByVal pMarkID As Integer = 0) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet

        lcmdDB = New Database("p_obj_item_view_status", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@itemid", pItemID)
        If pProductionWorkOrderID <> 0 Then
            lcmdDB.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
        End If
        If pMarkID <> 0 Then
            lcmdDB.Add("@MarkID", pMarkID)
        End If
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)

        'give proper names to each table, if the table is not empty, create a relation
        If ldtRecord.Tables.Count <> 11 Then
            Return Nothing
        Else
            ldtRecord.Tables(0).TableName = "Item Details"
            ' Tables 1 and 2 are named and related only if they carry the expected columns. Table
            ' 1 needs InventoryStatus, and table 2 needs InventoryStatus and Classification.
            If ldtRecord.Tables.Count > 1 And ldtRecord.Tables(1).Columns.Contains("InventoryStatus") Then
                ldtRecord.Tables(1).TableName = "Current Inventory Status"
                Dim rellit As New DataRelation("Current Inventory Status", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Current Inventory Status").Columns("ItemID"))
                ldtRecord.Relations.Add(rellit)
            End If
            If ldtRecord.Tables.Count > 2 And ldtRecord.Tables(2).Columns.Contains("InventoryStatus") And ldtRecord.Tables(2).Columns.Contains("Classification") Then
                ldtRecord.Tables(2).TableName = "Inventory Status Details"
                ' The parent is the table named Current Inventory Status, so this relation depends
                ' on table 1 having passed its own column check just above. The link is on
                ' InventoryStatus.
                Dim rellist As New DataRelation("Inventory Status Details", ldtRecord.Tables("Current Inventory Status").Columns("InventoryStatus"), ldtRecord.Tables("Inventory Status Details").Columns("InventoryStatus"))
                ldtRecord.Relations.Add(rellist)
            End If
            ' From table 3 on, the tables are renamed and related without any column check. They
            ' must contain the ItemID, WorkOrderType or ProductionWorkOrderID columns named in
            ' each relation.
            If ldtRecord.Tables.Count > 3 Then
                ldtRecord.Tables(3).TableName = "Outstanding Purchase Orders"
                Dim relpur As New DataRelation("Outstanding Purchase Orders", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Outstanding Purchase Orders").Columns("ItemID"))
                ldtRecord.Relations.Add(relpur)
            End If
            If ldtRecord.Tables.Count > 4 Then
                ldtRecord.Tables(4).TableName = "Outstanding Sales Orders"
                Dim rel As New DataRelation("Outstanding Sales Orders", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Outstanding Sales Orders").Columns("ItemID"))
                ldtRecord.Relations.Add(rel)
            End If
            If ldtRecord.Tables.Count > 5 Then
                ldtRecord.Tables(5).TableName = "Open Production Work Orders"
                Dim rel As New DataRelation("Open Production Work Orders", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Open Production Work Orders").Columns("ItemID"))
                ldtRecord.Relations.Add(rel)
            End If
            If ldtRecord.Tables.Count > 6 Then
                ldtRecord.Tables(6).TableName = "Production Work Order Details"
                ' Production work order details hang off the open work orders on WorkOrderType
                ' rather than on ItemID, and the process details below hang off them in turn on
                ' ProductionWorkOrderID.
                Dim rel As New DataRelation("Production Work Order Details", ldtRecord.Tables("Open Production Work Orders").Columns("WorkOrderType"), ldtRecord.Tables("Production Work Order Details").Columns("WorkOrderType"))
                ldtRecord.Relations.Add(rel)
            End If
            If ldtRecord.Tables.Count > 7 Then
                ldtRecord.Tables(7).TableName = "Production Process Details"
                Dim rel As New DataRelation("Production Process Details", ldtRecord.Tables("Production Work Order Details").Columns("ProductionWorkOrderID"), ldtRecord.Tables("Production Process Details").Columns("ProductionWorkOrderID"))
                ldtRecord.Relations.Add(rel)
            End If
            If ldtRecord.Tables.Count > 8 Then
                ldtRecord.Tables(8).TableName = "Inventory Transactions"
                Dim rel As New DataRelation("Inventory Transactions", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Inventory Transactions").Columns("ItemID"))
                ldtRecord.Relations.Add(rel)
            End If
            If ldtRecord.Tables.Count > 9 Then
                ldtRecord.Tables(9).TableName = "Last/Average Purchase Price"
                Dim rel As New DataRelation("Last/Average Purchase Price", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Last/Average Purchase Price").Columns("ItemID"))
                ldtRecord.Relations.Add(rel)
            End If
            If ldtRecord.Tables.Count > 10 Then
                ldtRecord.Tables(10).TableName = "Last/Average Selling Price"
                Dim rel As New DataRelation("Last/Average Selling Price", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Last/Average Selling Price").Columns("ItemID"))
                ldtRecord.Relations.Add(rel)
            End If
            Return ldtRecord
        End If


    End Function
    ''' <summary>
    ''' Calls the same procedure as ItemStatus but with no count or column checks. Every index from
    ''' 0 to 10 is read directly, so fewer than 11 tables makes the method throw instead of
    ''' returning Nothing.
    ''' </summary>
    Public Function ItemStatus1(ByVal pItemID As Integer, Optional ByVal pProductionWorkOrderID As Integer = 0, Optional ByVal pMarkID As Integer = 0) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet

        lcmdDB = New Database("p_obj_item_view_status", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@itemid", pItemID)
        If pProductionWorkOrderID <> 0 Then
            lcmdDB.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
        End If
        If pMarkID <> 0 Then
            lcmdDB.Add("@MarkID", pMarkID)
        End If
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)
        'give proper names to each table
        ldtRecord.Tables(0).TableName = "Item Details"
        ldtRecord.Tables(1).TableName = "Current Inventory Status"
        Dim rellit As New DataRelation("Current Inventory Status", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Current Inventory Status").Columns("ItemID"))
        ldtRecord.Relations.Add(rellit)

        ldtRecord.Tables(2).TableName = "Inventory Status Details"
        ' Unlike ItemStatus, this relation uses two columns, FacilityID and InventoryStatusID, on
        ' both tables. A details row attaches to a status row only when both values match.
        Dim rellist As New DataRelation("Inventory Status Details", _
                      New DataColumn() {ldtRecord.Tables("Current Inventory Status").Columns("FacilityID"), ldtRecord.Tables("Current Inventory Status").Columns("InventoryStatusID")}, _
                      New DataColumn() {ldtRecord.Tables("Inventory Status Details").Columns("FacilityID"), ldtRecord.Tables("Inventory Status Details").Columns("InventoryStatusID")})
        ldtRecord.Relations.Add(rellist)

        ldtRecord.Tables(3).TableName = "Outstanding Purchase Orders"
        Dim relpur As New DataRelation("Outstanding Purchase Orders", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Outstanding Purchase Orders").Columns("ItemID"))
        ldtRecord.Relations.Add(relpur)

        ldtRecord.Tables(4).TableName = "Outstanding Sales Orders"
        Dim relsal As New DataRelation("Outstanding Sales Orders", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Outstanding Sales Orders").Columns("ItemID"))
        ldtRecord.Relations.Add(relsal)

        ldtRecord.Tables(5).TableName = "Open Production Work Orders"
        Dim relwfh As New DataRelation("Open Production Work Orders", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Open Production Work Orders").Columns("ItemID"))
        ldtRecord.Relations.Add(relwfh)

        ldtRecord.Tables(6).TableName = "Production Work Order Details"
        ' Work order details also use a composite key here, FacilityID and WorkOrderTypeID, where
        ' ItemStatus uses WorkOrderType alone.
        Dim relrfh As New DataRelation("Production Work Order Details", _
                     New DataColumn() {ldtRecord.Tables("Open Production Work Orders").Columns("FacilityID"), ldtRecord.Tables("Open Production Work Orders").Columns("WorkOrderTypeID")}, _
                     New DataColumn() {ldtRecord.Tables("Production Work Order Details").Columns("FacilityID"), ldtRecord.Tables("Production Work Order Details").Columns("WorkOrderTypeID")})
        ldtRecord.Relations.Add(relrfh)

        ldtRecord.Tables(7).TableName = "Production Process Details"
        Dim relhoi As New DataRelation("Production Process Details", ldtRecord.Tables("Production Work Order Details").Columns("ProductionWorkOrderID"), ldtRecord.Tables("Production Process Details").Columns("ProductionWorkOrderID"))
        ldtRecord.Relations.Add(relhoi)

        ldtRecord.Tables(8).TableName = "Inventory Transactions"
        Dim reltth As New DataRelation("Inventory Transactions", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Inventory Transactions").Columns("ItemID"))
        ldtRecord.Relations.Add(reltth)

        ldtRecord.Tables(9).TableName = "Last/Average Purchase Price"
        Dim relpricepur As New DataRelation("Last/Average Purchase Price", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Last/Average Purchase Price").Columns("ItemID"))
        ldtRecord.Relations.Add(relpricepur)

        ldtRecord.Tables(10).TableName = "Last/Average Selling Price"
        Dim relpricesal As New DataRelation("Last/Average Selling Price", ldtRecord.Tables("Item Details").Columns("ItemID"), ldtRecord.Tables("Last/Average Selling Price").Columns("ItemID"))
        ldtRecord.Relations.Add(relpricesal)

        Return ldtRecord

    End Function

    ''' <summary>
    ''' The result is inverted from the scalar. A scalar of 0 gives True, and any other value gives
    ''' False, so for example 3 returns False.
    ''' </summary>
    Public Function CheckForLinear(ByVal objDataset As DataSet) As Boolean
        Dim lcmdDB As Database

        lcmdDB = New Database("p_obj_item_get_linear", Me.ConnectString, True, False, True)
        lcmdDB.Add("@UserName", Me.UserName)
        lcmdDB.Add("@XML", objDataset.GetXml)
        If CInt(lcmdDB.Execute(Database.ResultType.Scalar, , True)) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ItemGetSteelPickerGrade(ByVal tnSectionTypeID As Integer, ByVal tsSectionSize As String,
                                            Optional ByVal tiItemID As Integer = 0) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet
        lcmdDB = New Database("p_obj_item_get_steelpicker_grade", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@id", tnSectionTypeID)
        lcmdDB.Add("@SectionSize", tsSectionSize)
        ' @ItemID is always sent, so omitting the argument sends 0 rather than leaving the
        ' parameter out.
        lcmdDB.Add("@ItemID", tiItemID)
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)
        Return ldtRecord
    End Function

    ''' <summary>
    ''' Gets the alternate grade items related to the passed Item ID
    ''' </summary>
    ''' <param name="ItemID">ItemID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAlternateGradeItems(ByVal ItemID As Integer) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet
        lcmdDB = New Database("p_obj_item_get_alternategrades", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@id", ItemID)
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)
        Return ldtRecord
    End Function
    ''' <summary>
    ''' The procedure's XML string is loaded into an XmlDocument and rewritten indented as UTF-16
    ''' into memory, then read back as a string. LoadXml throws if the string is not a single
    ''' well-formed document.
    ''' </summary>
    Public Function ExportUnitPrices() As String
        Dim lcmdDB As Database
        Dim xmlStringFormatted As String
        xmlStringFormatted = ""
        lcmdDB = New Database("p_obj_item_export_unitprices", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        xmlStringFormatted = lcmdDB.Execute(Database.ResultType.Xml, , True)
        Dim objXMLDoc As New XmlDocument
        Dim objMem As New MemoryStream()
        Dim ObjXMLWrite As New XmlTextWriter(objMem, System.Text.Encoding.Unicode)
        objXMLDoc.LoadXml(xmlStringFormatted)
        ObjXMLWrite.Formatting = Formatting.Indented
        objXMLDoc.WriteContentTo(ObjXMLWrite)
        ' Flush pushes the writer's buffered output into the memory stream. The Seek back to 0 is
        ' needed because ReadToEnd starts at the current position and would otherwise return an
        ' empty string.
        ObjXMLWrite.Flush()
        objMem.Seek(0, SeekOrigin.Begin)
        xmlStringFormatted = New StreamReader(objMem).ReadToEnd
        Return xmlStringFormatted

    End Function
    ''' <summary>
    ''' Points the inherited import at the unit-price procedure and alias, runs MyBase.Import, and
    ''' puts the constructor's values back afterwards.
    ''' </summary>
    Public Function ImportUnitPrices(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1) As String
        Dim StoredProc As String = String.Empty
        Dim TableAlias As String = String.Empty
        Dim Returned As Boolean = True
        Try
            ' The current values are saved first so the Finally block can restore them. Because
            ' the swap changes instance state, any other use of this instance while Import runs
            ' would see the unit-price names.
            StoredProc = Me.StoredProcImport
            TableAlias = Me.TableAlias1

            Me.StoredProcImport = "p_obj_item_import_unitprices"
            Me.TableAlias1 = "ItemSupplierUnitPrices"
            Returned = MyBase.Import(pXMLFileName, pBatchSize)

        Catch ex As Exception
            Returned = False
        Finally
            ' Restoring in Finally runs on success and on failure alike, so later Import calls on
            ' this instance use the StoredProcImport and TableAlias1 set in the constructor again.
            Me.StoredProcImport = StoredProc
            Me.TableAlias1 = TableAlias
        End Try
        ' If Import throws, the exception is caught and Returned is set to False. Under Option
        ' Strict Off the Boolean is converted to the String return type, giving "True" or "False".
        Return Returned
    End Function
    ''' <summary>
    ''' Returns the procedure's XML as produced, without the indented reformatting that
    ''' ExportUnitPrices and ExportSupplierLengths apply. The result is converted implicitly to
    ''' String.
    ''' </summary>
    Public Function ExportCustomerPrices() As String
        Dim lcmdDB As Database
        lcmdDB = New Database("p_obj_item_export_customerprices", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        Return lcmdDB.Execute(Database.ResultType.Xml, , True)

    End Function
    ''' <summary>
    ''' Follows the same swap, import and restore sequence as ImportUnitPrices, with the
    ''' customer-price procedure and alias. Its Boolean result is converted to the String return
    ''' value in the same way.
    ''' </summary>
    Public Function ImportCustomerPrices(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1) As String
        Dim Returned As Boolean = True
        Dim StoredProc As String = String.Empty
        Dim TableAlias As String = String.Empty

        Try
            StoredProc = Me.StoredProcImport
            TableAlias = Me.TableAlias1

            Me.StoredProcImport = "p_obj_item_import_customerprices"
            Me.TableAlias1 = "ItemCustomerPrices"
            ' Any exception from the base import is swallowed and reported only as False, so
            ' callers do not see the exception details.
            Returned = MyBase.Import(pXMLFileName, pBatchSize)

        Catch ex As Exception
            Returned = False
        Finally
            Me.StoredProcImport = StoredProc
            Me.TableAlias1 = TableAlias
        End Try
        Return Returned
    End Function
    ''' <summary>
    ''' Uses the same load, indent, flush, rewind and read sequence as ExportUnitPrices, applied to
    ''' the supplier-length procedure's XML.
    ''' </summary>
    Public Function ExportSupplierLengths() As String
        Dim lcmdDB As Database
        Dim xmlStringFormatted As String
        xmlStringFormatted = ""
        lcmdDB = New Database("p_obj_item_export_supplierlength", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        xmlStringFormatted = lcmdDB.Execute(Database.ResultType.Xml, , True)
        Dim objXMLDoc As New XmlDocument
        Dim objMem As New MemoryStream()
        Dim ObjXMLWrite As New XmlTextWriter(objMem, System.Text.Encoding.Unicode)
        objXMLDoc.LoadXml(xmlStringFormatted)
        ObjXMLWrite.Formatting = Formatting.Indented
        objXMLDoc.WriteContentTo(ObjXMLWrite)
        ObjXMLWrite.Flush()
        objMem.Seek(0, SeekOrigin.Begin)
        xmlStringFormatted = New StreamReader(objMem).ReadToEnd
        Return xmlStringFormatted

    End Function
    ''' <summary>
    ''' Follows the same swap, import and restore sequence as ImportUnitPrices, with the
    ''' supplier-length procedure and ItemSupplierLengths as the temporary alias.
    ''' </summary>
    Public Function ImportSupplierLengths(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1) As String
        Dim StoredProc As String = String.Empty
        Dim TableAlias As String = String.Empty
        Dim Returned As Boolean = True
        Try
            StoredProc = Me.StoredProcImport
            TableAlias = Me.TableAlias1

            Me.StoredProcImport = "p_obj_item_import_supplierlength"
            Me.TableAlias1 = "ItemSupplierLengths"
            Returned = MyBase.Import(pXMLFileName, pBatchSize)

        Catch ex As Exception
            Returned = False
        Finally
            Me.StoredProcImport = StoredProc
            Me.TableAlias1 = TableAlias
        End Try
        Return Returned
    End Function

    ''' <summary>
    ''' The weight is computed by the procedure. The method returns the first column of the first
    ''' row and turns DBNull into 0, so at least one row must come back or Rows(0) throws.
    ''' </summary>
    Public Function GetWeight(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnUnitID As Integer, ByVal tnOrderUnitID As Integer) As Double
        Dim ldb As Database
        Dim ldtRecord As DataSet
        Dim TW As Double = 0
        ldb = New Database("p_obj_item_get_weight", Me.ConnectString, True, False, True)
        ldb.Add("@username", Me.UserName)
        ldb.Add("@tnItemID", tnItemID)
        ldb.Add("@tnQuantity", tnQuantity)
        ldb.Add("@tnLength", tnLength)
        ldb.Add("@tnWidth", tnWidth)
        ldb.Add("@tnUnitID", tnUnitID)
        ' The order unit is sent only when positive. A value of 0 or below leaves @tnOrderUnitID
        ' out.
        If tnOrderUnitID > 0 Then
            ldb.Add("@tnOrderUnitID", tnOrderUnitID)
        End If
        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)
        If IsDBNull(ldtRecord.Tables(0).Rows(0).Item(0)) Then
            TW = 0
        Else
            ' The cell is converted to Double implicitly under Option Strict Off. A value that is
            ' not numeric raises a conversion error at this point.
            TW = ldtRecord.Tables(0).Rows(0).Item(0)
        End If

        Return TW

    End Function
    ''' <summary>
    ''' Follows the same pattern as GetWeight but takes no unit ID. The first cell of the first row
    ''' is the area, and DBNull becomes 0.
    ''' </summary>
    Public Function GetArea(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnOrderUnitID As Integer) As Double
        Dim ldb As Database
        Dim ldtRecord As DataSet
        Dim TA As Double = 0
        ldb = New Database("p_obj_item_get_area", Me.ConnectString, True, False, True)
        ldb.Add("@username", Me.UserName)
        ldb.Add("@tnItemID", tnItemID)
        ldb.Add("@tnQuantity", tnQuantity)
        ldb.Add("@tnLength", tnLength)
        ldb.Add("@tnWidth", tnWidth)
        If tnOrderUnitID > 0 Then
            ldb.Add("@tnOrderUnitID", tnOrderUnitID)
        End If
        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)
        If IsDBNull(ldtRecord.Tables(0).Rows(0).Item(0)) Then
            TA = 0
        Else
            TA = ldtRecord.Tables(0).Rows(0).Item(0)
        End If

        Return TA

    End Function
    ''' <summary>
    ''' Follows the same pattern as GetWeight. Weight and unit price are passed in as inputs, the
    ''' optional order unit is sent only when positive, and a DBNull result becomes 0.
    ''' </summary>
    Public Function GetValue(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnKG As Double, ByVal tnUnitPrice As Double, ByVal tnUnitID As Integer, ByVal tnOrderUnitID As Integer) As Double
        Dim ldb As Database
        Dim ldtRecord As DataSet
        Dim TV As Double = 0
        ldb = New Database("p_obj_item_get_value", Me.ConnectString, True, False, True)
        ldb.Add("@username", Me.UserName)
        ldb.Add("@tnItemID", tnItemID)
        ldb.Add("@tnQuantity", tnQuantity)
        ldb.Add("@tnLength", tnLength)
        ldb.Add("@tnWidth", tnWidth)
        ldb.Add("@tnKG", tnKG)
        ldb.Add("@tnUnitPrice", tnUnitPrice)
        ldb.Add("@tnUnitID", tnUnitID)
        If tnOrderUnitID > 0 Then
            ldb.Add("@tnOrderUnitID", tnOrderUnitID)
        End If
        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)
        If IsDBNull(ldtRecord.Tables(0).Rows(0).Item(0)) Then
            TV = 0
        Else
            TV = ldtRecord.Tables(0).Rows(0).Item(0)
        End If

        Return TV

    End Function
    ''' <summary>
    ''' This overload needs no item ID. It sends quantity, length, unit and the precomputed area,
    ''' weight and value totals to a separate procedure, so callers can obtain a unit price for
    ''' totals they have already worked out.
    ''' </summary>
    Public Function GetUnitPrice(ByVal tQuantity As Double, ByVal tLength As Double, ByVal tUnitID As Integer, ByVal tTotalArea As Double, ByVal TotalWeight As Double, ByVal tTotalValue As Double) As Double
        Dim ldb As Database
        Dim ldtRecord As DataSet
        Dim UP As Double = 0
        ldb = New Database("p_obj_item_get_unit_price_without_itemid", Me.ConnectString, True, False, True)
        ldb.Add("@username", Me.UserName)
        ldb.Add("@Quantity", tQuantity)
        ldb.Add("@Length", tLength)
        ldb.Add("@UnitID", tUnitID)
        ldb.Add("@TotalArea", tTotalArea)
        ldb.Add("@TotalWeight", TotalWeight)
        ldb.Add("@TotalValue", tTotalValue)

        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)
        ' A DBNull result becomes 0, so a returned 0 can mean either a real zero price or no value
        ' from the procedure.
        If IsDBNull(ldtRecord.Tables(0).Rows(0).Item(0)) Then
            UP = 0
        Else
            UP = ldtRecord.Tables(0).Rows(0).Item(0)
        End If

        Return UP

    End Function
    ''' <summary>
    ''' This overload is keyed by item ID and sends a total price rather than the three totals used
    ''' by the other overload. It uses the same first-cell read and the same rule of turning DBNull
    ''' into 0.
    ''' </summary>
    Public Function GetUnitPrice(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnKG As Double, ByVal tnTotalPrice As Double, ByVal tnUnitID As Integer) As Double
        Dim ldb As Database
        Dim ldtRecord As DataSet
        Dim UP As Double = 0
        ldb = New Database("p_obj_item_get_unit_price", Me.ConnectString, True, False, True)
        ldb.Add("@username", Me.UserName)
        ldb.Add("@tnItemID", tnItemID)
        ldb.Add("@tnQuantity", tnQuantity)
        ldb.Add("@tnLength", tnLength)
        ldb.Add("@tnWidth", tnWidth)
        ldb.Add("@tnKG", tnKG)
        ldb.Add("@tnTotalPrice", tnTotalPrice)
        ldb.Add("@tnUnitID", tnUnitID)

        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)
        If IsDBNull(ldtRecord.Tables(0).Rows(0).Item(0)) Then
            UP = 0
        Else
            UP = ldtRecord.Tables(0).Rows(0).Item(0)
        End If

        Return UP

    End Function
    ''' <summary>
    ''' Passes the item and a weight and returns the length the procedure computes. DBNull becomes
    ''' 0, and an empty first table throws on Rows(0).
    ''' </summary>
    Public Function GetLengthFromLinearWeight(ByVal tnItemID As Integer, ByVal tnWeightKG As Double) As Double
        Dim ldb As Database
        Dim ldtRecord As DataSet
        Dim IL As Double = 0
        ldb = New Database("p_obj_item_get_item_length_from_weight", Me.ConnectString, True, False, True)
        ldb.Add("@username", Me.UserName)
        ldb.Add("@ItemID", tnItemID)
        ldb.Add("@Weight", tnWeightKG)

        ldtRecord = CType(ldb.Execute(Database.ResultType.DataSet, , True), DataSet)
        If IsDBNull(ldtRecord.Tables(0).Rows(0).Item(0)) Then
            IL = 0
        Else
            IL = ldtRecord.Tables(0).Rows(0).Item(0)
        End If

        Return IL

    End Function
    Public Sub NestingWizardItemBatchUpdate(ByVal tobjDataSet As DataSet, ByVal ItemID As Integer)
        Dim lcmdDB As Database
        lcmdDB = New Database("p_obj_item_batchupdate_nesting_wizard", ConnectString, True, False, True)
        lcmdDB.Add("@username", UserName)
        lcmdDB.Add("@ItemID", ItemID)
        lcmdDB.Add("@XML", tobjDataSet.GetXML)
        lcmdDB.Execute(Database.ResultType.Scalar, , True)
    End Sub

    Public Function ItemGetRates(ByVal ItemsDataSet As DataSet, ByVal GetRateOption As Byte, Optional ByVal FacilityID As Integer = 1) As DataSet
        Dim lcmdDB As Database
        Dim ldtRecord As DataSet
        lcmdDB = New Database("p_obj_item_get_rates", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@GetRateOption", GetRateOption)
        lcmdDB.Add("@XML", ItemsDataSet.GetXml)
        lcmdDB.Add("@FacilityID", FacilityID)
        ldtRecord = lcmdDB.Execute(Database.ResultType.DataSet, , True)
        ldtRecord.Tables(0).TableName = "Items"
        Return ldtRecord
    End Function
    ''' <summary>
    ''' Fills in missing ItemID values in the caller's first table by matching
    ''' SourceItemCrossReference against the names the procedure reports as existing. The rows of
    ''' the passed DataSet are updated in place.
    ''' </summary>
    Public Sub CheckItemsExist(ByRef ItemsDataSet As DataSet)
        Dim dscheckitems As DataSet
        ' Only SourceItemCrossReference and ItemID are kept in a copy for the XML. The names are
        ' gathered first and removed afterwards, so the column collection is not changed while it
        ' is being enumerated.
        Dim tempdataset As DataSet = ItemsDataSet.Copy()
        Dim removecolumns As New List(Of String)
        Dim column As DataColumn
        For Each column In tempdataset.Tables(0).Columns
            If Not column.ColumnName = "SourceItemCrossReference" And Not column.ColumnName = "ItemID" Then
                removecolumns.Add(column.ColumnName)
            End If
        Next
        For Each colremove As String In removecolumns
            tempdataset.Tables(0).Columns.Remove(colremove)
        Next
        Dim lcmdDB As Database
        lcmdDB = New Database("p_obj_item_check_items_exist", Me.ConnectString, True, False, True)
        lcmdDB.Add("@username", Me.UserName)
        lcmdDB.Add("@XML", tempdataset.GetXml)
        dscheckitems = lcmdDB.Execute(Database.ResultType.DataSet, , True)
        For Each currentrow As DataRow In dscheckitems.Tables(0).Rows
            'Search for rows with crossreference
            Dim rows As DataRow()
            ' Single quotes in the name are doubled for the Select filter, so for example O'Brien
            ' becomes 'O''Brien'. Only rows whose ItemID is still null are matched, so existing
            ' IDs are never overwritten. If two returned rows share a name, the first one fills
            ' the rows, and the second then finds none still null.
            rows = ItemsDataSet.Tables(0).Select("SourceItemCrossReference='" + Replace(currentrow.Item("Name").ToString(), "'", "''") + "' And ItemID Is Null")
            For Each updaterow As DataRow In rows
                updaterow.Item("ItemID") = currentrow.Item("ItemID")
            Next
        Next

    End Sub
#End Region    'Class Methods

End Class
End Namespace
