' Defines the data types and completion-event arguments that an XML web-service client uses to
' exchange e-mail print messages, their attachments and print-queue settings with a print queue
' service. The three entity classes are XML-serializable property bags that share a Guid ID from
' DataEntityBase. An EmailToPrintMessage carries its EmailToPrintAttachment objects in an array,
' and each attachment also holds a message Guid of its own. Each CompletedEventArgs class wraps
' the object array produced when an asynchronous call finishes. Its Result property first rethrows
' any stored error or cancellation, then casts the first array element to the operation's return
' type. None of the types validate the values they hold.
Namespace Proxy.RenlaNia.EmailToPrint

	'''<remarks/>
	<System.SerializableAttribute(),
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code"),
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.printservices.example/queue/printqueueservices")>
	Public Class EmailToPrintMessage
		Inherits DataEntityBase

		''' <summary>
		''' Guid.Empty until assigned; the setter stores any Guid without checking it.
		''' </summary>
		Private productRegistrationIdField As System.Guid

		Private senderNameField As String

		Private senderEmailField As String

		Private headerField As String

		Private subjectField As String

		Private bodyField As String

		''' <summary>
		''' Date.MinValue when never assigned, so an unset date can only be recognised by comparing
		''' against that value.
		''' </summary>
		Private emailDateField As Date

		''' <summary>
		''' Typed with the EmailPrintStatus enum nested in PrintQueueController, which is a
		''' different enum from the PrintStatus used by attachments, so the two status values cannot
		''' be assigned to each other without a conversion.
		''' </summary>
		Private statusField As PrintQueueController.EmailPrintStatus

		''' <summary>
		''' Kept as an opaque string; a whole EmailToPrintMessage is returned for a UIDL lookup
		''' through GetEmailToPrintMessageByUIDLCompletedEventArgs.
		''' </summary>
		Private uIDLField As String

		''' <summary>
		''' Nothing until assigned; the property returns and stores the same array reference, so
		''' element changes made through the getter affect this message.
		''' </summary>
		Private attachmentsField() As EmailToPrintAttachment

		Public Sub New()
			MyBase.New()
		End Sub

		'''<remarks/>
		Public Property ProductRegistrationId() As System.Guid
			Get
				Return Me.productRegistrationIdField
			End Get
			Set(ByVal value As System.Guid)
				Me.productRegistrationIdField = value
			End Set
		End Property

		'''<remarks/>
		Public Property SenderName() As String
			Get
				Return Me.senderNameField
			End Get
			Set(ByVal value As String)
				Me.senderNameField = value
			End Set
		End Property

		'''<remarks/>
		Public Property SenderEmail() As String
			Get
				Return Me.senderEmailField
			End Get
			Set(ByVal value As String)
				Me.senderEmailField = value
			End Set
		End Property

		'''<remarks/>
		Public Property Header() As String
			Get
				Return Me.headerField
			End Get
			Set(ByVal value As String)
				Me.headerField = value
			End Set
		End Property

		'''<remarks/>
		Public Property Subject() As String
			Get
				Return Me.subjectField
			End Get
			Set(ByVal value As String)
				Me.subjectField = value
			End Set
		End Property

		'''<remarks/>
		Public Property Body() As String
			Get
				Return Me.bodyField
			End Get
			Set(ByVal value As String)
				Me.bodyField = value
			End Set
		End Property

		'''<remarks/>
		Public Property EmailDate() As Date
			Get
				Return Me.emailDateField
			End Get
			Set(ByVal value As Date)
				Me.emailDateField = value
			End Set
		End Property

		'''<remarks/>
		Public Property Status() As PrintQueueController.EmailPrintStatus
			Get
				Return Me.statusField
			End Get
			Set(ByVal value As PrintQueueController.EmailPrintStatus)
				Me.statusField = value
			End Set
		End Property

		'''<remarks/>
		Public Property UIDL() As String
			Get
				Return Me.uIDLField
			End Get
			Set(ByVal value As String)
				Me.uIDLField = value
			End Set
		End Property

		'''<remarks/>
		Public Property Attachments() As EmailToPrintAttachment()
			Get
				Return Me.attachmentsField
			End Get
			Set(ByVal value As EmailToPrintAttachment())
				Me.attachmentsField = value
			End Set
		End Property
	End Class

	'''<remarks/>
	<System.SerializableAttribute(),
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code"),
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.printservices.example/queue/printqueueservices")>
	Public Class EmailToPrintAttachment
		Inherits DataEntityBase

		''' <summary>
		''' Set by callers. Nothing in this class ties it to any EmailToPrintMessage.ID, so keeping
		''' the two consistent is up to the code that fills both.
		''' </summary>
		Private emailToPrintMessageIdField As System.Guid

		Private fileNameField As String

		Private contentTypeField As String

		''' <summary>
		''' Uses PrintQueueController.PrintStatus, not the EmailPrintStatus of the owning message.
		''' </summary>
		Private statusField As PrintQueueController.PrintStatus

		''' <summary>
		''' Date.MinValue until assigned; it does not change when Status changes, because both
		''' setters only store their value.
		''' </summary>
		Private statusDateField As Date

		''' <summary>
		''' Plain Integer with no range check. Any increment is done by callers, and under default
		''' VB overflow checking it would throw OverflowException past Integer.MaxValue.
		''' </summary>
		Private attemptCountField As Integer

		''' <summary>
		''' Stored exactly as given; it is not parsed or checked as a URL here.
		''' </summary>
		Private fileUrlField As String

		Public Sub New()
			MyBase.New()
		End Sub

		'''<remarks/>
		Public Property EmailToPrintMessageId() As System.Guid
			Get
				Return Me.emailToPrintMessageIdField
			End Get
			Set(ByVal value As System.Guid)
				Me.emailToPrintMessageIdField = value
			End Set
		End Property

		'''<remarks/>
		Public Property FileName() As String
			Get
				Return Me.fileNameField
			End Get
			Set(ByVal value As String)
				Me.fileNameField = value
			End Set
		End Property

		'''<remarks/>
		Public Property ContentType() As String
			Get
				Return Me.contentTypeField
			End Get
			Set(ByVal value As String)
				Me.contentTypeField = value
			End Set
		End Property

		'''<remarks/>
		Public Property Status() As PrintQueueController.PrintStatus
			Get
				Return Me.statusField
			End Get
			Set(ByVal value As PrintQueueController.PrintStatus)
				Me.statusField = value
			End Set
		End Property

		'''<remarks/>
		Public Property StatusDate() As Date
			Get
				Return Me.statusDateField
			End Get
			Set(ByVal value As Date)
				Me.statusDateField = value
			End Set
		End Property

		'''<remarks/>
		Public Property AttemptCount() As Integer
			Get
				Return Me.attemptCountField
			End Get
			Set(ByVal value As Integer)
				Me.attemptCountField = value
			End Set
		End Property

		'''<remarks/>
		Public Property FileUrl() As String
			Get
				Return Me.fileUrlField
			End Get
			Set(ByVal value As String)
				Me.fileUrlField = value
			End Set
		End Property
	End Class

	'''<remarks/>
	<System.SerializableAttribute(),
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PrintQueueSetting)),
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(EmailToPrintAttachment)),
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(EmailToPrintMessage)),
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code"),
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.printservices.example/queue/printqueueservices")>
	Public Class DataEntityBase

		''' <summary>
		''' Single identity field inherited by PrintQueueSetting, EmailToPrintAttachment and
		''' EmailToPrintMessage, and Guid.Empty until assigned. The XmlInclude attributes on this
		''' class let XmlSerializer handle those three derived types wherever a DataEntityBase is
		''' declared.
		''' </summary>
		Private idField As System.Guid

		Public Sub New()
			MyBase.New()
		End Sub

		'''<remarks/>
		Public Property ID() As System.Guid
			Get
				Return Me.idField
			End Get
			Set(ByVal value As System.Guid)
				Me.idField = value
			End Set
		End Property
	End Class

	'''<remarks/>
	<System.SerializableAttribute(),
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code"),
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.printservices.example/queue/printqueueservices")>
	Public Class PrintQueueSetting
		Inherits DataEntityBase

		Private mailBoxField As String

		Private printerDirectionsField As String

		Private mapDirectionsField As String

		Private productNameField As String

		Private accessCodeField As String

		''' <summary>
		''' Held independently of AccessCode; nothing here compares it with the current time, so any
		''' expiry check must be made by the caller.
		''' </summary>
		Private accessCodeExpiryDateField As Date

		Public Sub New()
			MyBase.New()
		End Sub

		'''<remarks/>
		Public Property MailBox() As String
			Get
				Return Me.mailBoxField
			End Get
			Set(ByVal value As String)
				Me.mailBoxField = value
			End Set
		End Property

		'''<remarks/>
		Public Property PrinterDirections() As String
			Get
				Return Me.printerDirectionsField
			End Get
			Set(ByVal value As String)
				Me.printerDirectionsField = value
			End Set
		End Property

		'''<remarks/>
		Public Property MapDirections() As String
			Get
				Return Me.mapDirectionsField
			End Get
			Set(ByVal value As String)
				Me.mapDirectionsField = value
			End Set
		End Property

		'''<remarks/>
		Public Property ProductName() As String
			Get
				Return Me.productNameField
			End Get
			Set(ByVal value As String)
				Me.productNameField = value
			End Set
		End Property

		'''<remarks/>
		Public Property AccessCode() As String
			Get
				Return Me.accessCodeField
			End Get
			Set(ByVal value As String)
				Me.accessCodeField = value
			End Set
		End Property

		'''<remarks/>
		Public Property AccessCodeExpiryDate() As Date
			Get
				Return Me.accessCodeExpiryDateField
			End Get
			Set(ByVal value As Date)
				Me.accessCodeExpiryDateField = value
			End Set
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class VersionCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		''' <summary>
		''' Raw outputs of the finished call; Result reads only element 0 and ignores the rest.
		''' </summary>
		Private results() As Object

		''' <summary>
		''' Friend, so only code in this assembly can create it; the base constructor stores the
		''' error, cancellation flag and caller token that RaiseExceptionIfNecessary and UserState
		''' later use.
		''' </summary>
		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As String
			Get
				' Throws when the call failed or was cancelled, so reading Result never yields a
				' value from an unsuccessful call.
				Me.RaiseExceptionIfNecessary()
				' A String element is returned as is; if the results array itself is Nothing,
				' indexing it throws NullReferenceException.
				Return CType(Me.results(0), String)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class LogonCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		''' <summary>
		''' Same layout as the other completion classes: element 0 carries the return value.
		''' </summary>
		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As Integer
			Get
				' Must run before the cast, otherwise a failed call would surface as a confusing
				' cast or index error instead of the real exception.
				Me.RaiseExceptionIfNecessary()
				' CType from Object goes through VB conversion rules, so a boxed numeric or
				' numeric string is converted to Integer rather than rejected.
				Return CType(Me.results(0), Integer)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class GetEmailToPrintMessageByUIDLCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As EmailToPrintMessage
			Get
				' Rethrows a stored Error wrapped in TargetInvocationException, or throws
				' InvalidOperationException when Cancelled is set.
				Me.RaiseExceptionIfNecessary()
				' A Nothing element comes back as Nothing, so callers must handle a missing
				' message.
				Return CType(Me.results(0), EmailToPrintMessage)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class ListEmailToPrintMessagesInQueueCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As EmailToPrintMessage()
			Get
				' Checks the error and cancellation state first, so the array cast is only reached
				' after a successful call.
				Me.RaiseExceptionIfNecessary()
				' The array is returned as stored, so it may be Nothing or empty; the messages
				' inside are the deserialized objects, not copies.
				Return CType(Me.results(0), EmailToPrintMessage())
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class ListPrintQueueByProductRegistrationIdCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As EmailToPrintMessage()
			Get
				' Rethrows a failure or cancellation before any queue data is read.
				Me.RaiseExceptionIfNecessary()
				' Same return type as the in-queue listing above, but produced by a different
				' service call; an empty array and Nothing both mean no entries to process.
				Return CType(Me.results(0), EmailToPrintMessage())
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class SaveEmailToPrintMessageCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As System.Guid
			Get
				' Rethrows a failure or cancellation before the Guid is unboxed.
				Me.RaiseExceptionIfNecessary()
				' Unboxes the Guid; an element of another type raises InvalidCastException.
				Return CType(Me.results(0), System.Guid)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class GetEmailToPrintAttachmentCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As EmailToPrintAttachment
			Get
				Me.RaiseExceptionIfNecessary()
				' A Nothing element yields Nothing, so callers must test the attachment before
				' reading its fields.
				Return CType(Me.results(0), EmailToPrintAttachment)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class ListEmailToPrintAttachmentsInQueueCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As EmailToPrintAttachment()
			Get
				Me.RaiseExceptionIfNecessary()
				' Returns the stored array reference, which may be Nothing or have zero length.
				Return CType(Me.results(0), EmailToPrintAttachment())
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class SaveEmailToPrintAttachmentCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As System.Guid
			Get
				' Rethrows a failure or cancellation first, so a save that failed does not return
				' a Guid.
				Me.RaiseExceptionIfNecessary()
				' Unboxes the Guid returned by the save call.
				Return CType(Me.results(0), System.Guid)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class GetPrintQueueSettingCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As PrintQueueSetting
			Get
				Me.RaiseExceptionIfNecessary()
				' The setting comes back as Nothing when the element is Nothing.
				Return CType(Me.results(0), PrintQueueSetting)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class GetPrintQueueSettingByMailBoxCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As PrintQueueSetting
			Get
				' Rethrows a failure or cancellation before the lookup result is read.
				Me.RaiseExceptionIfNecessary()
				' Returns the same PrintQueueSetting type as
				' GetPrintQueueSettingCompletedEventArgs; only the originating call differs.
				Return CType(Me.results(0), PrintQueueSetting)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class SavePrintQueueSettingCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As System.Guid
			Get
				' Rethrows a failure or cancellation before the Guid is unboxed.
				Me.RaiseExceptionIfNecessary()
				' Unboxes the Guid returned by the settings save.
				Return CType(Me.results(0), System.Guid)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class UpdatePrintStatusCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As Boolean
			Get
				' Rethrows a failure or cancellation, so False here always comes from the
				' service's answer, not from a failed call.
				Me.RaiseExceptionIfNecessary()
				' CType to Boolean follows VB conversion rules, so boxed numbers or "True"/"False"
				' strings are also accepted.
				Return CType(Me.results(0), Boolean)
			End Get
		End Property
	End Class

	'''<remarks/>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),
	 System.Diagnostics.DebuggerStepThroughAttribute(),
	 System.ComponentModel.DesignerCategoryAttribute("code")>
	Public Class SendEmailPrintStatusCompletedEventArgs
		Inherits System.ComponentModel.AsyncCompletedEventArgs

		Private results() As Object

		Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
			MyBase.New(exception, cancelled, userState)
			Me.results = results
		End Sub

		'''<remarks/>
		Public ReadOnly Property Result() As System.Guid
			Get
				' Rethrows a failure or cancellation before the Guid is unboxed.
				Me.RaiseExceptionIfNecessary()
				' The status-send call returns a Guid rather than a Boolean, unlike
				' UpdatePrintStatus.
				Return CType(Me.results(0), System.Guid)
			End Get
		End Property
	End Class

End Namespace
