' Stand-in for the LIMS functional access rights of the signed-in user, read from the store's UserFarDTO table.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class UserFarDTO
        Public Property Id As Decimal?
        Public Property Application As String
        Public Property Feature As String
        Public Property Topic As String
        Public Property Granted As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Public Class UserFar
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Function GetAllFars() As List(Of UserFarDTO)
            Return mUow.Table(Of UserFarDTO)().All()
        End Function

        Public Function GetFAR(aApplication As String, aFeature As String) As Dictionary(Of String, Boolean)
            Return GetAllFars().Where(Function(f) f.Application = aApplication AndAlso f.Feature = aFeature).ToDictionary(Function(f) f.Topic, Function(f) f.Granted)
        End Function

        Public Function UserHasFar(aApplication As FunctionalAccessRights.APPLIC, aFeature As FunctionalAccessRights.FEATURE, aTopic As FunctionalAccessRights.TOPIC) As Boolean
            Return GetAllFars().Any(Function(f) f.Granted AndAlso f.Application = aApplication.ToString() AndAlso f.Feature = aFeature.ToString() AndAlso f.Topic = aTopic.ToString())
        End Function
    End Class

    Partial Public Class SessionUser
        Public ReadOnly Property FAR As UserFar
            Get
                Return New UserFar(mUow)
            End Get
        End Property
    End Class
End Namespace
