' Runs one stored procedure, either directly through SqlClient or, when the connection string
' contains "http", through a remote web service that receives the call as an XML document. The
' constructor chooses the mode and then either opens the connection or builds the XML "Command"
' root. The Add overloads append typed parameters to whichever target that mode created, and
' Execute runs the call and returns a DataSet, reader, scalar or joined XML string. On the SQL
' path a deadlock is logged to a file and retried once after a pause. The log folder and a
' compression flag that is detected once are shared by all instances.
Imports System.Data.SqlClient
Imports System.IO.Compression

Namespace Support

''' <summary>
''' Each instance wraps a single procedure call. On the SQL path, when no transaction is created in
''' the constructor, Execute releases the command and connection, so a second Execute needs a new
''' instance. Dispose is an ordinary public method and must be called explicitly.
''' </summary>
Public Class Database

   ''' <summary>
   ''' Holds the connection string exactly as passed. The default that New substitutes for an empty
   ''' string changes only the local parameter, so the web-service URL and CheckIsolation still see
   ''' the original value.
   ''' </summary>
   Private mstrConnectString As String = ""
   Private mobjConnection As SqlConnection
   ''' <summary>
   ''' Friend so that other code in the assembly can adjust the command. It stays Nothing in
   ''' web-service mode, where parameters go into oXML instead.
   ''' </summary>
   Friend mobjCommand As SqlCommand
   ''' <summary>
   ''' Nothing in the shown code sets this to True, so Dispose always treats the connection as owned
   ''' by this instance.
   ''' </summary>
   Private mblnExternalConnection As Boolean = False
   ''' <summary>
   ''' Wraps the text of ResultType.Xml results on the SQL path. An empty string returns the joined
   ''' rows with no wrapper element.
   ''' </summary>
   Public m_XMLRootTag As String = "root"

   ' XML objects used when making calls to the webservice
   Private oXML As Xml.XmlDocument

   ' Webservice compression feature ********'
   Private Shared mUseWebServiceCompression As Boolean? = Nothing
   '****************************************'

   ' Deadlock logging
   Private Const cDeadLockFileName As String = "SQLException.Log"
   ''' <summary>
   ''' Milliseconds. 5000 gives a five-second pause before a deadlocked statement is retried.
   ''' </summary>
   Private Const cDeadLockRetryWait As Integer = 5000
   ''' <summary>
   ''' Scratch node and attribute shared by New and AddXmlParameter. Each call overwrites them, so
   ''' they hold only the most recently created element.
   ''' </summary>
   Private oElement As Xml.XmlNode
   Private oAttribute As Xml.XmlAttribute
   Private mConnectionType As EnuConnectionType
   ''' <summary>
   ''' Shared by all instances. While it is Nothing, LogDeadlock writes nothing and also skips the
   ''' retry pause.
   ''' </summary>
   Private Shared mLogFileFolder As String
   Private mblnLogDeadlock As Boolean = True
   ''' <summary>
   ''' Seconds; the default 1800 is thirty minutes. New copies it to the command and each Execute
   ''' copies it again, so a change made after construction still takes effect.
   ''' </summary>
   Private mintCommandTimeout As Integer = 1800

   ''' <summary>
   ''' Set only when the constructor is asked to create a transaction. While it is set, Execute
   ''' keeps the connection open and returns readers that do not close it. Execute never commits or
   ''' rolls back this transaction.
   ''' </summary>
   Public Property Transaction As SqlTransaction

   Public Shared Property LogFileFolder() As String
      Get
         Return mLogFileFolder
      End Get
      Set(ByVal Value As String)
         mLogFileFolder = Value
      End Set
   End Property

   ''' <summary>
   ''' Tri-state: Nothing means the service has not yet been asked. CheckForWebServiceCompression
   ''' fills it on first use, and the value then holds for every instance in the process.
   ''' </summary>
   Public Shared Property UseWebServiceCompression As Boolean?
      Get
         Return mUseWebServiceCompression
      End Get
      Set(value As Boolean?)
         mUseWebServiceCompression = value
      End Set
   End Property

   Public Property CommandTimeout() As Integer
      Get
         Return mintCommandTimeout
      End Get
      Set(ByVal Value As Integer)
         mintCommandTimeout = Value
      End Set
   End Property

   Friend ReadOnly Property ConnectionType() As EnuConnectionType
      Get
         Return mConnectionType
      End Get
   End Property

   ''' <summary>
   ''' Selects what Execute returns. DataReader works only on the SQL path; the web-service path
   ''' throws for it.
   ''' </summary>
   Public Enum ResultType
      DataSet
      DataReader
      Scalar
      Xml
   End Enum

   Public Enum EnuConnectionType
      SQLConnection
      WSConnection
   End Enum

   ''' <summary>
   ''' tstrName is the procedure name. An empty connection string falls back to a local
   ''' integrated-security default, and any string containing "http" switches to web-service mode.
   ''' For report connection strings with RptSnapshotIsolation set, a snapshot transaction is opened
   ''' when the database supports it. Any failure is logged, the instance is disposed and the
   ''' exception is rethrown.
   ''' </summary>
   Public Sub New(ByVal tstrName As String, ByVal tstrConnectString As String, Optional tblnLogDeadlock As Boolean = True, Optional ByVal createTransaction As Boolean = False, Optional ByVal RptSnapshotIsolation As Boolean = True)

      Dim xn As Xml.XmlElement
      Dim blnDoSnapshot As Boolean = False
      Dim otrnSnapshot As SqlTransaction = Nothing

      Try

         mConnectionType = EnuConnectionType.SQLConnection

         mstrConnectString = tstrConnectString
         mblnLogDeadlock = tblnLogDeadlock

         If tstrConnectString = "" Then
            tstrConnectString = "Data Source=(local);Integrated Security=SSPI;Connect Timeout=60;Initial Catalog=lorvivia"
         End If

         If tstrConnectString.IndexOf("http") <> -1 Then
            mConnectionType = EnuConnectionType.WSConnection
         End If

         Try
            ' A check will be made to see if snapshot isolation in enabled on the database
            If tstrConnectString.IndexOf("strumis_report") > 0 And RptSnapshotIsolation Then
               blnDoSnapshot = CheckIsolation(mstrConnectString)
            End If

            If mConnectionType = EnuConnectionType.SQLConnection Then
               ' Building the normal connection object to execute the query
               mobjConnection = New SqlConnection(tstrConnectString)
               Try
                  mobjConnection.Open()

                  If blnDoSnapshot Then
                     ' The snapshot transaction starts immediately after Open, before any
                     ' parameters are added, so every statement the command runs falls inside it.
                     otrnSnapshot = mobjConnection.BeginTransaction(IsolationLevel.Snapshot)
                  End If

               Catch ole As SqlException
                  ' Error 4060 is turned into one of two plain messages. DatabaseExsists is used
                  ' to decide whether the catalog is missing or the login was refused. The
                  ' original SqlException is not kept as the inner exception.
                  If ole.Number = 4060 Then
                     If Not DatabaseExsists(tstrConnectString) Then
                        Throw New Exception("Cannot open the database.  Database does not exist.")
                     Else
                        Throw New Exception("Cannot open the database.  Login fails.")
                     End If
                  Else
                     [Global].Log(ole.Message, "Database.New()")
                     Throw ole
                  End If
               End Try

               ' The command is always a stored-procedure call. Add only attaches parameters to
               ' it, and Execute runs it.
               mobjCommand = New SqlCommand
               mobjCommand.Connection = mobjConnection
               mobjCommand.CommandType = CommandType.StoredProcedure

               If createTransaction Then
                  ' Reuses the snapshot transaction when one was started, because SqlClient allows
                  ' only one pending local transaction per connection.
                  Me.Transaction = If(otrnSnapshot, mobjConnection.BeginTransaction)
                  mobjCommand.Transaction = Transaction
               End If

               ' The snapshot transaction is attached even when createTransaction is False. In
               ' that case the Transaction property stays Nothing, so Execute still disposes the
               ' connection after the call.
               If Not IsNothing(otrnSnapshot) Then
                  mobjCommand.Transaction = otrnSnapshot
               End If

               mobjCommand.CommandText = tstrName
               mobjCommand.CommandTimeout = mintCommandTimeout
            Else
               ' Builds <Command><Procedure Name="..."/></Command>. AddXmlParameter later appends
               ' one Parameter element per Add call as siblings of Procedure, in call order.
               oXML = New Xml.XmlDocument

               ' Creating the base node Command
               xn = oXML.CreateElement("Command")
               oXML.AppendChild(xn)

               oElement = oXML.CreateElement("Procedure")
               oAttribute = oXML.CreateAttribute("Name")
               oAttribute.Value = tstrName

               oElement.Attributes.Append(oAttribute)
               oXML.DocumentElement.AppendChild(oElement)
            End If

         Catch err As Exception
            [Global].Log(err.Message, "Database.New()")
            Throw err
         End Try

      Catch err As Exception
         ' Closes any connection already opened before rethrowing, so a failed construction does
         ' not leave it open.
         Me.Dispose()
         Throw err
      End Try
   End Sub

   ''' <summary>
   ''' Closes the command and connection unless they are external. In web-service mode
   ''' mobjConnection is Nothing, so nothing happens.
   ''' </summary>
   Public Sub Dispose()
      ' Someone might want to set the external connection object to nothing before calling dispose!!!!

      If Not mobjConnection Is Nothing And mblnExternalConnection = False Then
         Try
            If Not mobjCommand Is Nothing Then
               mobjCommand.Dispose()
               mobjCommand = Nothing
            End If

            mobjConnection.Close()
         Catch err As Exception
            [Global].Log(err.Message, "Database.Dispose()")
         Finally
            ' Always true when reached, since mobjConnection is assigned only in SQL mode.
            If ConnectionType = EnuConnectionType.SQLConnection Then
               mobjConnection.Dispose()
               mobjConnection = Nothing
            End If
         End Try
      End If
   End Sub

   ''' <summary>
   ''' In Visual Basic CInt(True) is -1. The XML path applies Math.Abs so the service receives "1"
   ''' or "0".
   ''' </summary>
   Public Sub Add(ByVal astrName As String, ByVal ablnValue As Boolean)
      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            mobjCommand.Parameters.Add(astrName, SqlDbType.Bit).Value = CInt(ablnValue)
         Else
            AddXmlParameter(astrName, Math.Abs(CInt(ablnValue)).ToString(), "Boolean")
         End If
      Catch err As Exception
         [Global].Log(err.Message, "Database.Add()")
         Throw err
      Finally
      End Try
   End Sub

   Public Sub Add(ByVal astrName As String, ByVal adtmValue As DateTime)
      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            mobjCommand.Parameters.Add(astrName, SqlDbType.DateTime).Value = adtmValue
         Else
            ' The "s" format with the invariant culture gives a sortable yyyy-MM-ddTHH:mm:ss text
            ' with no time-zone part, regardless of the machine's locale.
            AddXmlParameter(astrName, adtmValue.ToString("s", Globalization.CultureInfo.InvariantCulture), "Date")
         End If

      Catch err As Exception
         [Global].Log(err.Message, "Database.Add()")
         Throw err
      Finally
      End Try
   End Sub

   Public Sub Add(ByVal astrName As String, ByVal aGUID As Guid)
      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            mobjCommand.Parameters.Add(astrName, SqlDbType.UniqueIdentifier).Value = aGUID
         Else
            AddXmlParameter(astrName, aGUID.ToString, "GUID")
         End If
      Catch err As Exception
         [Global].Log(err.Message, "Database.Add()")
         Throw err
      Finally
      End Try
   End Sub

   Public Sub Add(ByVal astrName As String, ByVal aintValue As Integer)
      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            mobjCommand.Parameters.Add(astrName, SqlDbType.Int).Value = aintValue
         Else
            AddXmlParameter(astrName, aintValue.ToString(), "Integer")
         End If
      Catch err As Exception
         [Global].Log(err.Message, "Database.Add()")
         Throw err
      Finally
      End Try
   End Sub

   Public Sub Add(ByVal astrName As String, ByVal adblValue As Double)
      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            mobjCommand.Parameters.Add(astrName, SqlDbType.Float).Value = adblValue
         Else
            ' The invariant culture keeps the decimal separator a point on machines whose locale
            ' uses a comma.
            AddXmlParameter(astrName, adblValue.ToString(Globalization.CultureInfo.InvariantCulture), "Double")
         End If
      Catch err As Exception
         [Global].Log(err.Message, "Database.Add()")
         Throw err
      Finally
      End Try
   End Sub

   ''' <summary>
   ''' A Nothing value adds no parameter at all, so the procedure falls back to its own default.
   ''' Lengths 0 through 8000 become NVarChar sized to the exact length, for example 12 characters
   ''' gives size 12. At 8001 characters or more the parameter switches to NText.
   ''' </summary>
   Public Sub Add(ByVal astrName As String, ByVal astrValue As String)

      Dim objParam As SqlParameter

      Try
         If Not astrValue Is Nothing Then
            If ConnectionType = EnuConnectionType.SQLConnection Then
               Select Case astrValue.Length
                  Case 0 To 8000
                     objParam = mobjCommand.Parameters.Add(astrName, SqlDbType.NVarChar, astrValue.Length)
                  Case Else
                     objParam = mobjCommand.Parameters.Add(astrName, SqlDbType.NText, astrValue.Length)
               End Select
               objParam.Value = astrValue
            Else
               AddXmlParameter(astrName, astrValue, "String")
            End If
         End If

      Catch err As Exception
         [Global].Log(err.Message, "Database.Add()")
         Throw err
      Finally
         objParam = Nothing
      End Try
   End Sub

   ''' <summary>
   ''' Same length rule as Add(String) but with non-Unicode VarChar/Text. On the web-service path
   ''' the two are identical, since both send type "String".
   ''' </summary>
   Public Sub AddVarchar(ByVal astrName As String, ByVal astrValue As String)

      Dim objParam As SqlParameter

      Try
         If Not astrValue Is Nothing Then

            If ConnectionType = EnuConnectionType.SQLConnection Then
               Select Case astrValue.Length
                  Case 0 To 8000
                     objParam = mobjCommand.Parameters.Add(astrName, SqlDbType.VarChar, astrValue.Length)
                  Case Else
                     objParam = mobjCommand.Parameters.Add(astrName, SqlDbType.Text, astrValue.Length)
               End Select
               objParam.Value = astrValue
            Else
               AddXmlParameter(astrName, astrValue, "String")
            End If
         End If

      Catch err As Exception
         [Global].Log(err.Message, "Database.AddVarchar()")
         Throw err
      Finally
         objParam = Nothing
      End Try
   End Sub

   ''' <summary>
   ''' Unlike the string overloads, a Nothing buffer is not skipped and throws on both paths. This
   ''' overload does not log before rethrowing.
   ''' </summary>
   Public Sub Add(ByVal astrName As String, ByVal aobjBuffer As Byte())
      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            mobjCommand.Parameters.Add(astrName, SqlDbType.Image, aobjBuffer.Length).value = aobjBuffer
         Else
            AddXmlParameter(astrName, Convert.ToBase64String(aobjBuffer), "ByteArray")
         End If
      Catch err As Exception
         Throw err
      Finally
      End Try
   End Sub

   ''' <summary>
   ''' Optionally wraps the call in its own local transaction, then runs the command for the
   ''' requested result type. SQL errors that are deadlocks are retried once; other errors roll
   ''' back, are logged and are rethrown, with marked SQL messages trimmed. Web-service calls return
   ''' straight from the Select. The Finally block then releases SQL resources.
   ''' </summary>
   Public Function Execute(ByVal aintResultType As ResultType _
                  , Optional ByVal ablnTransaction As Boolean = False _
                  , Optional ablnReturnRecords As Boolean = True) As Object

      Dim objReader As SqlDataReader = Nothing
      Dim objTrans As SqlTransaction = Nothing
      Dim strReturnXML As String = ""
      Dim objResults As Object = Nothing
      Dim objWSData As VelveTra.SelvaTo.StruMISRemoteConnection
      Dim objDataAdapter As SqlDataAdapter = Nothing

      Try
         If ConnectionType = EnuConnectionType.SQLConnection Then
            ' Adjust the Timeout for this command for the user
            mobjCommand.CommandTimeout = mintCommandTimeout

            ' This transaction lives only for this call. It is committed after the Select succeeds
            ' and rolled back in the general Catch.
            If ablnTransaction Then
               objTrans = mobjConnection.BeginTransaction
               mobjCommand.Transaction = objTrans

               ' Setting the timeout of the command object to 0 so the sqls timeout control is used.
               mobjCommand.CommandTimeout = 0
            End If
         End If

         Select Case aintResultType
            Case ResultType.DataReader
               If ConnectionType = EnuConnectionType.SQLConnection Then
                  Try
                     ' CloseConnection makes closing the returned reader also close the
                     ' connection. When a constructor transaction exists, Default is used so the
                     ' connection stays usable for further calls.
                     objResults = mobjCommand.ExecuteReader(If(Transaction Is Nothing, CommandBehavior.CloseConnection, CommandBehavior.Default))
                  Catch ex As Exception
                     ' The deadlock case is recognised by error number 1205 on the first error.
                     ' LogDeadlock pauses before a single retry, and a second failure falls
                     ' through to the outer Catch. Other SqlExceptions are logged without the
                     ' pause unless their text contains "deadlock".
                     If TypeOf ex Is SqlException AndAlso CType(ex, SqlException).Errors.Count > 0 AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                        objResults = mobjCommand.ExecuteReader(If(Transaction Is Nothing, CommandBehavior.CloseConnection, CommandBehavior.Default))
                     Else
                        If TypeOf ex Is SqlException Then
                           LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, False)
                           Throw ex
                        Else
                           Throw ex
                        End If
                     End If
                  End Try
               Else
                  '' No DataReader functionality has been implemented in the Web Service. So here we go!
                  Throw New Exception("Sorry you can not peform a DataReader via a Web Service as this feature has not been implemented.")
               End If

            Case ResultType.DataSet
               Dim objDataSet As DataSet
               If ConnectionType = EnuConnectionType.SQLConnection Then

                  objDataAdapter = New SqlDataAdapter
                  objDataSet = New DataSet()

                  ' Am I returning the records for this DataSet???
                  objDataAdapter.SelectCommand = mobjCommand

                  ' With ablnReturnRecords False, at most one row is fetched into a table named
                  ' "temp" and then cleared. The caller gets the column schema with no rows.
                  If Not ablnReturnRecords Then
                     objDataAdapter.Fill(objDataSet, 0, 1, "temp")
                     objDataSet.Clear()
                  Else
                     Try
                        objDataAdapter.Fill(objDataSet)
                     Catch ex As Exception
                        If TypeOf ex Is SqlException AndAlso CType(ex, SqlException).Errors.Count > 0 AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                           LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                           objDataAdapter.Fill(objDataSet)
                        Else
                           If TypeOf ex Is SqlException Then
                              LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, False)
                              Throw ex
                           Else
                              Throw ex
                           End If
                        End If
                     End Try
                  End If

                  objDataAdapter = Nothing
                  objResults = objDataSet

               Else
                  ' A new proxy object is created for each call. Its URL is the original connect
                  ' string, the compression choice is settled once per process, and proxy settings
                  ' come from [Shared].
                  objWSData = New SelvaTo.StruMISRemoteConnection()

                  ' Setting the URL
                  objWSData.Url = mstrConnectString
                  CheckForWebServiceCompression(objWSData)

                  If [Shared].UseProxy Then
                     Dim objProxy As New Net.WebProxy([Shared].ProxyServer)
                     Dim objCrendetials As Net.NetworkCredential

                     If [Shared].ProxyUsername <> String.Empty Then
                        objCrendetials = New System.Net.NetworkCredential([Shared].ProxyUsername, [Shared].ProxyPassword, [Shared].ProxyDomain)
                        objProxy.Credentials = objCrendetials
                     End If

                     objWSData.Proxy = objProxy
                  End If

                  ' CheckForWebServiceCompression has already given the nullable flag a value, so
                  ' this test takes a definite branch.
                  If UseWebServiceCompression Then

                     ' Here is a call to send and retrive a compressed dataset
                     Dim bytCompressedDataSet As Byte()
                     Dim data As Byte() = Compression.Compress(oXML.InnerXml)

                     bytCompressedDataSet = objWSData.ExecuteCompressedDataSet(data)

                     objDataSet = Compression.DeCompressToDataSet(bytCompressedDataSet)
                  Else
                     objDataSet = objWSData.ExecuteUnCompressedDataSet(oXML.InnerXml)
                  End If

                  Return objDataSet

               End If

            Case ResultType.Scalar
               If ConnectionType = EnuConnectionType.SQLConnection Then
                  Try
                     objResults = mobjCommand.ExecuteScalar()
                  Catch ex As Exception
                     If TypeOf ex Is SqlException AndAlso CType(ex, SqlException).Errors.Count > 0 AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                        objResults = mobjCommand.ExecuteScalar()
                     Else
                        If TypeOf ex Is SqlException Then
                           LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, False)
                           Throw ex
                        Else
                           Throw ex
                        End If
                     End If
                  End Try
               Else
                  objWSData = New SelvaTo.StruMISRemoteConnection()

                  ' Setting the URL
                  objWSData.Url = mstrConnectString
                  CheckForWebServiceCompression(objWSData)

                  If [Shared].UseProxy Then
                     Dim objProxy As New Net.WebProxy([Shared].ProxyServer)
                     Dim objCrendetials As Net.NetworkCredential

                     If [Shared].ProxyUsername <> String.Empty Then
                        objCrendetials = New System.Net.NetworkCredential([Shared].ProxyUsername, [Shared].ProxyPassword, [Shared].ProxyDomain)
                        objProxy.Credentials = objCrendetials
                     End If

                     objWSData.Proxy = objProxy
                  End If

                  If UseWebServiceCompression Then
                     Return objWSData.ExecuteCompressedScalar(Compression.Compress(oXML.InnerXml))
                  Else
                     Return objWSData.ExecuteUnCompressedScalar(oXML.InnerXml)
                  End If
               End If

            Case ResultType.Xml
               If ConnectionType = EnuConnectionType.SQLConnection Then
                  Try
                     objReader = mobjCommand.ExecuteReader
                  Catch ex As Exception
                     If TypeOf ex Is SqlException AndAlso CType(ex, SqlException).Errors.Count > 0 AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                        objReader = mobjCommand.ExecuteReader
                     Else
                        If TypeOf ex Is SqlException Then
                           LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, False)
                           Throw ex
                        Else
                           Throw ex
                        End If
                     End If
                  End Try

                  ' Appends the first column of every row in order, so text spread over several
                  ' rows is rejoined. For example, rows "<a/>" and "<b/>" with the default tag
                  ' give "<root><a/><b/></root>".
                  While objReader.Read
                     strReturnXML = strReturnXML & objReader.Item(0).ToString
                  End While
                  objReader.Close()
                  If (m_XMLRootTag.Length > 0) Then
                     strReturnXML = "<" & m_XMLRootTag & ">" & strReturnXML & "</" & m_XMLRootTag & ">"
                  End If
                  objResults = strReturnXML
               Else
                  ' The special situation exists where the user just wants single string.
                  ' Connection has been made this with the connection object but the
                  ' user chooses to treat it like an XML connection and get the data
                  ' returned as XML.
                  objWSData = New VelveTra.SelvaTo.StruMISRemoteConnection()

                  ' Setting the URL
                  objWSData.Url = mstrConnectString
                  CheckForWebServiceCompression(objWSData)

                  If [Shared].UseProxy Then
                     Dim objProxy As New Net.WebProxy([Shared].ProxyServer)
                     Dim objCrendetials As Net.NetworkCredential

                     If [Shared].ProxyUsername <> String.Empty Then
                        objCrendetials = New System.Net.NetworkCredential([Shared].ProxyUsername, [Shared].ProxyPassword, [Shared].ProxyDomain)
                        objProxy.Credentials = objCrendetials
                     End If

                     objWSData.Proxy = objProxy
                  End If

                  If UseWebServiceCompression Then
                     Return Compression.DeCompressToString(objWSData.ExecuteCompressedXML(Compression.Compress(oXML.InnerXml)))
                  Else
                     Return objWSData.ExecuteUnCompressedXML(oXML.InnerXml)
                  End If

               End If
         End Select

         ' Only reached on the SqlClient path. Every web-service branch returns from inside the
         ' Select.
         If ablnTransaction Then
            objTrans.Commit()
         End If

         ' At this point I either have some values 
         ' or am returning nothing with error causing
         ' a normal exit or they have caught the error.
         Return objResults

      Catch ex As System.Web.Services.Protocols.SoapException
         ' Come in here on errors that occur on the Web Service
         ' side of things.  The error messages are trimed and normalized
         ' for the client.

         '  New Error format is: Source¦Procedure¦ErrorNumber¦ErrorDescription
         '*************************************************************************
         Dim astrError() As String = ex.Message.Split("¦"c)
         ' The service's formatted messages carry four "¦"-separated fields. A message with no
         ' separator passes through unchanged after logging.
         Dim strProcedure As String
         Dim strErrorNumber As String

         ' Is it a normal .Net error and not formated by the service???
         If astrError.Length = 1 Then
            [Global].Log(ex.Message, "Database.Execute()")
            Throw ex
         Else
            ' Nope it came from my class and have been formated.  Just unpack it
            strProcedure = astrError(1)
            strErrorNumber = astrError(2)
            ' Only the fourth field, the description, becomes the new message, and the
            ' SoapException is kept as the inner exception.
            Throw New Exception(astrError(3), ex)
         End If

      Catch ex As Exception

         ' Main one aside from the check above!!!!!
         If ablnTransaction Then
            ' Undoes the per-call transaction. A transaction created by the constructor is left
            ' for its owner.
            objTrans.Rollback()
         End If

         [Global].Log(ex.Message, "Database.Execute()")

         ' Messages ending in "]" that contain " ~[" are cut at the last " ~[", so "Bad input
         ' ~[42]" becomes "Bad input". The original SqlException is passed along with the trimmed
         ' text.
         If TypeOf ex Is SqlException AndAlso ex.Message.EndsWith("]") AndAlso ex.Message.Contains(" ~[") Then
            Throw New SQLExceptionWithErrorCode(ex.Message.Substring(0, ex.Message.LastIndexOf(" ~[")), CType(ex, SqlException))
         Else
            Throw ex
         End If

      Finally
         If ConnectionType = EnuConnectionType.SQLConnection Then
            ' Without a constructor-created transaction, the command and connection are disposed
            ' after this call (for a returned DataReader, the connection closes with the reader),
            ' so the instance cannot execute again.
            If Transaction Is Nothing AndAlso (aintResultType <> ResultType.DataReader OrElse objResults Is Nothing) Then
               mobjCommand.Dispose()
               mobjConnection.Close()
               mobjConnection.Dispose()
            End If

            ' Only the Xml branch assigns objReader. This closes it when an exception skipped the
            ' explicit Close.
            If Not objReader Is Nothing Then
               If objReader.IsClosed = False Then
                  objReader.Close()
               End If
               objReader = Nothing
            End If

         End If

      End Try
   End Function

   ''' <summary>
   ''' SQL mode only. Streams column 0 of each row into the caller's stream in 512-byte chunks using
   ''' SequentialAccess. Unlike Execute(ResultType), it does not dispose the command or connection,
   ''' so the caller must call Dispose afterwards.
   ''' </summary>
   Public Sub Execute(ByRef aobjOutputStream As IO.Stream)
      Dim objReader As SqlDataReader = Nothing

      Try
         Dim bytArray(512) As Byte
         Dim lngStartIndex As Integer = 0
         Dim lngBytesRead As Integer

         objReader = mobjCommand.ExecuteReader(CommandBehavior.SequentialAccess)
         While objReader.Read

            lngStartIndex = 0
            ' GetBytes returns how many bytes it copied from the given field offset. A return of 0
            ' marks the end of the current row's value.
            lngBytesRead = objReader.GetBytes(0, lngStartIndex, bytArray, 0, 512)
            Do While lngBytesRead > 0

               aobjOutputStream.Write(bytArray, 0, lngBytesRead)
               ' The field offset advances by the chunk size. A 1300-byte value is read as 512,
               ' 512 and 276 bytes, and the next call returns 0.
               lngStartIndex += 512
               lngBytesRead = objReader.GetBytes(0, lngStartIndex, bytArray, 0, 512)

            Loop
         End While
         objReader.Close()

      Catch ex As Exception
         Throw ex

      Finally
         If ConnectionType = EnuConnectionType.SQLConnection Then
            If Not objReader Is Nothing Then
               If objReader.IsClosed = False Then
                  objReader.Close()
               End If
               objReader = Nothing
            End If
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Same chunked read as the stream overload, but buffered in memory and returned as one array.
   ''' CommandTimeout 0 removes the time limit for this read.
   ''' </summary>
   Public Function Execute() As Byte()
      Dim objReader As SqlDataReader = Nothing
      Dim oStream As New System.IO.MemoryStream
      Dim bytChunkedOutput(512) As Byte
      Dim bytOutput() As Byte
      Dim lngStartIndex As Integer
      Dim lngBytesWritten As Integer

      Try
         mobjCommand.CommandTimeout = 0
         objReader = mobjCommand.ExecuteReader(CommandBehavior.SequentialAccess)
         While objReader.Read

            lngStartIndex = 0
            lngBytesWritten = objReader.GetBytes(0, lngStartIndex, bytChunkedOutput, 0, 512)
            Do While lngBytesWritten > 0

               oStream.Write(bytChunkedOutput, 0, lngBytesWritten)
               lngStartIndex += 512
               lngBytesWritten = objReader.GetBytes(0, lngStartIndex, bytChunkedOutput, 0, 512)

            Loop
         End While
         objReader.Close()

         bytOutput = oStream.ToArray()

         Return bytOutput

      Catch ex As Exception
         Throw ex
      Finally
         If ConnectionType = EnuConnectionType.SQLConnection Then
            If Not objReader Is Nothing Then
               If objReader.IsClosed = False Then
                  objReader.Close()
               End If
               objReader = Nothing
            End If
         End If
      End Try
   End Function

   ''' <summary>
   ''' Appends &lt;Parameter Name Type Value/&gt; under the Command root. All values arrive as text,
   ''' and the Type attribute tells the service how to convert them.
   ''' </summary>
   Private Sub AddXmlParameter(tstrName As String, tstrValue As String, tsrtType As String)
      oElement = oXML.CreateElement("Parameter")

      oAttribute = oXML.CreateAttribute("Name")
      oAttribute.Value = tstrName
      oElement.Attributes.Append(oAttribute)

      oAttribute = oXML.CreateAttribute("Type")
      oAttribute.Value = tsrtType
      oElement.Attributes.Append(oAttribute)

      oAttribute = oXML.CreateAttribute("Value")
      oAttribute.Value = tstrValue
      oElement.Attributes.Append(oAttribute)

      oXML.DocumentElement.AppendChild(oElement)
   End Sub

   Private Function GetDatabaseFromConnectString(ByVal pConnectionString As String) As String

      ' For "...;Initial Catalog=Sales;..." the result is "Sales". Every keyword and casing that
      ' SqlClient accepts for the database name is recognised.
      Return New SqlConnectionStringBuilder(pConnectionString).InitialCatalog

   End Function

   ''' <summary>
   ''' Connects to Master with the same credentials and looks the catalog name up in SysDatabases.
   ''' Any error returns True, so the constructor reports a login failure rather than a missing
   ''' database.
   ''' </summary>
   Private Function DatabaseExsists(ByVal pConnectionString As String) As Boolean
      '
      ' Metoden kontrollerar ifall en given databas existerar
      '
      Dim objConn As New SqlClient.SqlConnection
      Dim objDS As New DataSet
      Dim objCMD As SqlClient.SqlCommand
      Dim strDBName As String = Me.GetDatabaseFromConnectString(pConnectionString)

      Try
         Dim objDA As New SqlClient.SqlDataAdapter
         objCMD = New SqlClient.SqlCommand
         Dim objBuilder As New SqlConnectionStringBuilder(pConnectionString)
         objBuilder.InitialCatalog = "Master"
         pConnectionString = objBuilder.ConnectionString
         objConn.ConnectionString = pConnectionString
         objConn.Open()

         objCMD.Connection = objConn
         objCMD.CommandType = CommandType.Text
         objCMD.CommandText = "select * from SysDatabases WHERE Name = @Name"
         objCMD.Parameters.AddWithValue("@Name", strDBName)
         objDA.SelectCommand = objCMD
         objDA.Fill(objDS)

         If objDS.Tables(0).Rows.Count = 0 Then
            Return False
         Else
            Return True
         End If
      Catch ex As Exception
         Return True
      Finally
         objConn.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Appends a tab-separated line to the log file, writing a header row first when the file is
   ''' new. All exceptions are swallowed so logging never masks the SQL error. With mblnLogDeadlock
   ''' False, nothing is written and there is no pause, so the deadlock retry runs at once.
   ''' </summary>
   Private Sub LogDeadlock(pErrorNumber As Integer, pErrorCode As Integer, pErrorText As String, Optional pEnableThreadSleep As Boolean = True)

      Try
         If mblnLogDeadlock Then

            If LogFileFolder Is Nothing Then Exit Sub
            Dim strFilePath As String = IO.Path.Combine(LogFileFolder, cDeadLockFileName)
            Dim srwLog As IO.StreamWriter
            Dim blnFileExists As Boolean = False
            If IO.File.Exists(strFilePath) Then blnFileExists = True

            srwLog = New System.IO.StreamWriter(strFilePath, True)

            If blnFileExists = False Then
               srwLog.WriteLine("Date and Time   " & vbTab & "Error Number" & vbTab & vbTab & "Error Code" & vbTab & "SQL Command" & vbTab & "Error Text")
            End If
            ' The timestamp has minute precision, so several entries within the same minute share
            ' one time value.
            srwLog.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm") & vbTab & pErrorNumber.ToString() & vbTab & pErrorCode.ToString & vbTab & mobjCommand.CommandText & vbTab & pErrorText)

            srwLog.Close()

            ' The pause comes before the caller's retry. The "deadlock" text test is
            ' case-sensitive.
            If pEnableThreadSleep OrElse pErrorText.Contains("deadlock") Then
               Threading.Thread.Sleep(cDeadLockRetryWait) ' sov X sekunder vid "deadlock"
            End If
         End If
      Catch ex As Exception
         ' Do nothing
      End Try
   End Sub

   ''' <summary>
   ''' The first call in the process installs ValidateCertificate as the process-wide certificate
   ''' callback and asks the service whether it uses compression. The answer is cached in the shared
   ''' field. If a caller sets UseWebServiceCompression first, the service is never asked and the
   ''' callback is not installed here.
   ''' </summary>
   Private Sub CheckForWebServiceCompression(pobjWS As VelveTra.SelvaTo.StruMISRemoteConnection)

      If Not mUseWebServiceCompression.HasValue Then
         System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
         mUseWebServiceCompression = pobjWS.UseCompression()
      End If

      ' Falls back to no compression when the flag still has no value after the check.
      If Not UseWebServiceCompression.HasValue Then
         UseWebServiceCompression = False
      End If

   End Sub

   ''' <summary>
   ''' Reads snapshot_isolation_state for the database the connection string opens. Returns True
   ''' only when exactly one row has the value 1; any connection or query error returns False.
   ''' </summary>
   Public Shared Function CheckIsolation(ByVal pConnectionString As String) As Boolean

      Dim objConn As New SqlClient.SqlConnection
      Dim objDS As New DataSet

      Try
         Dim objDA As New SqlClient.SqlDataAdapter
         Dim objCMD As New SqlClient.SqlCommand

         objConn.ConnectionString = pConnectionString
         objConn.Open()

         objCMD.Connection = objConn
         objCMD.CommandType = CommandType.Text
         objCMD.CommandText = "SELECT snapshot_isolation_state FROM sys.databases WHERE database_id = DB_ID()"
         objDA.SelectCommand = objCMD
         objDA.Fill(objDS)

         If objDS.Tables(0).Select("snapshot_isolation_state = 1").Count() = 1 Then
            Return True
         Else
            Return False
         End If
      Catch ex As Exception
         Return False
      Finally
         objConn.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Accepts a server certificate only when the SSL policy reports no errors. Because it is
   ''' installed process-wide, it applies to every HTTPS call in the process, not just this service.
   ''' </summary>
   Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
      Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
   End Function
End Class
End Namespace
