' Provides the custom LCL variant. It pairs one LCL_CUSTOM_TYPE child with an
' actionForSuspendedJob string, both serialized as child elements in the schema namespace.
' Compared with the ACL custom set, it adds the suspended-job action.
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
    Public Class LCL_CUSTOM_SET_TYPE
        Inherits LCL_ABSTRACT_TYPE

        Private customField As LCL_CUSTOM_TYPE

        Private actionForSuspendedJobField As String

        ''' <summary>
        ''' A Nothing value omits the custom element, which readers then see as Nothing.
        ''' </summary>
        Public Property custom() As LCL_CUSTOM_TYPE
            Get
                Return Me.customField
            End Get
            Set(ByVal value As LCL_CUSTOM_TYPE)
                Me.customField = value
            End Set
        End Property

        ''' <summary>
        ''' The action is free text, and no allowed values are checked here. It is written after
        ''' custom in the element sequence.
        ''' </summary>
        Public Property actionForSuspendedJob() As String
            Get
                Return Me.actionForSuspendedJobField
            End Get
            Set(ByVal value As String)
                Me.actionForSuspendedJobField = value
            End Set
        End Property
    End Class
End Namespace
