' Exception type built from a message alone, or from a message plus the inner exception that
' caused it.
Namespace Exceptions
    Public Class UniconnectParserException
        Inherits Exception

        Public Sub New(lMessage As String)
            MyBase.New(lMessage)
        End Sub

        Public Sub New(lMessage As String, lInnerException As Exception)
            MyBase.New(lMessage, lInnerException)
        End Sub

    End Class

End Namespace
