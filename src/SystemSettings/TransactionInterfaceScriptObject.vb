' Wraps one transaction interface definition so a caller can pull export data from a
' TransactionInterface business object, hand an imported DataSet back to it, mark exported rows
' and log each row's outcome. The constructor chosen sets the mode: one accepts a late-bound
' progress object, one has no progress object, and one is for imports and carries a file name. An
' export runs GetTransactionsToExport, then SetTransactionToExported and
' WriteToTransactionInterfaceLog for each row, while an import runs SetDataset and then
' SaveImportedDataset. The fields m_Data, m_Name and m_Failed carry state between these calls, and
' the Reference properties must be set before the calls that read them.
Option Strict Off

Namespace SystemSettings
Public Class TransactionInterfaceScriptObject

#Region "Private Member Variables"
	Private m_objBusinessObject As TransactionInterface
  ''' <summary>
  ''' Database user handed to the business object and log; separate from m_FileUserName, which the
  ''' public UserName property reads and writes.
  ''' </summary>
  Private m_UserName As String
  Private m_ConnectString As String
  ''' <summary>
  ''' Holds the log name returned by each log insert, which is fed into the next insert so
  ''' consecutive entries share one name.
  ''' </summary>
  Private m_Name As String = Nothing
  Private m_TransactionInterfaceID As Integer
  Private m_TransactionInterfaceTypeID As enuInterfaceType
  Private m_FolderName As String
    Private m_ApplicationFileName As String
    Private m_ExecutableFile As String
  Private m_FileUserName As String
  Private m_Password As String
  Private m_Data As DataSet
  ''' <summary>
  ''' Late-bound progress display, which Option Strict Off allows; it must expose Show, Status,
  ''' MaxProgressValue and ProgressValue. When it is Nothing, every progress step is skipped.
  ''' </summary>
  Private m_Progress As Object
    Private m_ImportFileName As String
    Private m_ReferenceID As Integer
    Private m_ReferenceName As String
    Private m_ReferenceID2 As Integer
    ''' <summary>
    ''' Set True by any Failure log entry and never cleared in this class, so it reports whether any
    ''' row failed during the object's life.
    ''' </summary>
    Private m_Failed As Boolean = False
    Private m_FileExtension As String

#End Region

#Region "Enumerators"

  ''' <summary>
  ''' Member values are the integer interface type IDs that the constructors receive as Integer.
  ''' </summary>
  Public Enum enuInterfaceType
    PurchaseInvoiceExport = 1
    SalesInvoiceExport = 2
    EmployeeTimesheetExport = 3
    PurchaseOrderExport = 4
    PurchaseOrderEDIExport = 5
    PurchaseOrderEDIImport = 6
    RollReferenceEDIImport = 7
    SDS2ModelStatusExport = 8
    NestingEDIExport = 9
    DetailedListingExport = 10
    InventoryExport = 11
    InventoryTransactionExport = 12
    AdvanceSteelModelStatusExport = 13
    ReportExport = 14
	NestingEDIImport = 15
  End Enum

  ''' <summary>
  ''' Compared against the integer pLogTypeID in WriteToTransactionInterfaceLog.
  ''' </summary>
  Private Enum enuLogType
    Success = 1
    Failure = 2
    Information = 3
  End Enum

