' Accepts an integration object over WCF and puts it on the integration call queue as JSON instead
' of processing it directly. The caller learns only whether queuing succeeded: OK when the queue
' accepted the message, and NOK when it refused or something threw.
Imports System.Security.Permissions
Imports RnD.Common.Enums
Imports RnD.Common.Model
Imports RnD.Common.Attributes
Imports Newtonsoft.Json
Imports DralaRia.Uniconnect.Common
Imports LorriVio.Logger

Public Class UniconnectIntegrationService
    Implements IUniconnectIntegrationService

    Protected Shared ReadOnly Logger As ILog = LogManager.GetLogger(GetType(UniconnectIntegrationService))

    <CustomLogging()>
    Public Function Execute(aIntegrationObject As IntegrationObject) As IntegrationResponse Implements IUniconnectIntegrationService.Execute
        Dim lQueue As UniconnectQueue

        ' A new queue object is made on each call, so no queue state is kept between requests.
        lQueue = New UniconnectQueue(QueueType.IntegrationCallQueue)
        Try
            Dim lMessage As String
            Dim lResult As Boolean
            lMessage = JsonConvert.SerializeObject(aIntegrationObject)
            ' The JSON is the message, and the object's ID, as text, is passed alongside it.
            lResult = lQueue.InsertInQueue(lMessage, aIntegrationObject.ID.ToString())
            Logger.InfoFormat("The information from the Operation {0} is sent to the queue", aIntegrationObject.ID)
            If lResult Then
                Logger.InfoFormat("The information from the Operation {0} was queued successfully", aIntegrationObject.ID)

                Return IntegrationResponse.OK
            Else
                Logger.InfoFormat("The information from the Operation {0} was NOT queued.", aIntegrationObject.ID)

                Return IntegrationResponse.NOK
            End If
        Catch ex As Exception
            ' Exceptions are logged and turned into NOK, so serialization or queue errors come
            ' back as NOK instead of a fault.
            Dim lMessage As String
            lMessage = String.Format("An exception has been thrown while queuing the Operation {0} message. The message was NOT queued",
                                     aIntegrationObject.ID)
            Logger.Error(lMessage, ex)

            Return IntegrationResponse.NOK
        End Try
    End Function
End Class
