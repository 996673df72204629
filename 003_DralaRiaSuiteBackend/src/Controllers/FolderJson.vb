' Plain data shapes for a folder tree: FolderJson nests child folders and files, and Document
' holds one file's name, path and creation date.
Imports DralaRiaSuiteBackend
Namespace Global.RnDSuiteBackend.Controllers
Public Class Document
    Public Property FileName As String
    Public Property FullPath As String
    Public Property CreationDate As Date
End Class
Public Class FolderJson
    Public Sub New()
        ' Both child lists start empty, so callers can add children without null checks.
        Me.ChildFolders = New List(Of FolderJson)()
        Me.ChildFiles = New List(Of FileJson)()
    End Sub
    Public Property Text As String
    Public Property Path As String
    Public Property ChildFolders As List(Of FolderJson)
    Public Property ChildFiles As List(Of FileJson)
    Public Property hasChildren As Boolean
End Class
End Namespace
