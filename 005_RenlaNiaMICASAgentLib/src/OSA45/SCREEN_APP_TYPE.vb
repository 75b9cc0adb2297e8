' Provides the screen variant that points to an application by address, serialized as a single
' app-address element typed as an XML URI.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class SCREEN_APP_TYPE
        Inherits SCREEN_ABSTRACT_TYPE

        Private appaddressField As String

        ''' <summary>
        ''' The anyURI data type only labels the XML type. The value stays a plain string, and a
        ''' Nothing value omits app-address.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("app-address", DataType:="anyURI")> _
        Public Property appaddress() As String
            Get
                Return Me.appaddressField
            End Get
            Set
                Me.appaddressField = value
            End Set
        End Property
    End Class
End Namespace
