' Wraps a private MSMQ queue, found through configuration, that carries JSON integration requests
' to background workers. InsertInQueue sends a string message in a transaction, using the given
' message ID as its label, and then schedules ProcessMessageFromQueue on the shared task factory.
' Each worker receives one message per transaction. It deserializes the message as an
' IntegrationObject, invokes its custom function through an object factory from ServiceLocator,
' and saves the changes, looping until a receive times out. A failed message goes back to the
' queue when its transaction is aborted, and the shared RetryList, keyed by message label, decides
' when it is removed instead.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Messaging
Imports PostSharp.Patterns.Diagnostics
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Model
Imports RnD.Common.TimeZone
Imports RnD.Common.Utilities
Imports RnD.CustomFunctionTypes
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Configuration
Imports Newtonsoft.Json
Imports LorriVio.Logger

Public Class UniconnectQueue

#Region "Private Consts"

    ''' <summary>
    ''' Name of the appSettings entry holding the machine whose private queues the constructor
    ''' searches.
    ''' </summary>
    Private Const UniconnectMessageQueueMachineNameKey As String = "MessageQueueMachineName"

    ''' <summary>
    ''' Limit compared against the per-label failure count kept in RetryList.
    ''' </summary>
    Private Const MaxCountOfRetryAttempts As Integer = 3

#End Region
    Protected Shared ReadOnly Logger As ILog = LogManager.GetLogger(GetType(UniconnectQueue))

    ''' <summary>
    ''' Shared by all instances, so processor tasks from every queue run on the same factory.
    ''' </summary>
    Protected Shared ReadOnly TaskFactory As TaskFactory = ConcurrentTaskFactory.GetTaskFactory()

    ''' <summary>
    ''' Retry list to keep a reference of how many times a message has been retried.
    ''' </summary>
    Private Shared ReadOnly RetryList As New ConcurrentDictionary(Of String, Integer)

    Private ReadOnly _mUniconnectMessageQueue As MessageQueue
    Private ReadOnly DefaultTimeZoneId As TimeZoneId

    ''' <summary>
    ''' Key of the appSettings entry whose value is matched against queue names; it is set only for
    ''' QueueType.IntegrationCallQueue.
    ''' </summary>
    Private ReadOnly UniconnectMessageQueueNameKey As String

    Private ReadOnly _mQueueType As QueueType

    Protected ReadOnly Property UniconnectMessageQueueMachineName As String
        Get
            Return ConfigurationManager.AppSettings(UniconnectMessageQueueMachineNameKey)
        End Get
    End Property


    Public Sub New(ByVal aQueueType As QueueType)

        Try
            _mQueueType = aQueueType

            If _mQueueType = QueueType.IntegrationCallQueue Then

                UniconnectMessageQueueNameKey = "IntegrationCallQueue"

            End If

            ' Takes the first private queue on the configured machine whose name contains the
            ' configured queue name, ignoring case; if none matches, the formatter assignment
            ' below fails, and the catch logs the error as fatal and rethrows, so no instance is
            ' created.
            _mUniconnectMessageQueue = MessageQueue.GetPrivateQueuesByMachine(UniconnectMessageQueueMachineName) _
                                                  .FirstOrDefault(
                                                      Function(x)
                                                          Return (x.QueueName.ToLower().Contains(ConfigurationManager.AppSettings(UniconnectMessageQueueNameKey).ToLower()))
                                                      End Function
                                                  )
            ' Bodies are serialized as strings, which lets the processor read the JSON back with
            ' Body.ToString.
            _mUniconnectMessageQueue.Formatter = New XmlMessageFormatter(New Type() {GetType(String)})

        Catch ex As Exception
            Logger.Fatal("An error occurred while initializing the uniconnect queue base.", ex)
            Throw
        End Try


    End Sub

    Public Function InsertInQueue(ByVal aJsonString As String, ByVal aMessageID As String) As Boolean
        ' The message becomes visible to receivers only after Commit; on any failure, Abort
        ' discards it and False is returned.
        Dim msgTransaction = New MessageQueueTransaction()

        Try
            Dim lMessage = New Message() With {.UseDeadLetterQueue = True}
            msgTransaction.Begin()
            lMessage.Body = aJsonString

            ' The message ID becomes the message label, which the processor later uses as the
            ' RetryList key.
            _mUniconnectMessageQueue.Send(lMessage, aMessageID, msgTransaction)
            msgTransaction.Commit()

            Logger.InfoFormat("The information from the Operation {0} was pushed into the queue", aJsonString)
            ' Every successful insert schedules its own processor task, so several tasks may drain
            ' the queue at once; each receive runs in its own transaction, so a message goes to
            ' one task at a time.
            StartUniconnectProcessorThread()
            Return True
        Catch ex As Exception
            msgTransaction.Abort()
            Dim lMsg As String = String.Format("An exception has been thrown while queuing the Operation {0} message. The message was not queued", aJsonString)
            Logger.Error(lMsg, ex)
            Return False
        End Try

    End Function

    <Log>
    Private Sub StartUniconnectProcessorThread()
        Try
            Logger.Debug("Scheduling a file processor job to be started.")
            ' The task is not awaited, and a scheduling error is only logged, so InsertInQueue
            ' still returns True.
            TaskFactory.StartNew(Sub() ProcessMessageFromQueue())
            Logger.Debug("File processor job scheduled.")
        Catch ex As Exception
            Logger.Error("Unexpected error occurred while trying to start a worker thread for procesing uniconnect files.", ex)

        End Try

    End Sub

    <Log>
    Private Sub ProcessMessageFromQueue()
        Logger.Debug("Message processor job started.")
        Dim lHasMoreMessages As Boolean = True
        Dim lMessageLabel As String = String.Empty


        ' Handles one message per transaction until a receive finds the queue empty.
        While lHasMoreMessages
            Dim lMessageTransaction As New MessageQueueTransaction()

            Try
                Logger.Debug("Trying to retrieve a message from the queue.")
                lMessageTransaction.Begin()

                ' Waits up to five seconds; when nothing arrives, Receive throws
                ' MessageQueueException, which ends the loop in the handler below.
                Dim lMsg = _mUniconnectMessageQueue.Receive(New TimeSpan(0, 0, 0, 5), lMessageTransaction)
                ' Cleared before each message so the generic handler can tell a failure with no
                ' label from one tied to a specific message.
                lMessageLabel = String.Empty

                If lMsg IsNot Nothing Then
                    lHasMoreMessages = True
                    Logger.Debug("Message retrieved from the queue.")
                    lMessageLabel = lMsg.Label

                    Logger.Debug("Sending message content.")

                    If _mQueueType = QueueType.IntegrationCallQueue Then

                        ' The body holds JSON for an IntegrationObject; its DatabaseName selects
                        ' the connection for the object factory.
                        Dim lObject As IntegrationObject = JsonConvert.DeserializeObject(Of IntegrationObject)(lMsg.Body.ToString)

                        ' The factory is disposed at the end of the block, whether the invocation
                        ' succeeds or throws.
                        Using lTransientObjectFactory As IEventAwareObjectFactory = ServiceLocator.Instance().GetObjectFactory(lObject.DatabaseName, Me.GetDefaultTimeZoneIfNeeded(Nothing))
                            lTransientObjectFactory.Integration.InvokeCustomFunction(lObject)
                            Try
                                ' A failed save is logged and rethrown with the custom function
                                ' name, reaching the generic handler that chooses between retry
                                ' and removal.
                                lTransientObjectFactory.SaveChanges($"Changes performed by uniconnect integration <{lObject.CustomFunctionName}>.", True)
                            Catch ex As Exception
                                Dim lMessage As String = $"Custom function invocation <{lObject.CustomFunctionName}> of type <{GetType(ICustomUniconnectFileParser).Name}> failed!"
                                Logger.[Error](lMessage, ex)
                                Throw New Exception(lMessage, ex)
                            End Try
                        End Using


                    End If


                Else
                    Logger.Debug("No message found in the queue.")
                    lHasMoreMessages = False
                End If

                ' Committing removes the received message from the queue for good.
                lMessageTransaction.Commit()
                Logger.Debug("Queue transaction commited.")
            Catch ex As MessageQueueException
                ' There is no item currently in the queue
                lHasMoreMessages = False
                lMessageTransaction.Abort()
                Logger.Debug("No message found in the queue (time-out).")

            Catch ex As Exception
                ' Without a label there is no key to count retries under, so the transaction is
                ' committed and the failure is logged as fatal.
                If String.IsNullOrWhiteSpace(lMessageLabel) Then
                    lMessageTransaction.Commit()
                    Logger.Fatal("Unexpected error occured in uniconnect service.", ex)
                ElseIf RetryList.ContainsKey(lMessageLabel) Then
                    RetryList(lMessageLabel) += 1

                    ' Example: a message that always fails stores 0, then 1, then 2 on its first
                    ' three failures, each aborted; the fourth failure raises the count to 3, and
                    ' the commit drops the message.
                    If RetryList(lMessageLabel) >= MaxCountOfRetryAttempts Then
                        lMessageTransaction.Commit()
                        Logger.Fatal($"Unexpected exception occurred while processing file. Max count of retry attempts have been reached for message <{lMessageLabel}>.", ex)
                    Else
                        ' Aborting returns the message to the queue, where a later iteration can
                        ' receive it again.
                        lMessageTransaction.Abort()
                        Logger.[Error]($"Unexpected exception occurred while processing message <{lMessageLabel}>. The message will not be removed from the queue, therefore another attempt to reprocess it will be made.", ex)
                    End If
                Else
                    ' The first failure of this label starts its count at 0 rather than 1.
                    RetryList(lMessageLabel) = 0
                    lMessageTransaction.Abort()
                    Logger.[Error]($"Unexpected exception occurred while processing message <{lMessageLabel}>. The message will not be removed from the queue, therefore another attempt to reprocess it will be made.", ex)
                End If

            End Try
        End While

        Logger.Debug("Message processor job ended.")
    End Sub

    ''' <summary>
    ''' If the client TimeZoneId is Nothing then the function returns the default TimeZoneId.
    ''' </summary>
    ''' <param name="aTimeZoneId"></param>
    ''' <returns></returns>
    <Log>
    Private Function GetDefaultTimeZoneIfNeeded(aTimeZoneId As TimeZoneId) As TimeZoneId
        Return If(aTimeZoneId, Me.DefaultTimeZoneId)
    End Function


End Class
