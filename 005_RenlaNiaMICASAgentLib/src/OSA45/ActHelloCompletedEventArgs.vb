' Passes the outcome of an asynchronous hello call to event handlers. The property layout matches
' the alive call: a COMPLEX_TYPE array in slot 0 and AUTH_EXTENSION_TYPE entries in slot 1, each
' read only after the failure check.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ActHelloCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As COMPLEX_TYPE()
            Get
                ' This getter throws if the call failed or was cancelled, so inspect Error and
                ' Cancelled first when a handler must survive those cases.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),COMPLEX_TYPE())
            End Get
        End Property

        Public ReadOnly Property setExtensions() As AUTH_EXTENSION_TYPE()
            Get
                Me.RaiseExceptionIfNecessary
                ' The CType cast fails with InvalidCastException if slot 1 holds anything other
                ' than an AUTH_EXTENSION_TYPE array or Nothing.
                Return CType(Me.results(1),AUTH_EXTENSION_TYPE())
            End Get
        End Property
    End Class
End Namespace
