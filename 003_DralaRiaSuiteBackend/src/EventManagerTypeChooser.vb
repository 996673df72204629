Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common

Namespace Global.RnDSuiteBackend
''' <summary>
''' This is structure used to decide which type of event manager we should use as input parameter for create objects
''' UoW/Factory because we do not have information about object which should be created. On front end we provide task but as paramter 
''' we often use enum ScCreatePg
''' </summary>
''' <remarks>Consider removing this from EventManager...it is too agile for code.</remarks>
Public Class EventManagerTypeChooser
    Private ReadOnly mSession As ISession
    Public Sub New(aSession As ISession)
        mSession = aSession
    End Sub

    ''' <summary>
    ''' Returns StudyEventManager whenever a study has to be created with the new sample, and
    ''' SampleEventManager otherwise.
    ''' </summary>
    Public Function Analyze(aNewSample As SampleFullDTO) As Enums.EventManagerType
        ' The task preference is consulted only when the session has a task with both Task and
        ' TaskType filled in.
        If ((mSession.Task IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(mSession.Task.Task)) AndAlso (Not String.IsNullOrEmpty(mSession.Task.TaskType))) Then

            Dim scCreatePgs = mSession.User.Preferences.GetValue("scCreatePg",
                                                         mSession.Task.TaskType,
                                                         mSession.Task.Task)

            ' First throws when the preferences hold no "scCreatePg" entry.
            Dim str = scCreatePgs.First(Function(x) x.Key = "scCreatePg").Value
            Dim value As Enums.ScCreatePg = Enums.EnumConverter.ConvertScCreatePg(str)
            ' RC and TV fall through to the sample checks below. Any other setting forces a study.
            Select Case value
                Case Enums.ScCreatePg.RC, Enums.ScCreatePg.TV
                Case Else
                    Return Enums.EventManagerType.StudyEventManager
            End Select
        End If

        ' Any parameter group on the sample means a study is needed.
        If aNewSample.ParameterGroups.Any Then
            Return Enums.EventManagerType.StudyEventManager
        Else
            ' A mandatory info field with a null or empty value, on any info card, also forces the
            ' study path.
            Dim anyMandatoryInfoFieldWithoutValue = aNewSample.InfoCards.SelectMany(Function(infoCard) infoCard.InfoFields, Function(aInfocard, infoField) infoField).Where(Function(aInfoField) aInfoField.IsMandatory = Enums.ThreeState.Yes).Any(Function(aInfoField As InfoFieldFullDTO) String.IsNullOrEmpty(aInfoField.InfoFieldValue))
            If anyMandatoryInfoFieldWithoutValue Then
                ' return this enum just to force EventManager to go to Studies to add new Study 
                Return Enums.EventManagerType.StudyEventManager
            Else
                Return Enums.EventManagerType.SampleEventManager
            End If
        End If
    End Function

End Class
End Namespace
