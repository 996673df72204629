' Stand-in for RDnL.Logger: ILog and LogManager handing on to log4net (configured from the application's log4net config section).
Namespace RDnL.Logger
    Public Interface ILog
        Sub [Error](aMessage As Object, Optional aException As Exception = Nothing)
        Sub Info(aMessage As Object, Optional aException As Exception = Nothing)
    End Interface

    Public Class LogManager
        Shared Sub New()
            log4net.Config.XmlConfigurator.Configure()
        End Sub

        ' The files of the configured log4net file appenders.
        Public Shared Function GetLogFilePaths() As List(Of String)
            Return log4net.LogManager.GetAllRepositories().SelectMany(Function(r) r.GetAppenders()).OfType(Of log4net.Appender.FileAppender)().Select(Function(a) a.File).ToList()
        End Function

        Public Shared Function GetLogger(aType As Type) As ILog
            Return New Log4NetLog(log4net.LogManager.GetLogger(aType))
        End Function

        Private Class Log4NetLog
            Implements ILog
            Private ReadOnly mLog As log4net.ILog
            Public Sub New(aLog As log4net.ILog)
                mLog = aLog
            End Sub
            Public Sub [Error](aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Error
                mLog.Error(aMessage, aException)
            End Sub
            Public Sub Info(aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Info
                mLog.Info(aMessage, aException)
            End Sub
        End Class
    End Class
End Namespace
