' Queues uploaded files in an MSMQ private queue and drains them on background tasks. Each task
' runs the file through a named custom parser and forwards the result to the Unilink service.
' ProcessUploadedBytes writes the file bytes into the message body and the routing data into the
' label, then starts a worker. ProcessFileFromQueue keeps receiving until the queue stays empty
' for five seconds, and calls GetUnilinkFileContent and then PassFileContentToUnilink for each
' message. Each receive runs in its own transaction: committing removes the message and aborting
' leaves it queued. The shared RetryList limits how often a failing message goes back to the
' queue.
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.IO
Imports System.Messaging
Imports System.Text
Imports System.Threading.Tasks
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.CustomFunctions
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.TimeZone
Imports RnD.Common.Utilities
Imports RnD.CustomFunctionTypes
Imports DralaRia.Uniconnect.Common
Imports DralaRia.Uniconnect.Exceptions
Imports DralaRia.Uniconnect.UnilinkServiceNetTcp
Imports LorriVio.Logger
Imports System.Data.Entity.Infrastructure

Public MustInherit Class UniconnectServiceBase

    Private Const UniconnectMessageQueueMachineNameKey As String = "MessageQueueMachineName"
    Private Const UniconnectMessageQueueNameKey As String = "MessageQueueName"
    ''' <summary>
    ''' Field order is guid, file name, parser, connection, source folder, time zone value, time
    ''' zone database. ProcessFileFromQueue reads the fields by these exact indexes, so a field
    ''' containing the separator shifts every later field.
    ''' </summary>
    Private Const UniconnectQueuedMessageNamePattern As String = "{0}<_@_>{1}<_@_>{2}<_@_>{3}<_@_>{4}<_@_>{5}<_@_>{6}"
    Private Const MessageNameContentSeparator As String = "<_@_>"
    ''' <summary>
    ''' Compared with the per-GUID count in RetryList.
    ''' </summary>
    Private Const MaxCountOfRetryAttempts As Integer = 10

    Protected Shared ReadOnly TaskFactory As TaskFactory = ConcurrentTaskFactory.GetTaskFactory
    Protected Shared ReadOnly Logger As ILog = LogManager.GetLogger(GetType(UniconnectServiceBase))

    ''' <summary>
    ''' Shared so that retry counts survive across the per-call instances and the worker tasks,
    ''' which update it at the same time. It is keyed by the message GUID.
    ''' </summary>
    Private Shared ReadOnly RetryList As New ConcurrentDictionary(Of String, Integer)()

    ''' <summary>
    ''' Chosen once in the constructor and used both by the upload and by the worker task started
    ''' from this instance.
    ''' </summary>
    Private ReadOnly _mUniconnectMessageQueue As MessageQueue

    ''' <summary>
    ''' Used only by this instance's worker and closed when that worker's loop ends.
    ''' </summary>
    Private mUnilinkService As UnilinkServiceNetTcpClient

    Shared Sub New()
        LoggingInitializer.Poke()
    End Sub

    Friend Sub New()
        Try
            ' Takes the first private queue on the configured machine whose name contains the
            ' configured chunk, ignoring case. If no queue matches, the field is Nothing.
            _mUniconnectMessageQueue = (From queue As MessageQueue In
                                           MessageQueue.GetPrivateQueuesByMachine(UniconnectMessageQueueMachineName)
                                        Where queue.QueueName.ToLower().Contains(UniconnectMessageQueueNameChunk.ToLower())).FirstOrDefault()
            mUnilinkService = New UnilinkServiceNetTcpClient()
        Catch ex As Exception
            Logger.Fatal("An error occurred while initializing the uniconnect service base (Queue manager and Unilink client).", ex)
            ' Rethrowing makes construction fail, so the call never runs with a half-initialised
            ' instance.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the uniconnect's message queue machine name, as defined into app.config file
    ''' </summary>
    Protected ReadOnly Property UniconnectMessageQueueMachineName As String
        Get
            Return ConfigurationManager.AppSettings(UniconnectMessageQueueMachineNameKey)
        End Get
    End Property

    ''' <summary>
    ''' Returns the uniconnect's message queue name chunk, as defined into app.config file
    ''' </summary>
    Protected ReadOnly Property UniconnectMessageQueueNameChunk As String
        Get
            Return ConfigurationManager.AppSettings(UniconnectMessageQueueNameKey)
        End Get
    End Property

    ''' <summary>
    ''' Sends the file as one transactional message. On failure it aborts, logs and throws
    ''' UniconnectUploadException, so no worker is started for a file that was not queued.
    ''' </summary>
    Protected Sub ProcessUploadedBytes(aFileProcessParameters As FileProcessParametersInternal)

        Dim transaction As New MessageQueueTransaction()
        Try
            ' The data are prepared to be queued
            Dim fileContents As Byte() = aFileProcessParameters.Data
            Dim message As New Message()
            message.BodyStream.Write(fileContents, 0, fileContents.Length)
            message.BodyType = 8209
            ' Pushing into the queue
            transaction.Begin()
            ' The GUID makes each label unique and later serves as the RetryList key for this
            ' message.
            Dim messageGuid As String = Guid.NewGuid().ToString()
            Dim messageName As String = String.Format(UniconnectQueuedMessageNamePattern, messageGuid,
                                                     aFileProcessParameters.FileName,
                                                     aFileProcessParameters.ParserName,
                                                     aFileProcessParameters.ConnectionName,
                                                     aFileProcessParameters.SourceFolderPath,
                                                     aFileProcessParameters.TimeZoneId.Value,
                                                     aFileProcessParameters.TimeZoneId.Database)
            ' Because the send is part of the transaction, receivers see the message only after
            ' Commit.
            _mUniconnectMessageQueue.Send(message, messageName, transaction)
            transaction.Commit()
        Catch ex As Exception
            transaction.Abort()
            ' Logs the text between the first and second '<' of FileName; for example "a<b<c" logs
            ' "b".
            Dim filename As String = aFileProcessParameters.FileName.Split(New Char() {"<"c}).ElementAt(1)
            Dim msg As String = String.Format("An exception has been thrown while queuing file {0}. The file was not queued", filename)
            Logger.Error(msg, ex)
            Throw New UniconnectUploadException(msg, ex) With {.FileName = filename}
        End Try

        Logger.InfoFormat("The file {0} pushed into the queue", aFileProcessParameters.FileName)
        ' A worker is scheduled after every successful upload, even if another is still running.
        ' Concurrent workers receive in separate transactions, so a message is held by only one of
        ' them at a time.
        StartUniconnectProcessorThread()
    End Sub

    Private Sub StartUniconnectProcessorThread()
        Try
            Logger.Debug("Scheduling a file processor job to be started.")
            ' A scheduling failure is only logged. The committed message stays queued until a
            ' later upload starts a worker.
            TaskFactory.StartNew(AddressOf ProcessFileFromQueue)
            Logger.Debug("File processor job scheduled.")
        Catch ex As Exception
            Logger.Error("Unexpected error occurred while trying to start a worker thread for procesing uniconnect files.",
                         ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loops over messages with one transaction each. A message is committed (removed) on success,
    ''' on an empty result, on a parser error, on a missing parser or on a failed Unilink call. A
    ''' receive time-out aborts and ends the loop. Any other exception goes to the retry handling
    ''' below.
    ''' </summary>
    Private Sub ProcessFileFromQueue()
        Logger.Debug("File processor job started.")
        Dim keepReceivingMessages As Boolean = True
        Dim messageKey As String = String.Empty
        Dim fileName As String = String.Empty
        While (keepReceivingMessages)
            Dim transaction As New MessageQueueTransaction()
            Try
                Logger.Debug("Trying to retrieve a message from the queue.")
                transaction.Begin()

                ' Waits up to five seconds. If nothing arrives, Receive throws
                ' MessageQueueException, and the handler for it is what normally ends the loop.
                Dim message As Message = _mUniconnectMessageQueue.Receive(New TimeSpan(0, 0, Seconds:=5), transaction)
                ' Cleared on each pass so the general handler can tell whether this pass got as
                ' far as reading the label.
                messageKey = String.Empty
                fileName = String.Empty

                If message IsNot Nothing Then
                    keepReceivingMessages = True
                    Logger.Debug("Message retrieved from the queue.")

                    message.Formatter = New BinaryMessageFormatter()
                    Dim countInt As Integer = CInt(message.BodyStream.Length)
                    Dim buffer() As Byte = New Byte(countInt - 1) {}
                    message.BodyStream.Read(buffer, 0, countInt)
                    Dim separator As String() = {MessageNameContentSeparator}
                    ' A label "g<_@_>f<_@_>P<_@_>C<_@_>dir<_@_>id<_@_>db" gives key g, file f,
                    ' parser P, connection C, folder dir, zone id and database text db.
                    Dim messageKeyData As String() = message.Label.Split(separator, StringSplitOptions.None)
                    messageKey = messageKeyData.ElementAt(0)
                    fileName = messageKeyData.ElementAt(1)
                    Dim parserName = messageKeyData.ElementAt(2)
                    Dim connectionName = messageKeyData.ElementAt(3)
                    Dim sourceFolderPath = messageKeyData.ElementAt(4)
                    Dim timeZoneIdValue = messageKeyData.ElementAt(5)
                    Dim timeZoneIdDatabase As TimeZoneDatabase
                    ' If the text does not parse, the enum keeps its default value and processing
                    ' continues with it.
                    [Enum].TryParse(messageKeyData.ElementAt(6), timeZoneIdDatabase)
                    Dim timeZoneId As New TimeZoneId(timeZoneIdValue, timeZoneIdDatabase)
                    Logger.DebugFormat("Message details: <{0}>,  <{1}>,  <{2}>,  <{3}>,  <{4}>, <{5}>. <{6}>",
                                       fileName, connectionName, sourceFolderPath, parserName,
                                       messageKey, timeZoneIdValue, timeZoneIdDatabase.GetDescription())

                    Logger.Debug("Generating unilink content.")
                    ' Parser failures arrive as UniconnectParserException or
                    ' UniconnectParserNotFoundException. A DbUpdateConcurrencyException from the
                    ' text parser arrives unwrapped and is handled by the retry branch.
                    Dim unilinkFileContent As String = GetUnilinkFileContent(buffer, connectionName, parserName,
                                                                             fileName, sourceFolderPath,
                                                                             timeZoneId)

                    Logger.Debug("Sending unilink content.")
                    PassFileContentToUnilink(unilinkFileContent, fileName)
                Else
                    Logger.Debug("No message found in the queue.")
                    keepReceivingMessages = False
                End If
                ' Also reached when the generated content was empty and nothing was sent, so such
                ' a message is removed too.
                transaction.Commit()
                Logger.Debug("Queue transaction commited.")
            Catch ex As UniconnectParserException
                ' This handler and the next two commit, so the message is removed without any
                ' retry.
                transaction.Commit()
                Logger.Error("The custom parser threw an exception while processing file. The file has been removed from the queue, therefore the system will NOT reprocess it.", ex)
            Catch ex As UniconnectParserNotFoundException
                transaction.Commit()
                Logger.Error("Desired uniconnect parser not found. The file has been removed from the queue, therefore the system will NOT reprocess it.", ex)
            Catch ex As UniconnectCallingUnilinkException
                transaction.Commit()
                Logger.Error("Unexpected error occured while trying to upload unilink content to unilink service. The file has been removed from the queue, therefore the system will NOT reprocess it.", ex)
            Catch ex As MessageQueueException
                ' Nothing was received, so aborting returns nothing to the queue. The worker
                ' stops, and a later upload starts a new one.
                keepReceivingMessages = False
                transaction.Abort()
                Logger.Debug("No message found in the queue (time-out).")
            Catch ex As Exception
                ' messageKey is empty when the failure happened before the label was read.
                ' Otherwise the first failure records 0 and each later failure adds 1. The message is
                ' committed and dropped on the 11th failure, when the count reaches
                ' MaxCountOfRetryAttempts (10).
                If String.IsNullOrWhiteSpace(messageKey) Then
                    transaction.Commit()
                    Logger.Fatal("Unexpected error occured in uniconnect service.", ex)
                ElseIf RetryList.ContainsKey(messageKey) Then
                    RetryList(messageKey) += 1
                    If RetryList(messageKey) >= MaxCountOfRetryAttempts Then
                        transaction.Commit()
                        Logger.Fatal($"Unexpected exception occurred while processing file. Max count of retry attempts have been reached for file <{fileName}>.",
                                     ex)
                    Else
                        transaction.Abort()
                        Logger.Error($"Unexpected exception occurred while processing file <{fileName}>. The message will not be removed from the queue, therefore another attempt to reprocess it will be made.",
                                     ex)
                    End If
                Else
                    RetryList(messageKey) = 0
                    transaction.Abort()
                    Logger.Error($"Unexpected exception occurred while processing file <{fileName}>. The message will not be removed from the queue, therefore another attempt to reprocess it will be made.",
                                     ex)
                End If
            End Try
        End While
        Logger.Debug("File processor job ended.")
        ' The job is the only user of this instance's Unilink client, so the client is closed with it.
        Try
            ' Close can throw on a faulted channel. Abort then releases it without the closing
            ' exchange.
            mUnilinkService.Close()
        Catch ex As Exception
            mUnilinkService.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the business factory for the connection and time zone, then tries the byte-based
    ''' parser before the text-based one. If neither is found, it throws
    ''' UniconnectParserNotFoundException. The parser's data changes are saved before its content is
    ''' returned. Using disposes the factory on every exit, including a throw.
    ''' </summary>
    Private Function GetUnilinkFileContent(aFileContent As Byte(), aConnectionName As String, aParserName As String, aFileName As String, aSourceFolderPath As String, aTimeZoneId As TimeZoneId) As String
        Using businessObjectFactory As IEventAwareObjectFactory = ServiceLocator.Instance().GetObjectFactory(aConnectionName, aTimeZoneId)

            Dim customFunctionResolver As ICustomFunctionResolver = businessObjectFactory.CustomFunctionResolver
            Dim parserEncoded As ICustomUniconnectFileParserEncoded = customFunctionResolver.GetCustomFunction(Of ICustomUniconnectFileParserEncoded)(aParserName)
            If parserEncoded IsNot Nothing Then
                Logger.DebugFormat("Custom function of type <{0}> and name <{1}> has been found.", GetType(ICustomUniconnectFileParserEncoded).Name, aParserName)
                Dim unilinkFileContent As String
                Try
                    ' Any failure here, including a failed SaveChanges, is wrapped in
                    ' UniconnectParserException, so the worker drops the message.
                    unilinkFileContent = parserEncoded.Execute(aFileContent, aConnectionName, aFileName, aSourceFolderPath)
                    businessObjectFactory.SaveChanges(String.Format("Changes performed by uniconnect parser <{0}>.", aParserName), True)
                Catch ex As Exception
                    Dim msg As String = String.Format("Custom function invocation <{0}> of type <{1}> failed!", aParserName, GetType(ICustomUniconnectFileParserEncoded).Name)
                    Logger.Error(msg, ex)
                    Throw New UniconnectParserException(msg, ex)
                End Try
                Return unilinkFileContent
            End If

            Dim parserDecoded As ICustomUniconnectFileParser = customFunctionResolver.GetCustomFunction(Of ICustomUniconnectFileParser)(aParserName)
            If parserDecoded IsNot Nothing Then
                Logger.DebugFormat("Custom function of type <{0}> and name <{1}> has been found.", GetType(ICustomUniconnectFileParser).Name, aParserName)
                Dim unilinkFileContent As String
                Try
                    ' The text parser gets a string decoded from EncodingDetector's UTF-8 output,
                    ' not from the raw bytes.
                    Dim fileContent As String = Encoding.UTF8.GetString(EncodingDetector.GetContentAsUTF8(aFileContent))
                    unilinkFileContent = parserDecoded.Execute(fileContent, aConnectionName, aFileName, aSourceFolderPath)
                    businessObjectFactory.SaveChanges(String.Format("Changes performed by uniconnect parser <{0}>.", aParserName), True)

                Catch ex As DbUpdateConcurrencyException
                    Dim message As String = String.Format("Changes performed by Uniconnect parser <{0}> failed. Message queued to be reprocessed.", aParserName)
                    Logger.Warn(message)
                    ' Rethrown unwrapped so the worker's retry branch aborts and requeues the
                    ' message. In the byte-based branch the same exception would be wrapped and
                    ' the message dropped.
                    Throw ex
                Catch ex As Exception
                    Dim msg As String = String.Format("Custom function invocation <{0}> of type <{1}> failed!", aParserName, GetType(ICustomUniconnectFileParser).Name)
                    Logger.Error(msg, ex)
                    Throw New UniconnectParserException(msg, ex)
                End Try
                Return unilinkFileContent
            End If

            Dim notFoundMsg As String = String.Format("There is no Uniconnect parser with the given name <{0}>", aParserName)
            Logger.Fatal(notFoundMsg)
            ' Reports ICustomUniconnectFileParser as the type, although both parser types were
            ' searched.
            Throw New UniconnectParserNotFoundException(aParserName, GetType(ICustomUniconnectFileParser))
        End Using
    End Function

    ''' <summary>
    ''' Content that is Nothing or empty is skipped with only a warning, and the caller still
    ''' commits the message.
    ''' </summary>
    Private Sub PassFileContentToUnilink(aUnilinkFileContent As String, aFilename As String)
        If Not String.IsNullOrEmpty(aUnilinkFileContent) Then
            Try
                ' The Boolean result is ignored; only an exception counts as failure.
                mUnilinkService.ProcessFile(Encoding.UTF8.GetBytes(aUnilinkFileContent), aFilename)
            Catch ex As Exception
                Logger.Error("Unexpected error occured while trying to upload unilink content to the Unilink service.",
                             ex)

                ' Wrapping in this type makes the worker commit the message, so the Unilink call
                ' is not retried.
                Throw New UniconnectCallingUnilinkException("Unexpected error occured while trying to upload unilink content to the Unilink service.",
                                                            ex)
            End Try
        Else
            Logger.Warn("The generated Unilink file is empty, it won't be sent to the Unilink service.")
        End If
    End Sub
End Class
