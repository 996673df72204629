Imports DralaRiaSuiteBackend
Imports Ninject
Imports Ninject.Modules
Imports Ninject.Parameters
Imports Ninject.Extensions.Xml
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.TimeZone

Namespace Global.RnDSuiteBackend.ServiceLocator
''' <summary>
''' A lazily built singleton holding one Ninject kernel whose bindings come from an XML file;
''' GetFactory resolves unit-of-work factories from that kernel with per-call constructor arguments.
''' </summary>
Public Class ServiceLocator
    Private Shared sInstance As ServiceLocator = Nothing
    Private Shared ReadOnly sSyncRoot As New Object

    Private ReadOnly mKernel As IKernel

    Private Sub New()
        Dim lKernelSettings As New NinjectSettings()
        ' Extension auto-loading is off, so the XML module passed in explicitly is the only
        ' extension loaded; that module is what lets the kernel read the bindings file.
        lKernelSettings.LoadExtensions = False
        mKernel = New StandardKernel(lKernelSettings, New INinjectModule() {New XmlExtensionModule()})
        ' If this load fails, the constructor throws and sInstance stays Nothing, so the next
        ' Instance call tries again.
        mKernel.Load("IoC Support/serviceLocatorConfiguration.xml")
    End Sub

    Public Shared Function Instance() As ServiceLocator
        ' The outer check skips the lock once the instance exists. The inner check stops a second
        ' thread that was waiting on the lock from building another kernel.
        If sInstance Is Nothing Then
            SyncLock sSyncRoot
                If sInstance Is Nothing Then
                    sInstance = New ServiceLocator()
                End If
            End SyncLock
        End If
        Return sInstance
    End Function

    Public Function GetFactory(aConnectionName As String, Optional aDatabaseAccessMode As DatabaseAccessMode = DatabaseAccessMode.Default, Optional aEventManagerType As EventManagerType = EventManagerType.NoEventManagement, Optional aTask As String = "", Optional aTaskType As String = "",
                               Optional aBrowserGuid As Guid = Nothing, Optional aUseDataLanguagePref As NullableBool = NullableBool.Null, Optional aDataLanguage As String = Nothing, Optional aUserAppLanguagePref As String = Nothing, Optional aClientTimeZoneId As TimeZoneId = Nothing, Optional aIsGsmSession As Boolean = False, Optional aSourceConnectionName As String = Nothing) As IEventAwareObjectFactory
        ' Each ConstructorArgument is matched by name to a constructor parameter of the bound
        ' implementation, so renaming a parameter on either side breaks resolution. The time zone
        ' goes in as aTimeZoneId, not aClientTimeZoneId.
        Return mKernel.Get(Of IEventAwareObjectFactory)(New ConstructorArgument("aConnectionName", aConnectionName), New ConstructorArgument("aDatabaseAccessMode", aDatabaseAccessMode), New ConstructorArgument("aEventManagerType", aEventManagerType),
                                                        New ConstructorArgument("aTask", aTask), New ConstructorArgument("aTaskType", aTaskType), New ConstructorArgument("aBrowserGuid", aBrowserGuid),
                                                        New ConstructorArgument("aUseDataLanguagePref", aUseDataLanguagePref), New ConstructorArgument("aDataLanguage", aDataLanguage),
                                                        New ConstructorArgument("aUserAppLanguagePref", aUserAppLanguagePref), New ConstructorArgument("aTimeZoneId", aClientTimeZoneId), New ConstructorArgument("aIsGsmSession", aIsGsmSession), New ConstructorArgument("aSourceConnectionName", aSourceConnectionName))
    End Function
End Class
End Namespace
