' Stand-in for RDnL.Logger: ILog and LogManager handing on to log4net.
Namespace RDnL.Logger
    Public Interface ILog
        Sub [Error](aMessage As Object, Optional aException As Exception = Nothing)
        Sub Info(aMessage As Object, Optional aException As Exception = Nothing)
    End Interface

    Public Class LogManager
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
