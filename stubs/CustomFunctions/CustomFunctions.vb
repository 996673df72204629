' Stand-in for the LIMS custom functions that Uniconnect runs: a plain parser of "name;value" lines that stores each value and gives them as Unilink lines, and an integration function that stores the object's data.
Imports RnD.BusinessLayer
Imports RnD.Common.Model
Imports RnD.CustomFunctionTypes

Namespace RnD.CustomFunctions
    Public Class ParsedValue
        Public Property Id As Decimal?
        Public Property FileName As String
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class IntegrationRecord
        Public Property Id As Decimal
        Public Property FunctionName As String
        Public Property Data As String
    End Class

    Public Class PlainTextParser
        Implements ICustomUniconnectFileParser
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Function Execute(aFileContent As String, aConnectionName As String, aFileName As String, aSourceFolderPath As String) As String Implements ICustomUniconnectFileParser.Execute
            Dim lLines As New List(Of String)
            For Each lLine In aFileContent.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim lFields = lLine.Split({";"c, ","c, vbTab(0)}, 2)
                If lFields.Length < 2 Then Throw New FormatException($"Line <{lLine}> of {aFileName} is not ""name;value"".")
                Dim lValue = mUow.Table(Of ParsedValue)().Save(New ParsedValue With {.FileName = aFileName, .Name = lFields(0).Trim(), .Value = lFields(1).Trim()})
                lLines.Add($"{lValue.FileName};{lValue.Name};{lValue.Value}")
            Next
            Return String.Join(vbCrLf, lLines)
        End Function
    End Class

    Public Class StoreIntegrationData
        Implements ICustomIntegrationFunction
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Sub Execute(aIntegrationObject As IntegrationObject) Implements ICustomIntegrationFunction.Execute
            mUow.Table(Of IntegrationRecord)().Save(New IntegrationRecord With {.Id = aIntegrationObject.ID, .FunctionName = aIntegrationObject.CustomFunctionName, .Data = aIntegrationObject.Data})
        End Sub
    End Class
End Namespace
