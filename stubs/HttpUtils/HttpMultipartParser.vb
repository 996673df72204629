' Stand-in for HttpUtils' HttpMultipartParser: parses a multipart/form-data body and keeps the file name and bytes of the named field.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace HttpUtils
    Public Class HttpMultipartParser
        Public ReadOnly Property Filename As String
        Public ReadOnly Property FileContents As Byte()

        Public Sub New(aStream As Stream, aFieldName As String)
            Dim lBody As New MemoryStream()
            aStream.CopyTo(lBody)
            ' Latin-1 maps each byte to one char, so binary content keeps its offsets.
            Dim lLatin1 = Encoding.GetEncoding(28591)
            Dim lText = lLatin1.GetString(lBody.ToArray())
            Dim lDelimiter = lText.Substring(0, Math.Max(0, lText.IndexOf(vbCrLf)))
            If lDelimiter = "" Then Return
            For Each lPart In lText.Split({lDelimiter}, StringSplitOptions.None)
                Dim lHeaderEnd = lPart.IndexOf(vbCrLf & vbCrLf)
                If lHeaderEnd < 0 Then Continue For
                Dim lHeaders = lPart.Substring(0, lHeaderEnd)
                If Not Regex.IsMatch(lHeaders, $"\bname=""?{Regex.Escape(aFieldName)}(""|;|\s|$)", RegexOptions.IgnoreCase) Then Continue For
                Filename = Encoding.UTF8.GetString(lLatin1.GetBytes(Regex.Match(lHeaders, "\bfilename=""?([^"";\r\n]*)").Groups(1).Value))
                Dim lContent = lPart.Substring(lHeaderEnd + 4)
                FileContents = lLatin1.GetBytes(If(lContent.EndsWith(vbCrLf), lContent.Substring(0, lContent.Length - 2), lContent))
                Return
            Next
        End Sub
    End Class
End Namespace
