' Stand-in for Ninject.Extensions.Xml: a module loader plugin for *.xml files whose <module> holds <bind service="type" to="type" [scope="singleton"]/> elements.
Imports System.Xml.Linq
Imports Ninject
Imports Ninject.Modules

Namespace Ninject.Extensions.Xml
    Public Class XmlExtensionModule
        Inherits NinjectModule

        Public Overrides Sub Load()
            Kernel.Components.Add(Of IModuleLoaderPlugin, XmlModuleLoaderPlugin)()
        End Sub
    End Class

    Public Class XmlModuleLoaderPlugin
        Inherits Components.NinjectComponent
        Implements IModuleLoaderPlugin

        Private ReadOnly mKernel As IKernel

        Public Sub New(aKernel As IKernel)
            mKernel = aKernel
        End Sub

        Public ReadOnly Property SupportedExtensions As IEnumerable(Of String) Implements IModuleLoaderPlugin.SupportedExtensions
            Get
                Return {".xml"}
            End Get
        End Property

        Public Sub LoadModules(aFileNames As IEnumerable(Of String)) Implements IModuleLoaderPlugin.LoadModules
            For Each lFile In aFileNames
                mKernel.Load(New XmlModule(XDocument.Load(lFile).Root))
            Next
        End Sub
    End Class

    Public Class XmlModule
        Inherits NinjectModule
        Private ReadOnly mElement As XElement

        Public Sub New(aElement As XElement)
            mElement = aElement
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return If(mElement.Attribute("name")?.Value, "xml-module")
            End Get
        End Property

        Public Overrides Sub Load()
            For Each lBind In mElement.Descendants("bind")
                ' A name attribute on a bind element is ignored here, so every binding comes out
                ' unnamed, whereas Ninject.Extensions.Xml turns it into a named binding.
                Dim lSyntax = Bind(Type.GetType(lBind.Attribute("service").Value, True)).To(Type.GetType(lBind.Attribute("to").Value, True))
                If lBind.Attribute("scope")?.Value = "singleton" Then lSyntax.InSingletonScope()
            Next
        End Sub
    End Class
End Namespace
