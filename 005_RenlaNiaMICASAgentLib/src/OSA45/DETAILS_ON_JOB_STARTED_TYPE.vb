' Provides the job-started variant of event details, holding one JOB_RESULTS_STARTED_TYPE value
' serialized as a jobResults element.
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
    Public Class DETAILS_ON_JOB_STARTED_TYPE
        Inherits DETAILS_ABSTRACT_BASE_TYPE

        Private jobResultsField As JOB_RESULTS_STARTED_TYPE

        ''' <summary>
        ''' This property has the same element name as the completed variant's but a concrete type,
        ''' so the surrounding xsi:type decides how the content is read.
        ''' </summary>
        Public Property jobResults() As JOB_RESULTS_STARTED_TYPE
            Get
                Return Me.jobResultsField
            End Get
            Set
                Me.jobResultsField = value
            End Set
        End Property
    End Class
End Namespace
