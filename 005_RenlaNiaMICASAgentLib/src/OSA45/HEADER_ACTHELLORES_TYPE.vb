Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' SOAP header returned with the ActHello response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1"), _
     Global.System.Xml.Serialization.XmlRootAttribute("HeaderActHelloRes", [Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1", IsNullable:=false)> _
    Public Class HEADER_ACTHELLORES_TYPE
        Inherits System.Web.Services.Protocols.SoapHeader

        ''' <summary>
        ''' Holds the vkey text, which is Nothing until the header is read from a response or set.
        ''' </summary>
        Private vkeyField As String

        ''' <summary>
        ''' Because the class inherits SoapHeader, it travels as the HeaderActHelloRes header
        ''' element, with vkey as a child element; the string is neither checked nor changed here.
        ''' </summary>
        Public Property vkey() As String
            Get
                Return Me.vkeyField
            End Get
            Set(ByVal value As String)
                Me.vkeyField = value
            End Set
        End Property
    End Class
End Namespace
