' Stand-in for the LIMS business layer's unit of work (object factory): stages writes and applies them to the in-memory store on SaveChanges.
Imports System.Configuration
Imports RnD.BusinessLayer.Interfaces.Authorize
Imports RnD.Common.Enums
Imports RnD.Common.TimeZone

Namespace RnD.BusinessLayer.Interfaces.Factory
    Public Interface IBusinessObjectFactory
        Inherits IDisposable
        ReadOnly Property IsDisposed As Boolean
        ReadOnly Property FactorySession As FactorySession
        ReadOnly Property User As SessionUser
        ReadOnly Property Authorization As Authorization
        ReadOnly Property TimeZoneId As TimeZoneId
        Function GetTranslatedException(aKey As String) As String
        Sub SaveChanges(Optional aComment As String = Nothing, Optional saveUnregistered As Boolean = False, Optional last As Boolean = True)
    End Interface

    Public Interface IEventAwareObjectFactory
        Inherits IBusinessObjectFactory
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Implements Interfaces.Factory.IEventAwareObjectFactory

        Public ReadOnly Store As DataStore
        Public ReadOnly Pending As New List(Of Action(Of DataStore))
        Private ReadOnly mSession As FactorySession
        Private ReadOnly mTimeZoneId As TimeZoneId
        Private mDisposed As Boolean
        Private Shared mLastTransaction As Long

        Public Sub New(aConnectionName As String, aDatabaseAccessMode As DatabaseAccessMode, aEventManagerType As EventManagerType, aTask As String, aTaskType As String, aBrowserGuid As Guid,
                       aUseDataLanguagePref As NullableBool, aDataLanguage As String, aUserAppLanguagePref As String, aTimeZoneId As TimeZoneId, aIsGsmSession As Boolean, aSourceConnectionName As String)
            Me.New(aConnectionName, aDatabaseAccessMode, aTimeZoneId)
            mSession.Task = New SessionTask With {.Task = aTask, .TaskType = aTaskType}
            mSession.UserAppLanguagePref = aUserAppLanguagePref
        End Sub

        Public Sub New(aConnectionName As String, aDataBaseAccessMode As DatabaseAccessMode, aTimeZoneId As TimeZoneId)
            Store = DataStore.For(aConnectionName)
            mTimeZoneId = aTimeZoneId
            mSession = New FactorySession With {.DatabaseName = aConnectionName, .TransactionId = Threading.Interlocked.Increment(mLastTransaction), .User = New SessionUser(Me, aConnectionName)}
        End Sub

        Public Sub Stage(aWrite As Action(Of DataStore))
            Pending.Add(aWrite)
        End Sub

        Public Function Table(Of T As Class)() As Table(Of T)
            Return New Table(Of T)(Me)
        End Function

        Private ReadOnly mEdited As New Dictionary(Of Tuple(Of Type, Object), Object)

        ' The object under that key as this unit of work changes it: read once by aRead, stored on SaveChanges.
        Private Function Edited(Of T As Class)(aKey As Object, aRead As Func(Of T)) As T
            Dim lKey = Tuple.Create(GetType(T), aKey)
            Dim lItem As Object = Nothing
            If Not mEdited.TryGetValue(lKey, lItem) Then
                lItem = aRead()
                Table(Of T)().Save(CType(lItem, T))
                mEdited(lKey) = lItem
            End If
            Return CType(lItem, T)
        End Function

        Public ReadOnly Property IsDisposed As Boolean Implements Interfaces.Factory.IBusinessObjectFactory.IsDisposed
            Get
                Return mDisposed
            End Get
        End Property

        Public ReadOnly Property FactorySession As FactorySession Implements Interfaces.Factory.IBusinessObjectFactory.FactorySession
            Get
                Return mSession
            End Get
        End Property

        Public ReadOnly Property User As SessionUser Implements Interfaces.Factory.IBusinessObjectFactory.User
            Get
                Return mSession.User
            End Get
        End Property

        Public ReadOnly Property Authorization As Authorization Implements Interfaces.Factory.IBusinessObjectFactory.Authorization
            Get
                Return New Authorization(Me)
            End Get
        End Property

        Public ReadOnly Property TimeZoneId As TimeZoneId Implements Interfaces.Factory.IBusinessObjectFactory.TimeZoneId
            Get
                Return mTimeZoneId
            End Get
        End Property

        ''' Texts come from the TranslatedExceptions table of the store, else the key itself.
        Public Function GetTranslatedException(aKey As String) As String Implements Interfaces.Factory.IBusinessObjectFactory.GetTranslatedException
            Return If(Table(Of TranslatedText)().Find(aKey)?.Text, aKey)
        End Function

        Public Sub SaveChanges(Optional aComment As String = Nothing, Optional saveUnregistered As Boolean = False, Optional last As Boolean = True) Implements Interfaces.Factory.IBusinessObjectFactory.SaveChanges
            If mDisposed Then Throw New ObjectDisposedException(NameOf(ObjectFactory))
            SyncLock Store.SyncRoot
                Pending.ForEach(Sub(w) w(Store))
            End SyncLock
            Pending.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Pending.Clear()
            mDisposed = True
        End Sub
    End Class

    Public Class TranslatedText
        Public Property Id As String
        Public Property Text As String
    End Class

    Public Class SessionTask
        Public Property Task As String
        Public Property TaskType As String
    End Class

    Public Class FactorySession
        Implements Interfaces.ISession
        Public Property DatabaseName As String
        Public Property TransactionId As Decimal
        Public Property User As SessionUser Implements Interfaces.ISession.User
        Public Property Task As SessionTask Implements Interfaces.ISession.Task
        Public Property UserAppLanguagePref As String
    End Class

    ''' The signed-in user: the connection string's User ID, else the process user.
    Partial Public Class SessionUser
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory, aConnectionName As String)
            mUow = aUow
            Dim lConnection = ConfigurationManager.ConnectionStrings(If(aConnectionName, ""))?.ConnectionString
            Dim lUser = If(lConnection, "").Split(";"c).Select(Function(p) p.Split("="c)).FirstOrDefault(Function(p) p.Length = 2 AndAlso p(0).Trim().Equals("User ID", StringComparison.OrdinalIgnoreCase))
            DatabaseUser = If(lUser IsNot Nothing, lUser(1).Trim(), Environment.UserName)
        End Sub
        Public ReadOnly Property DatabaseUser As String
        Public ReadOnly Property FullUserName As String
            Get
                Return If(mUow.Table(Of UserSetting)().Find("FullUserName")?.Value, DatabaseUser)
            End Get
        End Property
        Public ReadOnly Property Settings As List(Of KeyValuePair(Of String, String))
            Get
                Return mUow.Table(Of UserSetting)().All().Select(Function(s) New KeyValuePair(Of String, String)(s.Id, s.Value)).ToList()
            End Get
        End Property
    End Class

    Public Class UserSetting
        Public Property Id As String
        Public Property Value As String
    End Class
End Namespace
