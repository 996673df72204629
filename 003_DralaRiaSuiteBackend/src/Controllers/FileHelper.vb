Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.IO
Imports System.Net.Http.Headers
Imports RnD.Common
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers


	Public Class CustomMultipartFormDataStreamProvider
		Inherits MultipartFormDataStreamProvider

		Public Sub New(aPath As String)
			MyBase.New(aPath)
		End Sub

		''' <summary>
		''' Only the last path segment of the client's file name is kept, so a quoted header name of
		''' sub\a.txt is saved as a.txt. Names that are blank or made only of dots and spaces become
		''' "NoName".
		''' </summary>
		Public Overrides Function GetLocalFileName(aHeaders As HttpContentHeaders) As String
			Dim lFileName = If(Not String.IsNullOrWhiteSpace(aHeaders.ContentDisposition.FileName), aHeaders.ContentDisposition.FileName, "NoName")
			lFileName = Path.GetFileName(lFileName.Replace("""", String.Empty))
			If String.IsNullOrWhiteSpace(lFileName) OrElse lFileName.Trim().Trim("."c).Length = 0 Then
				lFileName = "NoName"
			End If
			Return lFileName
		End Function

	End Class

	Public Class FileHelper

		Public Shared Function GetFilesRecursive(initial As String) As List(Of String)
			' This list stores the results.
			Dim lResult As New List(Of String)()

			' This stack stores the directories to process.
			Dim lStack As New Stack(Of String)()

			' Add the initial directory
			lStack.Push(initial)

			' Continue processing for each stacked directory
			Do While (lStack.Count > 0)
				' Get top directory string
				Dim lDir As String = lStack.Pop()
				' A directory that cannot be read is skipped without an error. If listing its
				' subdirectories fails, its files are already in the result but its subtree is
				' not.
				Try
					' Add all immediate file paths
					lResult.AddRange(Directory.GetFiles(lDir, "*.*"))

					' Loop through all subdirectories and add them to the stack.
					Dim lDirectoryName As String
					For Each lDirectoryName In Directory.GetDirectories(lDir)
						lStack.Push(lDirectoryName)
					Next

				Catch ex As Exception
				End Try
			Loop

			' Return the list
			Return lResult
		End Function
	End Class
End Namespace
