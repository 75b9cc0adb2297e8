Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    ''' <summary>
    ''' Results of a completed job; print and scan jobs use the subclasses.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(JOB_RESULTS_PRINT_COMPLETED_TYPE)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(JOB_RESULTS_SCAN_COMPLETED_TYPE)), _
     Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
     Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")> _
    Public Class JOB_RESULTS_COMPLETED_BASE_TYPE
        Inherits JOB_RESULTS_ABSTRACT_COMPLETED_TYPE

        ''' <summary>
        ''' Job identifier as the device sent it, held as plain text and not parsed. XmlSerializer
        ''' writes it as a jobId child element and leaves the element out while the field is
        ''' Nothing.
        ''' </summary>
        Private jobIdField As String

        Private jobModeField As String

        ''' <summary>
        ''' Holds every stamp of the job in document order. Each entry's mark tells which moment
        ''' that stamp records, so callers pick a stamp by mark rather than by position.
        ''' </summary>
        Private timestampField() As TDSTAMP_TYPE

        ''' <summary>
        ''' The account the job ran under. It stays Nothing when the received XML has no userInfo
        ''' element, so check it before reading accountId.
        ''' </summary>
        Private userInfoField As USER_INFO_TYPE

        Private propertiesField() As PROPERTY_TYPE

        Public Property jobId() As String
            Get
                Return Me.jobIdField
            End Get
            Set(ByVal value As String)
                Me.jobIdField = value
            End Set
        End Property

        Public Property jobMode() As String
            Get
                Return Me.jobModeField
            End Get
            Set(ByVal value As String)
                Me.jobModeField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlElement without a wrapper: each array entry is its own timestamp element placed
        ''' directly under the job result. Contrast this with properties below, which sit inside a
        ''' wrapper element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("timestamp")> _
        Public Property timestamp() As TDSTAMP_TYPE()
            Get
                Return Me.timestampField
            End Get
            Set(ByVal value As TDSTAMP_TYPE())
                Me.timestampField = value
            End Set
        End Property

        Public Property userInfo() As USER_INFO_TYPE
            Get
                Return Me.userInfoField
            End Get
            Set(ByVal value As USER_INFO_TYPE)
                Me.userInfoField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlArrayItem gives the list a wrapper: one properties element holds a property child for
        ''' each entry. IsNullable false means a Nothing entry is skipped instead of being written
        ''' as a nil element.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("property", IsNullable:=false)> _
        Public Property properties() As PROPERTY_TYPE()
            Get
                Return Me.propertiesField
            End Get
            Set(ByVal value As PROPERTY_TYPE())
                Me.propertiesField = value
            End Set
        End Property
    End Class
End Namespace
