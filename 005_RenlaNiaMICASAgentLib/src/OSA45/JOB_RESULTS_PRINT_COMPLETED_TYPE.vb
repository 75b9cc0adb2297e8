Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Results of a completed print or copy job, with page counts.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class JOB_RESULTS_PRINT_COMPLETED_TYPE
        Inherits JOB_RESULTS_COMPLETED_BASE_TYPE

        ''' <summary>
        ''' Page counts of the finished print job. XmlSerializer writes inherited members before a
        ''' subclass's own, so this resources element comes after every element of the base type.
        ''' </summary>
        Private resourcesField As RESOURCE_LIST_PRINT_COMPLETED_TYPE

        ''' <summary>
        ''' While this is Nothing, no resources element is written at all. Check it before walking
        ''' down to pageCounts.
        ''' </summary>
        Public Property resources() As RESOURCE_LIST_PRINT_COMPLETED_TYPE
            Get
                Return Me.resourcesField
            End Get
            Set(ByVal value As RESOURCE_LIST_PRINT_COMPLETED_TYPE)
                Me.resourcesField = value
            End Set
        End Property
    End Class
End Namespace
