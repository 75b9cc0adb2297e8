Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Resources used by a scan job.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class RESOURCE_LIST_SCAN_COMPLETED_TYPE

        ''' <summary>
        ''' Page counts of the scan job, one PAGE_COUNT_TYPE for each combination of property
        ''' values.
        ''' </summary>
        Private pageCountsField() As PAGE_COUNT_TYPE

        ''' <summary>
        ''' The entries are wrapped in a pageCounts element, one pageCount child each. Nothing
        ''' entries are skipped because IsNullable is false.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("pageCount", IsNullable:=false)> _
        Public Property pageCounts() As PAGE_COUNT_TYPE()
            Get
                Return Me.pageCountsField
            End Get
            Set(ByVal value As PAGE_COUNT_TYPE())
                Me.pageCountsField = value
            End Set
        End Property
    End Class
End Namespace
