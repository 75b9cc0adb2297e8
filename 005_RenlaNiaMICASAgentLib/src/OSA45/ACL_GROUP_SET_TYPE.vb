' Provides the group variant of the ACL base type as a single string, serialized as a group
' element in the schema namespace.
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
    Public Class ACL_GROUP_SET_TYPE
        Inherits ACL_ABSTRACT_TYPE

        Private groupField As String

        ''' <summary>
        ''' Nothing omits the group element entirely. An empty string still writes an empty group
        ''' element, so the two cases differ on the wire.
        ''' </summary>
        Public Property group() As String
            Get
                Return Me.groupField
            End Get
            Set(ByVal value As String)
                Me.groupField = value
            End Set
        End Property
    End Class
End Namespace
