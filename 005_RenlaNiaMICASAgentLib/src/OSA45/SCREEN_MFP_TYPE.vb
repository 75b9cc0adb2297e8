' Provides the screen variant that names a device mode by two strings, main-mode and sub-mode.
' They are serialized as child elements in that order.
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
    Public Class SCREEN_MFP_TYPE
        Inherits SCREEN_ABSTRACT_TYPE

        Private mainmodeField As String

        Private submodeField As String

        ''' <summary>
        ''' The hyphenated element name needs this explicit mapping. The implicit Set value is
        ''' stored unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("main-mode")> _
        Public Property mainmode() As String
            Get
                Return Me.mainmodeField
            End Get
            Set
                Me.mainmodeField = value
            End Set
        End Property

        ''' <summary>
        ''' The sub-mode is independent of main-mode, so either can be Nothing and its element will
        ''' then be omitted.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("sub-mode")> _
        Public Property submode() As String
            Get
                Return Me.submodeField
            End Get
            Set
                Me.submodeField = value
            End Set
        End Property
    End Class
End Namespace
