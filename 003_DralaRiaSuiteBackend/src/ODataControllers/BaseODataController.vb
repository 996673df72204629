Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData
Imports RDnL.Logger
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Helpers

Namespace Global.RnDSuiteBackend.ODataControllers
''' <summary>
''' Shared base for OData controllers. It resolves the target database from the request header and
''' reads paging and ordering from the query string.
''' </summary>
Public Class BaseODataController
    Inherits ODataController

    ' Fields
    Private mDatabaseName As String
    Private mQueryNameValuePairs As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Named after the concrete controller type, not this base class.
    ''' </summary>
    Protected ReadOnly Log As ILog = LogManager.GetLogger(Me.GetType())

    ' Properties
    Private ReadOnly Property QueryNameValuePairs As List(Of KeyValuePair(Of String, String))
        Get
            ' Query pairs are parsed once per controller instance and reused by OrderBy, Take and
            ' Skip.
            If mQueryNameValuePairs Is Nothing Then
                mQueryNameValuePairs = (From x As KeyValuePair(Of String, String) In Request.GetQueryNameValuePairs() Select x).ToList()
            End If
            Return mQueryNameValuePairs
        End Get
    End Property

    Public ReadOnly Property Database As String
        Get
            ' Read from the header on every access. The field is overwritten each time and is not
            ' used as a cache.
            Try
                mDatabaseName = GetDatabaseFromRequestHeader()
            Catch Ex As HttpResponseException
                Throw
            Catch ex As Exception
                ' A missing Database header, or one with several values, ends up here as 400. An
                ' HttpResponseException passes through unchanged.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "No database specified!"))
            End Try

            Return mDatabaseName
        End Get
    End Property

    Public ReadOnly Property OrderBy As String
        Get
            ' Nothing when $orderby is absent.
            Return (From x As KeyValuePair(Of String, String) In QueryNameValuePairs Where x.Key = "$orderby" Select x.Value).FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property Take As Integer
        Get
            ' $top is required. A missing or non-numeric value makes Integer.Parse throw.
            Return Integer.Parse((From x As KeyValuePair(Of String, String) In QueryNameValuePairs Where x.Key = "$top" Select x.Value).FirstOrDefault)
        End Get
    End Property

    Public ReadOnly Property Skip As Integer
        Get
            Dim key = (From x As KeyValuePair(Of String, String) In QueryNameValuePairs Where x.Key = "$skip").FirstOrDefault
            ' A missing $skip yields a default pair with a Nothing value, so paging starts at 0.
            ' "$skip=40" gives 40.
            Return If(String.IsNullOrEmpty(key.Value), 0, Integer.Parse(key.Value))
        End Get
    End Property

    ' Methods
    Protected Shared Function FormatMessage(aValue As String) As String
        ' Keeps only the text after the first '#': "E12#Bad value" gives "Bad value". Without a
        ' '#' the input is returned as is, and a trailing '#' gives an empty string.
        If aValue.Contains("#") Then
            Return aValue.Substring(aValue.IndexOf("#", StringComparison.Ordinal) + 1, aValue.Length - aValue.IndexOf("#", StringComparison.Ordinal) - 1)
        Else
            Return aValue
        End If
    End Function

    ''' <summary>
    ''' Creates a unit of work object, using database name from request header as its db name (if header data is not available or valid, then
    ''' an exception is thrown and the request is not fulfilled).
    ''' </summary>
    Protected Function CreateUnitOfWork(Optional aEventManagerType As EventManagerType = EventManagerType.None) As IEventAwareObjectFactory
        ' Reads Database, so a missing header fails here with 400 before any unit of work exists.
        Return BaseHelper.CreateUnitOfWork(aDatabase:=Database, aDatabaseAccessMode:=DatabaseAccessMode.LocalEditable, aEventManagerType:=aEventManagerType)
    End Function

    ''' <summary>
    ''' Creates a unit of work object, using database name from request header as its db name (if header data is not available or valid, then
    ''' an exception is thrown and the request is not fulfilled).
    ''' </summary>
    Protected Function CreateUnitOfWork(aDatabaseAccessMode As DatabaseAccessMode, Optional aEventManagerType As EventManagerType = EventManagerType.None) As IEventAwareObjectFactory
        Return BaseHelper.CreateUnitOfWork(aDatabase:=Database, aDatabaseAccessMode:=aDatabaseAccessMode, aEventManagerType:=aEventManagerType)
    End Function

    ''' <summary>
    ''' Creates a unit of work object, using the database name from the parameter as its db name
    ''' </summary>
    Protected Function CreateUnitOfWork(aDatabase As String, Optional aEventManagerType As EventManagerType = EventManagerType.None) As IEventAwareObjectFactory
        Return BaseHelper.CreateUnitOfWork(aDatabase:=aDatabase, aDatabaseAccessMode:=DatabaseAccessMode.LocalEditable, aEventManagerType:=aEventManagerType)
    End Function

    ''' <summary>
    ''' Create a unit of work using the specified database name and access mode and entry assembly information of the caller.
    ''' </summary>
    Protected Function CreateUnitOfWorkWithoutHttpContext(aDatabase As String, aDatabaseAccessMode As DatabaseAccessMode, Optional aEventManagerType As EventManagerType = EventManagerType.None) As IEventAwareObjectFactory
        Return BaseHelper.CreateUnitOfWorkWithoutHttpContext(aDatabase:=aDatabase, aDatabaseAccessMode:=aDatabaseAccessMode, aEventManagerType:=aEventManagerType)
    End Function

    ''' <summary>
    ''' Create a unit of work using the specified database name with the default access mode and with the entry assembly information of the caller.
    ''' </summary>
    Protected Function CreateUnitOfWorkWithoutHttpContext(aDatabase As String, Optional aEventManagerType As EventManagerType = EventManagerType.None) As IEventAwareObjectFactory
        Return BaseHelper.CreateUnitOfWorkWithoutHttpContext(aDatabase:=aDatabase, aDatabaseAccessMode:=DatabaseAccessMode.ReadWrite, aEventManagerType:=aEventManagerType)
    End Function

    Private Function GetDatabaseFromRequestHeader() As String
        ' GetValues throws when the header is absent, and Single throws when it repeats. The
        ' Database property maps both to 400.
        Dim header = Request.Headers.GetValues("Database")
        Return header.Single()
    End Function

End Class
End Namespace
