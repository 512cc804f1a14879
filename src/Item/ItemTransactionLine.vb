Namespace Item
''' <summary>
''' Reads transaction lines by ID, and sets the stored procedure names used for insert, update and
''' delete. The constructor fills in the table aliases and procedure names. GetByID then calls the
''' configured procedure as the caller or a chosen user and returns a named DataSet. The
''' ItemInventoryTrackingGuidID value is passed on every GetByID call, so set it first, or zero is
''' sent.
''' </summary>
Public Class ItemTransactionLine
    Inherits Base.BaseBusinessObject

    Dim mItemInventoryTrackingGuidID As Integer = 0

    Public Property ItemInventoryTrackingGuidID As Integer
        Get
            Return mItemInventoryTrackingGuidID
        End Get
        Set(value As Integer)
            mItemInventoryTrackingGuidID = value
        End Set
    End Property


    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        ' The first alias also names the returned DataSet, giving "TransactionLineObject".
        TableAlias1 = "TransactionLine"
        TableAlias2 = "TransactionLine_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAlias5 = ""
        TableAlias6 = ""
        TableAlias7 = ""
        TableAlias8 = ""
        TableAlias9 = ""
        TableAlias10 = ""

        TableAliasSearch = ""

        StoredProcInsert = "p_obj_TransactionLine_insert"
        StoredProcUpdate = "p_obj_TransactionLine_update"
        StoredProcDelete = "p_obj_TransactionLine_delete"
        StoredProcSearch = ""

        StoredProcGetByID = "p_obj_TransactionLine_getbyid"

    End Sub


    Public Overloads Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional strRunAsUser As String = "") As DataSet
        Dim tobjDatabase As Support.Database
        Dim tobjDataSet As System.Data.DataSet

        ' An empty procedure name fails here, before any database connection is made.
        If StoredProcGetByID = "" Then
            Throw New System.Exception("This object does not support GetByID functionality")
        End If

        ' An empty run-as user falls back to this object's UserName.
        If strRunAsUser = "" Then
            strRunAsUser = UserName
        End If

        tobjDatabase = New Support.Database(StoredProcGetByID, MyBase.ConnectString, True)
        tobjDatabase.Add("@username", strRunAsUser)
        tobjDatabase.Add("@id", tintEntityID)
        tobjDatabase.Add("@ItemInventoryTrackingGuidID", mItemInventoryTrackingGuidID)
        ' This parameter is added only when true; otherwise it is left out.
        If tblnCancelRecentlyUsed Then
            tobjDatabase.Add("@CancelRecentlyUsed", 1)
        End If

        tobjDataSet = DirectCast(tobjDatabase.Execute(Support.Database.ResultType.DataSet), System.Data.DataSet)
        tobjDataSet.DataSetName = Me.TableAlias1 & "Object"

        Me.RenameDataTables(tobjDataSet)

        GetByID = tobjDataSet

    End Function


End Class
End Namespace
