' Defines a SOAP header carrying a session identifier. Because it derives from SoapHeader, a proxy
' can attach it to outgoing calls and fill it from responses, serialized under the root element
' name given below.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' XmlRoot fixes the header element name to HeaderActHello in the schema namespace, independent
    ''' of the class name, and forbids a nil header element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1"), _
     Global.System.Xml.Serialization.XmlRootAttribute("HeaderActHello", [Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1", IsNullable:=false)> _
    Public Class HEADER_ACTHELLO_TYPE
        Inherits System.Web.Services.Protocols.SoapHeader

        Private sessionIdField As String

        ''' <summary>
        ''' The session id is the header's only content. A Nothing value leaves the header element
        ''' present but without a sessionId child.
        ''' </summary>
        Public Property sessionId() As String
            Get
                Return Me.sessionIdField
            End Get
            Set(ByVal value As String)
                Me.sessionIdField = value
            End Set
        End Property
    End Class
End Namespace
