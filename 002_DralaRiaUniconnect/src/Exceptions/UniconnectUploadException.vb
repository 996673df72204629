' Exception carrying a message, optionally an inner cause, plus a settable FileName that neither
' constructor fills in.
Namespace Exceptions
    Public Class UniconnectUploadException
        Inherits Exception

        Public Property FileName As String

        Public Sub New(lMessage As String)
            MyBase.New(lMessage)
        End Sub

        Public Sub New(lMessage As String, lInnerException As Exception)
            MyBase.New(lMessage, lInnerException)

        End Sub

    End Class

End Namespace
