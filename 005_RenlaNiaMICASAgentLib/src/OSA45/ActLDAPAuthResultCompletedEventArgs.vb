' Passes the outcome of an asynchronous LDAP authentication result call to event handlers. It uses
' the same five-slot layout as authenticate: a Boolean result, then user info, ACL, LCL and
' screen. Every getter runs RaiseExceptionIfNecessary before indexing the stored array.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class ActLDAPAuthResultCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Indices 0 to 4 are fixed by position. Reordering the getters is harmless, but changing
        ''' an index breaks the mapping.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' CType of a Nothing slot yields False, so an absent result is indistinguishable
                ' from an explicit false.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property

        Public ReadOnly Property userInfo() As USER_INFO_CACHE_TYPE
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),USER_INFO_CACHE_TYPE)
            End Get
        End Property

        Public ReadOnly Property acl() As ACL_ABSTRACT_TYPE
            Get
                Me.RaiseExceptionIfNecessary
                ' The abstract ACL base is returned as is, and callers decide between the custom
                ' and group variants by runtime type.
                Return CType(Me.results(2),ACL_ABSTRACT_TYPE)
            End Get
        End Property

        Public ReadOnly Property lcl() As LCL_ABSTRACT_TYPE
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(3),LCL_ABSTRACT_TYPE)
            End Get
        End Property

        Public ReadOnly Property screen() As SCREEN_ABSTRACT_TYPE
            Get
                Me.RaiseExceptionIfNecessary
                ' The screen value may be either screen subclass, or Nothing when the slot is
                ' empty.
                Return CType(Me.results(4),SCREEN_ABSTRACT_TYPE)
            End Get
        End Property
    End Class
End Namespace
