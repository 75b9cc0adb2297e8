' Provides the user-logout variant of event details. It carries the user's information and the
' last screen shown, each as an optional child element.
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
    Public Class DETAILS_ON_USER_LOGOUT_TYPE
        Inherits DETAILS_ABSTRACT_BASE_TYPE

        Private userInfoField As USER_INFO_TYPE

        Private lastScreenField As LAST_SCREEN_TYPE

        ''' <summary>
        ''' The implicit Set value is stored unchanged. A Nothing value leaves the userInfo element
        ''' out of the XML.
        ''' </summary>
        Public Property userInfo() As USER_INFO_TYPE
            Get
                Return Me.userInfoField
            End Get
            Set
                Me.userInfoField = value
            End Set
        End Property

        ''' <summary>
        ''' This property is independent of userInfo, so either, both or neither element may appear
        ''' in a logout detail.
        ''' </summary>
        Public Property lastScreen() As LAST_SCREEN_TYPE
            Get
                Return Me.lastScreenField
            End Get
            Set
                Me.lastScreenField = value
            End Set
        End Property
    End Class
End Namespace
