' Declares the callback delegates and XML-serialized enumerations used by asynchronous calls to
' two groups of web service operations, one in the OSA45 namespace and one under
' Proxy.RenlaNia.EmailToPrint. Each delegate is the handler signature for the Completed event of
' one asynchronous call. It receives the sender and an event-args object carrying that call's
' outcome. The enums map fixed XML names in the urn:schemas-sc-jp:mfp:osa-2-1 namespace to
' integers, so XmlSerializer can read and write them in SOAP messages. Nothing here holds state.
Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OSA45

    ''' <summary>
    ''' Handler for the end of an asynchronous ActHello call. Its typed args object carries the
    ''' result, or the error or cancellation, of that call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActHelloCompletedEventHandler(ByVal sender As Object, ByVal e As ActHelloCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActAliveCompletedEventHandler(ByVal sender As Object, ByVal e As ActAliveCompletedEventArgs)
    ''' <summary>
    ''' Unlike its neighbours, ActEvent completes with the plain AsyncCompletedEventArgs, so a
    ''' handler gets only error and cancellation information and no typed result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActEventCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActAuthenticateCompletedEventHandler(ByVal sender As Object, ByVal e As ActAuthenticateCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActAuthorizeCompletedEventHandler(ByVal sender As Object, ByVal e As ActAuthorizeCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActLDAPAuthResultCompletedEventHandler(ByVal sender As Object, ByVal e As ActLDAPAuthResultCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>
    Public Delegate Sub ActNotifyJobResultsCompletedEventHandler(ByVal sender As Object, ByVal e As ActNotifyJobResultsCompletedEventArgs)

    ''' <summary>
    ''' XmlSerializer writes these members by name, such as minLength, not by number. Renaming a
    ''' member changes the XML that is sent and accepted, while the numbers 0 to 3 matter only
    ''' inside this code.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")>
    Public Enum E_CONSTRAINT_NAME_ATTR_TYPE As Integer
        minLength = 0
        maxLength = 1
        minValue = 2
        maxValue = 3
    End Enum

    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")>
    Public Enum E_ISTYPE_ATTR_TYPE As Integer
        ''' <summary>
        ''' Square brackets escape the VB keywords String and Integer so the members can be named
        ''' string and integer. That keeps the serialized XML names exactly those words.
        ''' </summary>
        [string] = 0
        list = 1
        [integer] = 2
        bool = 3
    End Enum

    ''' <summary>
    ''' A job status is serialized by member name. A value cast from an integer outside 0 to 4 has
    ''' no name, so XmlSerializer cannot write it into a message.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")>
    Public Enum E_JOB_STATUS_TYPE As Integer
        STARTED = 0
        CANCELED = 1
        SUSPENDED = 2
        FINISHED = 3
        ''' <summary>
        ''' ERROR is bracketed because Error is a VB keyword. The escaping leaves the XML name as
        ''' ERROR.
        ''' </summary>
        [ERROR] = 4
    End Enum

    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.2612.0"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")>
    Public Enum E_TDSTAMP_MARK_TYPE As Integer
        ''' <summary>
        ''' Marks whether a time/date stamp belongs to the start or the end of a job. JobStart is 0
        ''' and JobEnd is 1, but only the names appear in XML.
        ''' </summary>
        JobStart = 0
        JobEnd = 1
    End Enum

End Namespace

Namespace Proxy.RenlaNia.EmailToPrint

    ''' <summary>
    ''' The EmailToPrint handlers follow the same pattern as the OSA45 ones: one delegate per
    ''' asynchronous operation, named after the operation with CompletedEventHandler appended.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub LogonCompletedEventHandler(ByVal sender As Object, ByVal e As LogonCompletedEventArgs)
    ''' <summary>
    ''' Logout, like ActEvent, completes with the plain AsyncCompletedEventArgs, so its completion
    ''' carries no typed result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub LogoutCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub VersionCompletedEventHandler(ByVal sender As Object, ByVal e As VersionCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub ListEmailToPrintAttachmentsInQueueCompletedEventHandler(ByVal sender As Object, ByVal e As ListEmailToPrintAttachmentsInQueueCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub ListEmailToPrintMessagesInQueueCompletedEventHandler(ByVal sender As Object, ByVal e As ListEmailToPrintMessagesInQueueCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub GetEmailToPrintAttachmentCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmailToPrintAttachmentCompletedEventArgs)
    ''' <summary>
    ''' The args type for this handler matches the operation name, including the UIDL suffix.
    ''' Renaming one side breaks the pairing between the event and its result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub GetEmailToPrintMessageByUIDLCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmailToPrintMessageByUIDLCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub SaveEmailToPrintMessageCompletedEventHandler(ByVal sender As Object, ByVal e As SaveEmailToPrintMessageCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub SaveEmailToPrintAttachmentCompletedEventHandler(ByVal sender As Object, ByVal e As SaveEmailToPrintAttachmentCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub UpdatePrintStatusCompletedEventHandler(ByVal sender As Object, ByVal e As UpdatePrintStatusCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub GetPrintQueueSettingByMailBoxCompletedEventHandler(ByVal sender As Object, ByVal e As GetPrintQueueSettingByMailBoxCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub GetPrintQueueSettingCompletedEventHandler(ByVal sender As Object, ByVal e As GetPrintQueueSettingCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub SavePrintQueueSettingCompletedEventHandler(ByVal sender As Object, ByVal e As SavePrintQueueSettingCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub ListPrintQueueByProductRegistrationIdCompletedEventHandler(ByVal sender As Object, ByVal e As ListPrintQueueByProductRegistrationIdCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>
    Public Delegate Sub SendEmailPrintStatusCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailPrintStatusCompletedEventArgs)

End Namespace
