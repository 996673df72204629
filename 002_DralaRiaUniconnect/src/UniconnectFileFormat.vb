''' <summary>
''' Pairs a file extension with the name of the parser that handles it.
''' </summary>
Public Class UniconnectFileFormat

    Public Property ExtensionName As String

    Public Property ParserName As String
End Class
