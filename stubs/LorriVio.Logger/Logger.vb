' Stand-in for LorriVio.Logger: ILog and LogManager handing on to log4net, configured from the log4net section of the application's config file when it has one.
Namespace LorriVio.Logger
    Public Interface ILog
        Sub Debug(aMessage As Object, Optional aException As Exception = Nothing)
        Sub Info(aMessage As Object, Optional aException As Exception = Nothing)
        Sub Warn(aMessage As Object, Optional aException As Exception = Nothing)
        Sub [Error](aMessage As Object, Optional aException As Exception = Nothing)
        Sub Fatal(aMessage As Object, Optional aException As Exception = Nothing)
        Sub DebugFormat(aFormat As String, ParamArray aArgs As Object())
        Sub InfoFormat(aFormat As String, ParamArray aArgs As Object())
    End Interface

    Public Class LogManager
        Shared Sub New()
            If Configuration.ConfigurationManager.GetSection("log4net") IsNot Nothing Then log4net.Config.XmlConfigurator.Configure()
        End Sub

        Public Shared Function GetLogger(aType As Type) As ILog
            Return New Log4NetLog(log4net.LogManager.GetLogger(aType))
        End Function

        Private Class Log4NetLog
            Implements ILog
            Private ReadOnly mLog As log4net.ILog
            Public Sub New(aLog As log4net.ILog)
                mLog = aLog
            End Sub
            Public Sub Debug(aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Debug
                mLog.Debug(aMessage, aException)
            End Sub
            Public Sub Info(aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Info
                mLog.Info(aMessage, aException)
            End Sub
            Public Sub Warn(aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Warn
                mLog.Warn(aMessage, aException)
            End Sub
            Public Sub [Error](aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Error
                mLog.Error(aMessage, aException)
            End Sub
            Public Sub Fatal(aMessage As Object, Optional aException As Exception = Nothing) Implements ILog.Fatal
                mLog.Fatal(aMessage, aException)
            End Sub
            Public Sub DebugFormat(aFormat As String, ParamArray aArgs As Object()) Implements ILog.DebugFormat
                mLog.DebugFormat(aFormat, aArgs)
            End Sub
            Public Sub InfoFormat(aFormat As String, ParamArray aArgs As Object()) Implements ILog.InfoFormat
                mLog.InfoFormat(aFormat, aArgs)
            End Sub
        End Class
    End Class
End Namespace
