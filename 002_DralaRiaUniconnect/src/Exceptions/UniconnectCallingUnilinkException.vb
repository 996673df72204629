' Exception type that pairs a message with the exception that caused it.
Namespace Exceptions
    Public Class UniconnectCallingUnilinkException
        Inherits Exception

        Public Sub New(aMessage As String, aException As Exception)
            MyBase.New(aMessage, aException)
        End Sub
    End Class
End Namespace