#End Region

  ''' <summary>
  ''' Only this constructor stores a progress object; the other two leave m_Progress as Nothing.
  ''' </summary>
  Public Sub New(ByVal pUserName As String, ByVal pConnectString As String, ByVal pTransactionInterfaceID As Integer, ByVal pTransactionInterfaceTypeID As Integer, ByVal pProgress As Object,
                 ByVal pApplicationFileName As String, ByVal pFolder As String, ByVal pExecutableFile As String, ByVal pFileUserName As String, ByVal pPassword As String)
    m_UserName = pUserName
    m_ConnectString = pConnectString
    m_TransactionInterfaceID = pTransactionInterfaceID
    ' Converts the Integer to the enum implicitly, so an ID with no matching member is still
    ' stored and simply matches no case later.
    m_TransactionInterfaceTypeID = pTransactionInterfaceTypeID
    m_Progress = pProgress
    Me.ApplicationFileName = pApplicationFileName
    Me.FolderName = pFolder
    Me.ExecutableFile = pExecutableFile
    ' Sets the file credential m_FileUserName, not the database user m_UserName.
    Me.UserName = pFileUserName
    Me.Password = pPassword

    m_objBusinessObject = New TransactionInterface(m_UserName, m_ConnectString)
  End Sub

  Public Sub New(ByVal pUserName As String, ByVal pConnectString As String, ByVal pTransactionInterfaceID As Integer, ByVal pTransactionInterfaceTypeID As Integer, ByVal pApplicationFileName As String, ByVal pFolder As String, ByVal pExecutableFile As String, ByVal pFileUserName As String, ByVal pPassword As String)
    m_UserName = pUserName
    m_ConnectString = pConnectString
    m_TransactionInterfaceID = pTransactionInterfaceID
    m_TransactionInterfaceTypeID = pTransactionInterfaceTypeID
    Me.ApplicationFileName = pApplicationFileName
    Me.FolderName = pFolder
    Me.ExecutableFile = pExecutableFile
    Me.UserName = pFileUserName
    Me.Password = pPassword

    m_objBusinessObject = New TransactionInterface(m_UserName, m_ConnectString)
  End Sub

	''' <summary>
	''' Import variant: it takes no application or executable file but records the import file name,
	''' which SaveImportedDataset passes on.
	''' </summary>
	Public Sub New(ByVal pUserName As String, ByVal pConnectString As String, ByVal pTransactionInterfaceID As Integer, ByVal pTransactionInterfaceTypeID As Integer,
	 ByVal pFolder As String, ByVal pImportFileName As String, ByVal pFileUserName As String, ByVal pPassword As String)
		m_UserName = pUserName
		m_ConnectString = pConnectString
		m_TransactionInterfaceID = pTransactionInterfaceID
		m_TransactionInterfaceTypeID = pTransactionInterfaceTypeID
		Me.FolderName = pFolder
    Me.ImportFileName = pImportFileName
    Me.UserName = pFileUserName
		Me.Password = pPassword

		m_objBusinessObject = New TransactionInterface(m_UserName, m_ConnectString)
	End Sub

  Public ReadOnly Property Failed() As Boolean
    Get
      Return m_Failed
    End Get
  End Property

  ''' <summary>
  ''' Read after logging to get the name assigned by the log insert.
  ''' </summary>
  Public Property LogName() As String
    Get
      Return m_Name
    End Get
    Set(ByVal Value As String)
      m_Name = Value
    End Set
  End Property

    Public Property ExecutableFile() As String
        Get
            Return m_ExecutableFile
        End Get
        Set(ByVal Value As String)
            m_ExecutableFile = Value
        End Set
    End Property

    Public Property FolderName() As String
        Get
            Return m_FolderName
        End Get
        Set(ByVal Value As String)
            m_FolderName = Value
        End Set
    End Property

    Public Property ImportFileName() As String
        Get
            Return m_ImportFileName
        End Get
        Set(ByVal Value As String)
            m_ImportFileName = Value
        End Set
    End Property

    Public Property ReferenceID() As Integer
        Get
            Return m_ReferenceID
        End Get
        Set(ByVal Value As Integer)
            m_ReferenceID = Value
        End Set
    End Property

    Public Property ReferenceName() As String
        Get
            Return m_ReferenceName
        End Get
        Set(ByVal Value As String)
            m_ReferenceName = Value
        End Set
    End Property

    Public Property ReferenceID2() As Integer
        Get
            Return m_ReferenceID2
        End Get
        Set(ByVal Value As Integer)
            m_ReferenceID2 = Value
        End Set
    End Property

    Public Property ApplicationFileName() As String
        Get
            Return m_ApplicationFileName
        End Get
        Set(ByVal Value As String)
            m_ApplicationFileName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_FileUserName
        End Get
        Set(ByVal Value As String)
            m_FileUserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    Public Property FileExtension() As String
        Get
            Return m_FileExtension
        End Get
        Set(implicitValue As String)
            m_FileExtension = implicitValue
        End Set
    End Property

    ''' <summary>
    ''' Fills m_Data for the configured export type and returns it. Type IDs with no case here, such
    ''' as the imports, NestingEDIExport and ReportExport, leave m_Data as it was.
    ''' </summary>
    Public Function GetTransactionsToExport() As DataSet
    Try

      If Not IsNothing(m_Progress) Then
        m_Progress.Show()
        m_Progress.Status = "Reading Transactions from the database"
      End If

      Select Case m_TransactionInterfaceTypeID

        Case enuInterfaceType.PurchaseInvoiceExport
          m_Data = m_objBusinessObject.GetPurchaseInvoiceTransactions

        Case enuInterfaceType.SalesInvoiceExport
          m_Data = m_objBusinessObject.GetSalesInvoiceTransactions

        Case enuInterfaceType.EmployeeTimesheetExport
          m_Data = m_objBusinessObject.GetTimesheetTransactions

        Case enuInterfaceType.PurchaseOrderExport
          m_Data = m_objBusinessObject.GetPurchaseOrderTransactions

        Case enuInterfaceType.PurchaseOrderEDIExport
          ' Reference-based exports read ReferenceID, so it must be set before this call.
          m_Data = m_objBusinessObject.GetPurchaseOrderForEDI(m_ReferenceID)

        Case enuInterfaceType.SDS2ModelStatusExport
          m_Data = m_objBusinessObject.GetSDS2ModelStatus(m_ReferenceID)

        Case enuInterfaceType.DetailedListingExport
          ' Passes the current m_Data in, so a dataset supplied earlier through SetDataset reaches
          ' this query.
          m_Data = m_objBusinessObject.GetDetailedListingMarkItems(m_ReferenceID, m_Data)

        Case enuInterfaceType.InventoryExport
          m_Data = m_objBusinessObject.GetCurrentInventory

        Case enuInterfaceType.InventoryTransactionExport
          m_Data = m_objBusinessObject.GetInventoryTransactions

        Case enuInterfaceType.AdvanceSteelModelStatusExport
          m_Data = m_objBusinessObject.GetAdvanceSteelModelStatus(m_ReferenceID)

      End Select

      If Not IsNothing(m_Progress) Then
        ' The progress maximum is the row count of the UngroupedData table; for example, 40 rows
        ' give "40 records to process" and cap which row IDs advance the bar during logging.
        m_Progress.MaxProgressValue = m_Data.Tables("UngroupedData").Rows.Count
        m_Progress.Status = m_Progress.MaxProgressValue & " records to process"
      End If

      Return m_Data

    Catch ex As Exception
      ' Rethrows as a plain Exception carrying only the message, so the original exception type
      ' and stack trace are not kept; the other methods follow the same pattern.
      Throw New Exception(ex.Message)

    End Try
  End Function

  ''' <summary>
  ''' Supplies the rows for SaveImportedDataset, or the input for a DetailedListingExport.
  ''' </summary>
  Public Sub SetDataset(ByVal pImportedData As DataSet)
    m_Data = pImportedData
  End Sub

  Public Sub SaveImportedDataset()
    Try
      If Not m_Data Is Nothing Then
        ' Only the first table's row count decides; a null or empty dataset saves nothing and
        ' raises no error.
        If m_Data.Tables(0).Rows.Count > 0 Then
          ' Casts the enum back to its integer ID, and the reference values and import file name
          ' must already be set.
          m_objBusinessObject.SaveTransactionImport(m_Data, CInt(m_TransactionInterfaceTypeID), m_ReferenceID, m_ReferenceName, m_ReferenceID2, m_ImportFileName)
        End If
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message)

    End Try
  End Sub

	Public Sub SetTransactionToExported(ByVal pID As Integer)
		Try
			Select Case m_TransactionInterfaceTypeID
				' EDI purchase orders have their amendment incremented instead of going through
				' the generic exported call.
				Case enuInterfaceType.PurchaseOrderEDIExport
					m_objBusinessObject.IncrementPurchaseOrderEDIAmendment(pID)
				Case Else
					m_objBusinessObject.SetTransactionToExported(pID, m_TransactionInterfaceTypeID)
			End Select

		Catch ex As Exception
			Throw New Exception(ex.Message)

		End Try
	End Sub

  Public Sub WriteToTransactionInterfaceLog(ByVal pID As Integer, ByVal pLogTypeID As Integer, ByVal pLogEntry As String)
    Dim objLog As TransactionInterfaceLog

    Try
      objLog = New TransactionInterfaceLog(m_UserName, m_ConnectString)
      ' Insert returns the log name, which is kept and passed back on the next call.
      m_Name = objLog.Insert(pID, m_TransactionInterfaceID, pLogTypeID, pLogEntry, m_Name)

      If Not IsNothing(m_Progress) Then
        ' Counts only row entries: pID 0 marks a general entry, and IDs above the maximum are not
        ' counted. With a maximum of 40, pID 41 is logged but leaves the progress value unchanged.
        If pID <> 0 And pID <= m_Progress.MaxProgressValue Then
          With m_Progress
            .ProgressValue += 1
          End With
        End If
        ' The status text is refreshed on every call, even when the count did not advance.
        m_Progress.Status = "Procesing Row " & m_Progress.ProgressValue.ToString
      End If

      ' A Failure entry (value 2) marks the whole run as failed.
      If pLogTypeID = enuLogType.Failure Then m_Failed = True

    Catch ex As Exception
      Throw New Exception(ex.Message)

    End Try

  End Sub

End Class
End Namespace
