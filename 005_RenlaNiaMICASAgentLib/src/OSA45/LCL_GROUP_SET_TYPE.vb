' Provides the group LCL variant. It identifies the group by a string and carries the same
' suspended-job action string as the custom variant, both as child elements.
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
    Public Class LCL_GROUP_SET_TYPE
        Inherits LCL_ABSTRACT_TYPE

        Private groupField As String

        Private actionForSuspendedJobField As String

        ''' <summary>
        ''' A Nothing group omits the element, while an empty string writes an empty one.
        ''' </summary>
        Public Property group() As String
            Get
                Return Me.groupField
            End Get
            Set(ByVal value As String)
                Me.groupField = value
            End Set
        End Property

        ''' <summary>
        ''' This field is declared identically on both LCL subclasses rather than on the base, so
        ''' code handling the abstract type must cast to reach it.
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
