Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.TimeZone
Imports RnD.Common.Utilities
Imports RnD.Common.Enums
Imports Ninject
Imports Ninject.Extensions.Xml
Imports Ninject.Parameters

''' <summary>
''' It acts as a service locator to resolve services using Ninject as an underlying service locator 
''' framework.
''' </summary>
''' <remarks>Implements the Singleton design pattern. Service locator class so that the references
''' to all service locator classes are replaced by references to this one.</remarks>
Friend Class ServiceLocator
    Private Shared _sInstance As ServiceLocator
    Private ReadOnly _mKernel As IKernel
    Private Shared ReadOnly SSyncRoot As New Object

    ''' <summary>
    ''' LoadExtensions is off, so Ninject does not scan for extensions. The XML module therefore
    ''' has to be passed in explicitly for Load to read the configuration file.
    ''' </summary>
    Private Sub New()
        Dim lKernelNinjectSettings = New NinjectSettings With {
            .LoadExtensions = False
        }
        _mKernel = New StandardKernel(lKernelNinjectSettings, New XmlExtensionModule)
        ' This is a relative path, so it is resolved against the process working directory,
        ' not the assembly folder.
        _mKernel.Load("IoC Support/serviceLocatorConfiguration.xml")
    End Sub

    Public Shared Function Instance() As ServiceLocator
        ' Double-checked locking: the outer test skips the lock once an instance exists, and
        ' the inner test stops two threads that both passed the first check from each building
        ' a kernel.
        If _sInstance Is Nothing Then
            SyncLock SSyncRoot
                If _sInstance Is Nothing Then
                    _sInstance = New ServiceLocator()
                End If
            End SyncLock
        End If
        Return _sInstance
    End Function


    ''' <summary>
    ''' Gets the <see cref="IEventAwareObjectFactory"/> for the <see cref="DatabaseAccessMode.Immediate"/> mode.
    ''' </summary>
    ''' <param name="aConnectionName">Connection name.</param>
    ''' <param name="aTimeZoneId">The <see cref="TimeZoneId"/> of the client.</param>
    ''' <returns>The ObjectFactory associated to the Immediate mode.</returns>
    Friend Function GetObjectFactory(aConnectionName As String, aTimeZoneId As TimeZoneId) As IEventAwareObjectFactory

        ' The argument names must match the constructor parameter names of the bound
        ' implementation exactly. Otherwise Ninject cannot supply them. Access mode is always
        ' Immediate.
        Return _mKernel.[Get](Of IEventAwareObjectFactory)(New ConstructorArgument("aConnectionName", aConnectionName),
                                                          New ConstructorArgument("aDataBaseAccessMode", DatabaseAccessMode.Immediate),
                                                          New ConstructorArgument("aTimeZoneId", aTimeZoneId))
    End Function

End Class
