' Stand-in for RnD.Common: enums, time zone id, exceptions and JSON settings that the callers use.
Imports Newtonsoft.Json

Namespace RnD.Common.Enums
    Public Enum DatabaseAccessMode
        LocalEditable
        ReadWrite
        Immediate
        [ReadOnly]
        Read
        [Default]
        OnDemandReadOnly
        DatabaseToApplication
    End Enum

    Public Enum EventManagerType
        None
        NoEventManagement = None
        [Nothing] = None
        EntityManager
        SuiteEventManager
        StudyEventManager
        SampleEventManager
        MethodCellValidate
        Unknown
        [Throw]
        Manual
        [Default]
        WorksheetFull_CreateWorksheetFromMethod
        NotSpecified
        Execution
        Finalization
        [System]
        ProcessOnly
    End Enum

    Public Enum NullableBool
        Null
        Undefined = Null
        Empty = Null
        NotSet = Null
        [True]
        [False]
    End Enum

    Public Class FunctionalAccessRights
        Public Enum APPLIC
            InterLimsClient
            InterSpecApplication
            InterSpecWeb
            READ
            Write
        End Enum
        Public Const APPLIC_INTERSPEC As APPLIC = APPLIC.InterSpecApplication
        Public Enum FEATURE
            None
            Request
            Sample
            Plate
            Specification
            GlossarySynchronization
        End Enum
        Public Enum TOPIC
            None
            Request
            Sample
            Plate
            Specification
            GlossarySynchronization
        End Enum
    End Class
End Namespace

Namespace RnD.Common.TimeZone
    Public Enum TimeZoneDatabase
        Windows
        TzDb
    End Enum

    Public Class TimeZoneId
        Public Sub New(aId As String, aDatabase As TimeZoneDatabase)
            Id = aId
            Database = aDatabase
        End Sub
        Public ReadOnly Property Id As String
        Public ReadOnly Property Database As TimeZoneDatabase
    End Class
End Namespace

Namespace RnD.Common.Exceptions
    Public Class BusinessException
        Inherits Exception
        Public Sub New(aMessage As String, Optional aInner As Exception = Nothing)
            MyBase.New(aMessage, aInner)
        End Sub
    End Class
End Namespace

Namespace RnD.Common.Serialization
    Public Class JsonSerializerSettings
        Public Shared ReadOnly Property Settings As New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.None, .NullValueHandling = NullValueHandling.Include}
        Public Shared ReadOnly Property SettingsWithoutValidation As New Newtonsoft.Json.JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.None, .MissingMemberHandling = MissingMemberHandling.Ignore}
    End Class
End Namespace
