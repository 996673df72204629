' Stand-in for System.Messaging (MSMQ): each private queue is a folder under the MessageQueueRoot setting (relative to the working folder) and each message a file there; sends and receives take effect on Commit.
Imports System.Configuration
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization

Namespace System.Messaging
    Public Class MessageQueue
        Private ReadOnly mPath As String

        Private Sub New(aPath As String)
            mPath = aPath
        End Sub

        Public ReadOnly Property QueueName As String
            Get
                Return "private$\" & Path.GetFileName(mPath)
            End Get
        End Property

        Public Property Formatter As IMessageFormatter

        ''' <summary>
        ''' aMachineName is ignored here: every folder under the MessageQueueRoot setting counts as
        ''' a private queue, sorted by path, whereas System.Messaging asks the named machine's MSMQ
        ''' for its private queues.
        ''' </summary>
        Public Shared Function GetPrivateQueuesByMachine(aMachineName As String) As MessageQueue()
            Dim lRoot = Path.GetFullPath(ConfigurationManager.AppSettings("MessageQueueRoot"))
            Return Directory.GetDirectories(lRoot).OrderBy(Function(d) d).Select(Function(d) New MessageQueue(d)).ToArray()
        End Function

        Public Sub Send(aMessage As Message, aLabel As String, aTransaction As MessageQueueTransaction)
            If aMessage.Body IsNot Nothing Then
                aMessage.BodyStream = New MemoryStream()
                Formatter.Write(aMessage, aMessage.Body)
            End If
            Dim lFile = Path.Combine(mPath, $"{DateTime.UtcNow.Ticks:D19}-{Guid.NewGuid():N}.msg")
            Using lWriter As New BinaryWriter(File.Create(lFile & ".tx"))
                lWriter.Write(If(aLabel, ""))
                lWriter.Write(aMessage.BodyType)
                aMessage.BodyStream.Position = 0
                aMessage.BodyStream.CopyTo(lWriter.BaseStream)
            End Using
            aTransaction.Enlist(Sub() File.Move(lFile & ".tx", lFile), Sub() File.Delete(lFile & ".tx"))
        End Sub

        Private Shared ReadOnly TakeLock As New Object

        Public Function Receive(aTimeout As TimeSpan, aTransaction As MessageQueueTransaction) As Message
            Dim lEnd = DateTime.UtcNow + aTimeout
            Do
                For Each lFile In Directory.GetFiles(mPath).Where(Function(f) f.EndsWith(".msg")).OrderBy(Function(f) f)
                    Dim lTaken = lFile & "." & Guid.NewGuid().ToString("N")
                    ' One receiver at a time takes a message: Mono's File.Move alone did not keep two jobs from both taking it.
                    SyncLock TakeLock
                        If Not File.Exists(lFile) Then Continue For
                        Try
                            File.Move(lFile, lTaken)
                        Catch ex As IOException
                            Continue For
                        End Try
                    End SyncLock
                    aTransaction.Enlist(Sub() File.Delete(lTaken), Sub() File.Move(lTaken, lFile))
                    Using lReader As New BinaryReader(File.OpenRead(lTaken))
                        Dim lMessage As New Message With {.Label = lReader.ReadString(), .BodyType = lReader.ReadInt32(), .Formatter = Formatter}
                        lReader.BaseStream.CopyTo(lMessage.BodyStream)
                        lMessage.BodyStream.Position = 0
                        Return lMessage
                    End Using
                Next
                ' Only the message text marks the timeout here; System.Messaging's
                ' MessageQueueException also carries MessageQueueErrorCode.IOTimeout, which this
                ' class has no property for.
                If DateTime.UtcNow >= lEnd Then Throw New MessageQueueException("Timeout for the requested operation has expired.")
                Thread.Sleep(50)
            Loop
        End Function
    End Class

    Public Class Message
        Private mBody As Object
        Public Property BodyStream As Stream = New MemoryStream()
        Public Property BodyType As Integer
        Public Property Label As String
        ''' <summary>
        ''' Kept but never read in this stub, so no message ever goes to a dead-letter queue, as
        ''' MSMQ sends undeliverable messages when this is set.
        ''' </summary>
        Public Property UseDeadLetterQueue As Boolean
        Public Property Formatter As IMessageFormatter

        Public Property Body As Object
            Get
                If mBody Is Nothing AndAlso Formatter IsNot Nothing AndAlso BodyStream.Length > 0 Then
                    BodyStream.Position = 0
                    mBody = Formatter.Read(Me)
                End If
                Return mBody
            End Get
            Set(value As Object)
                mBody = value
            End Set
        End Property
    End Class

    Public Class MessageQueueTransaction
        Private ReadOnly mCommits As New List(Of Action)
        Private ReadOnly mAborts As New List(Of Action)

        Public Sub Begin()
            mCommits.Clear()
            mAborts.Clear()
        End Sub

        Friend Sub Enlist(aCommit As Action, aAbort As Action)
            mCommits.Add(aCommit)
            mAborts.Add(aAbort)
        End Sub

        Public Sub Commit()
            mCommits.ForEach(Sub(a) a())
            Begin()
        End Sub

        Public Sub Abort()
            mAborts.ForEach(Sub(a) a())
            Begin()
        End Sub
    End Class

    Public Class MessageQueueException
        Inherits Exception
        Public Sub New(aMessage As String)
            MyBase.New(aMessage)
        End Sub
    End Class

    Public Interface IMessageFormatter
        Function Read(aMessage As Message) As Object
        Sub Write(aMessage As Message, aObject As Object)
    End Interface

    Public Class XmlMessageFormatter
        Implements IMessageFormatter
        Private ReadOnly mTypes As Type()
        Public Sub New(aTargetTypes As Type())
            mTypes = aTargetTypes
        End Sub

        Public Function Read(aMessage As Message) As Object Implements IMessageFormatter.Read
            Using lReader = XmlReader.Create(aMessage.BodyStream)
                Return mTypes.Select(Function(t) New XmlSerializer(t)).First(Function(s) s.CanDeserialize(lReader)).Deserialize(lReader)
            End Using
        End Function

        Public Sub Write(aMessage As Message, aObject As Object) Implements IMessageFormatter.Write
            Dim lWriter = XmlWriter.Create(aMessage.BodyStream)
            Call New XmlSerializer(aObject.GetType()).Serialize(lWriter, aObject)
            lWriter.Flush()
        End Sub
    End Class

    Public Class BinaryMessageFormatter
        Implements IMessageFormatter
        Public Function Read(aMessage As Message) As Object Implements IMessageFormatter.Read
            Return New BinaryFormatter().Deserialize(aMessage.BodyStream)
        End Function

        Public Sub Write(aMessage As Message, aObject As Object) Implements IMessageFormatter.Write
            Call New BinaryFormatter().Serialize(aMessage.BodyStream, aObject)
        End Sub
    End Class
End Namespace
