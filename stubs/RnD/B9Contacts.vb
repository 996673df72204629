' Stand-in for the LIMS business layer's contacts and their images.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ContactHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Name As String
    End Class

    Public Class ContactFullDTO : Inherits ContactHeaderDTO
        Public Property Image As Decimal?
    End Class

    Public Class ContactImageDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property FileName As String
        Public Property ContentType As String
        Public Property Data As Byte()
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Contact As ContactService
        ReadOnly Property ContactImage As ContactImageService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Contact As ContactService Implements Interfaces.Factory.IBusinessObjectFactory.Contact
            Get
                Return New ContactService(Me)
            End Get
        End Property
        Public ReadOnly Property ContactImage As ContactImageService Implements Interfaces.Factory.IBusinessObjectFactory.ContactImage
            Get
                Return New ContactImageService(Me)
            End Get
        End Property
    End Class

    Public Class ContactService
        Inherits Table(Of ContactFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As IQueryable(Of ContactHeaderDTO)
            Return All().Cast(Of ContactHeaderDTO)().AsQueryable()
        End Function
        Public Function CreateNewContact() As ContactFullDTO
            Return New ContactFullDTO
        End Function
        Public Function GetFull(aId As Decimal) As ContactFullDTO
            Return Find(aId)
        End Function
        Public Sub SubmitContact(aContact As ContactFullDTO, aOriginal As ContactFullDTO)
            Save(aContact)
        End Sub
    End Class

    Public Class ContactImageService
        Inherits Table(Of ContactImageDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetImageFull(aId As Decimal) As ContactImageDTO
            Return Find(aId)
        End Function
        ' An uploaded image is stored at once, as the upload is its own transaction.
        Public Function CreateNewContactImage(aFileName As String, aData As Byte(), aContentType As String) As ContactImageDTO
            Dim lImage = Save(New ContactImageDTO With {.FileName = aFileName, .Data = aData, .ContentType = aContentType})
            Uow.SaveChanges()
            Return lImage
        End Function
    End Class
End Namespace
