' Passes the outcome of an asynchronous job-result notification to event handlers. Slot 0 holds
' COMPLEX_TYPE entries and slot 1 a screen, each read only after the failure and cancellation
' check.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ActNotifyJobResultsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As COMPLEX_TYPE()
            Get
                Me.RaiseExceptionIfNecessary
                ' This getter throws instead of returning data when Error is set or the call was
                ' cancelled.
                Return CType(Me.results(0),COMPLEX_TYPE())
            End Get
        End Property

        Public ReadOnly Property screen() As SCREEN_APP_TYPE
            Get
                Me.RaiseExceptionIfNecessary
                ' The declared type is the concrete app screen, not the abstract base, so a
                ' SCREEN_MFP_TYPE in slot 1 would make this cast throw.
                Return CType(Me.results(1),SCREEN_APP_TYPE)
            End Get
        End Property
    End Class
End Namespace
