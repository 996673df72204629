' Exception whose message names a parser and its type; the type must not be Nothing because its
' Name is read.
Namespace Exceptions
    Public Class UniconnectParserNotFoundException
        Inherits Exception

        Public Sub New(ByVal aParserName As String, ByVal aParserType As Type)
            MyBase.New(String.Format("Uniconnect parser with name <{0}> and type <{1}> not found.", aParserName, aParserType.Name))
        End Sub

    End Class
End Namespace
