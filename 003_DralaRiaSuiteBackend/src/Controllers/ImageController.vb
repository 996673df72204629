Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.Interfaces.Model


Namespace Global.RnDSuiteBackend.Controllers
    ''' <summary>
    ''' Serves stored document bytes for image links written as "docId#version", resolving each link
    ''' through the Document repository.
    ''' </summary>
    Public Class ImageController
        Inherits BaseController

        ''' <summary>
        ''' Returns a map from link to bytes. A repeated link is fetched once, and a link that does
        ''' not split into exactly two parts is left out of the map; a non-numeric part makes
        ''' Decimal.Parse throw and fails the whole call.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetImages")>
        <System.Web.Http.HttpPost>
        Public Function GetImages(<FromBody> aParams As ImagesLinkSet) As Dictionary(Of String, Byte())

            Dim lResult As New Dictionary(Of String, Byte())

            ' One unit of work, built from Database and BrowserGuid without the HTTP context,
            ' serves every link in the batch.
            Using lUnitOfWork = CreateUnitOfWorkWithoutHttpContext(Database, EventManagerType.None, BrowserGuid)
                For Each lImageLink As String In aParams.ImageLinks
                    If Not lResult.ContainsKey(lImageLink) Then
                        ' For example, "12#3" gives ["12","3"], which is document 12, version 3.
                        ' "12" or "12#3#4" give 1 or 3 parts and are skipped.
                        Dim lSplitted = lImageLink.Split("#"c)
                        If lSplitted.Length = 2 Then
                            ' Decimal.Parse uses the current culture, so "12.5" and "12,5" are
                            ' read according to that culture.
                            Dim lDocId = Decimal.Parse(lSplitted(0))
                            Dim lVersion = Decimal.Parse(lSplitted(1))

                            Dim lDocument As DocumentDTO = lUnitOfWork.Document.GetFull(lDocId, lVersion)
                            lResult.Add(lImageLink, lDocument.Data)
                        End If

                    End If

                Next
            End Using
            Return lResult
        End Function

        ''' <summary>
        ''' The single-link form of GetImages. It returns Nothing for a null or empty link or a
        ''' wrong part count, and otherwise echoes the link next to the bytes so the caller can
        ''' match them.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetImage")>
        <System.Web.Http.HttpPost>
        Public Function GetImage(<FromBody> aParams As ImageLinkSet) As Tuple(Of String, Byte())

            Dim lImageLink = aParams.ImageLink
            If String.IsNullOrEmpty(lImageLink) Then
                Return Nothing
            End If
            Using lUnitOfWork = CreateUnitOfWorkWithoutHttpContext(Database, EventManagerType.None, BrowserGuid)
                Dim lSplitted = lImageLink.Split("#"c)
                If lSplitted.Length = 2 Then
                    Dim lDocId = Decimal.Parse(lSplitted(0))
                    Dim lVersion = Decimal.Parse(lSplitted(1))

                    Dim lDocument As DocumentDTO = lUnitOfWork.Document.GetFull(lDocId, lVersion)
                    Return New Tuple(Of String, Byte())(lImageLink, lDocument.Data)
                End If
                Return Nothing

            End Using

        End Function


        ''' <summary>
        ''' Request bodies for the two endpoints, bound from the posted JSON into public fields.
        ''' </summary>
        Public Class ImagesLinkSet
            Public ImageLinks As List(Of String)
        End Class
        Public Class ImageLinkSet
            Public ImageLink As String
        End Class

    End Class

End Namespace
