' Passes the outcome of an asynchronous authorize call to event handlers. The only result is an
' LCL value read from slot 0 after the failure and cancellation check.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ActAuthorizeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LCL_ABSTRACT_TYPE
            Get
                Me.RaiseExceptionIfNecessary
                ' The abstract LCL type is returned as is. Callers inspect the runtime type for
                ' the custom-set or group-set variant, and a Nothing slot returns Nothing.
                Return CType(Me.results(0),LCL_ABSTRACT_TYPE)
            End Get
        End Property
    End Class
End Namespace
