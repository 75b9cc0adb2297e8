' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): the email-to-print
' SOAP 1.1 service at <RenlaNiaURL>/DesktopModules/Evritia - RenlaNia - EmailToPrint/1.0/PrintQueueServices.asmx,
' with the three operations PrintQueueController calls. Answers are document/literal wrapped as the
' generated proxy (005 Proxy/RenlaNia/EmailToPrint) reads them: wrapper, result and array items in the
' service namespace, the members of EmailToPrintMessage/EmailToPrintAttachment in the types' namespace.
Imports System.Xml

Public Module PrintQueue
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Svc As XNamespace = "http://www.evritia.com/renlania/printqueueservices"
    Private ReadOnly Types As XNamespace = "http://www.printservices.example/queue/printqueueservices"
    Private ReadOnly PrintStatuses As String() = {"InQueue", "Printing", "Printed"}
    Private ReadOnly EmailStatuses As String() = {"EmailInQueue", "EmailNotProcessed", "EmailNoAttachment", "EmailSaveAttachmentFailed", "EmailPrintJobFailed",
                                                  "EmailNoPrinterSpecified", "EmailNoSuchMailbox", "EmailProcessedPrinted", "EmailAttachmentWarning", "EmailSenderEmailNotFound"}

    Private ReadOnly Property Store As Store
        Get
            Return Program.Store
        End Get
    End Property

    Private Class SoapFault
        Inherits Exception
        Public ReadOnly Code As String
        Public Sub New(Code As String, Message As String)
            MyBase.New(Message)
            Me.Code = Code
        End Sub
    End Class

    Public Sub Handle(x As Exchange)
        Dim answer As XElement
        Try
            If x.Method <> "POST" Then Throw New SoapFault("Client", "The service takes SOAP 1.1 POSTs.")
            Dim op As XElement
            Try
                op = XDocument.Parse(x.BodyText()).Root.Elements().First(Function(e) e.Name.LocalName = "Body").Elements().First()
            Catch ex As Exception
                Throw New SoapFault("Client", "The request is not a SOAP envelope.")
            End Try
            If op.Name.Namespace <> Svc Then Throw New SoapFault("Client", "Unknown namespace " & op.Name.NamespaceName & ".")
            SyncLock Store.Lock
                Select Case op.Name.LocalName
                    Case "ListPrintQueueByProductRegistrationId" : answer = ListPrintQueue(x, op)
                    Case "UpdatePrintStatus" : answer = UpdatePrintStatus(op)
                    Case "SendEmailPrintStatus" : answer = SendEmailPrintStatus(op)
                    Case Else : Throw New SoapFault("Client", "The stand-in does not implement " & op.Name.LocalName & ".")
                End Select
            End SyncLock
        Catch f As SoapFault
            Reply(x, 500, New XElement(Soap + "Fault", New XElement("faultcode", "soap:" & f.Code), New XElement("faultstring", f.Message)))
            Return
        End Try
        Reply(x, 200, answer)
    End Sub

    Private Sub Reply(x As Exchange, Status As Integer, Content As XElement)
        Dim env As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap),
                                New XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"),
                                New XAttribute(XNamespace.Xmlns + "xsd", "http://www.w3.org/2001/XMLSchema"),
                                New XElement(Soap + "Body", Content))
        x.Send(Status, "text/xml; charset=utf-8", Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & env.ToString(SaveOptions.DisableFormatting)))
    End Sub

    Private Function Arg(Op As XElement, Name As String) As XElement
        Dim e As XElement = Op.Elements().FirstOrDefault(Function(k) k.Name.LocalName = Name)
        If e Is Nothing Then Throw New SoapFault("Client", Op.Name.LocalName & " needs " & Name & ".")
        Return e
    End Function

    Private Function GuidArg(e As XElement) As Guid
        Dim g As Guid
        If Not Guid.TryParse(e.Value, g) Then Throw New SoapFault("Client", e.Name.LocalName & " is not a Guid.")
        Return g
    End Function

    Private Function Stamp(d As Date) As String
        Return XmlConvert.ToString(d, XmlDateTimeSerializationMode.RoundtripKind)
    End Function

    Private Function Member(Name As String, Value As String) As XElement
        Return If(Value Is Nothing, Nothing, New XElement(Types + Name, Value))
    End Function

    ''' <summary>Messages still in queue for the device: sent to its registration ID, or to its serial
    ''' number (the message is then bound to the registration ID).</summary>
    Private Function ListPrintQueue(x As Exchange, Op As XElement) As XElement
        Dim id As Guid = GuidArg(Arg(Op, "ProductRegistrationId"))
        Dim device As DeviceRec = Nothing
        Store.Devices.TryGetValue(id, device)
        Dim prefix As String = x.Path.Substring(0, x.Path.IndexOf("/DesktopModules/", StringComparison.OrdinalIgnoreCase))
        Dim items As New List(Of XElement)
        For Each m As PrintMessage In Store.PrintMessages.Where(Function(k) k.Status = "EmailInQueue")
            If m.ProductRegistrationId = Guid.Empty AndAlso device IsNot Nothing AndAlso String.Equals(m.SerialNumber, device.SerialNumber, StringComparison.OrdinalIgnoreCase) Then m.ProductRegistrationId = id
            If m.ProductRegistrationId <> id Then Continue For
            items.Add(New XElement(Svc + "EmailToPrintMessage",
                Member("ID", m.ID.ToString()), Member("ProductRegistrationId", m.ProductRegistrationId.ToString()),
                Member("SenderName", m.SenderName), Member("SenderEmail", m.SenderEmail), Member("Header", m.Header),
                Member("Subject", m.Subject), Member("Body", m.Body), Member("EmailDate", Stamp(m.EmailDate)),
                Member("Status", m.Status), Member("UIDL", m.UIDL),
                New XElement(Types + "Attachments", m.Attachments.Select(Function(a) New XElement(Types + "EmailToPrintAttachment",
                    Member("ID", a.ID.ToString()), Member("EmailToPrintMessageId", m.ID.ToString()), Member("FileName", a.FileName),
                    Member("ContentType", a.ContentType), Member("Status", a.Status), Member("StatusDate", Stamp(a.StatusDate)),
                    Member("AttemptCount", a.AttemptCount.ToString()),
                    Member("FileUrl", x.BaseUrl & prefix & "/DesktopModules/Evritia%20-%20RenlaNia%20-%20EmailToPrint/Modules/MFP%20Print%20Queue/MFPPrintQueue.PrintAttachment.ashx?id=" & a.ID.ToString()))))))
        Next
        Return New XElement(Svc + "ListPrintQueueByProductRegistrationIdResponse", New XElement(Svc + "ListPrintQueueByProductRegistrationIdResult", items))
    End Function

    ''' <summary>Sets an attachment's print state (Printing counts an attempt); False for an unknown ID.</summary>
    Private Function UpdatePrintStatus(Op As XElement) As XElement
        Dim id As Guid = GuidArg(Arg(Op, "ID"))
        Dim status As String = Arg(Op, "Status").Value.Trim()
        If Not PrintStatuses.Contains(status) Then Throw New SoapFault("Client", "Status '" & status & "' is not a PrintStatus.")
        Dim a As PrintAttachment = Store.PrintMessages.SelectMany(Function(m) m.Attachments).FirstOrDefault(Function(k) k.ID = id)
        If a IsNot Nothing Then
            a.Status = status
            a.StatusDate = Now
            If status = "Printing" Then a.AttemptCount += 1
        End If
        Return New XElement(Svc + "UpdatePrintStatusResponse", New XElement(Svc + "UpdatePrintStatusResult", If(a IsNot Nothing, "true", "false")))
    End Function

    ''' <summary>Records the message's outcome as the agent reports it; returns the ID of that report.</summary>
    Private Function SendEmailPrintStatus(Op As XElement) As XElement
        Dim message As XElement = Arg(Op, "EmailMessage")
        Dim id As Guid = GuidArg(Arg(message, "ID"))
        Dim status As String = Arg(message, "Status").Value.Trim()
        If Not EmailStatuses.Contains(status) Then Throw New SoapFault("Client", "Status '" & status & "' is not an EmailPrintStatus.")
        Dim m As PrintMessage = Store.PrintMessages.FirstOrDefault(Function(k) k.ID = id)
        If m Is Nothing Then Throw New SoapFault("Client", "No message " & id.ToString() & ".")
        m.Status = status
        Dim device As XElement = Op.Elements().FirstOrDefault(Function(k) k.Name.LocalName = "DeviceName")
        Dim report As New JObject From {{"ID", Guid.NewGuid()}, {"DeviceName", If(device Is Nothing, Nothing, device.Value)}, {"Status", status}, {"Date", Now}}
        m.StatusReports.Add(report)
        Return New XElement(Svc + "SendEmailPrintStatusResponse", New XElement(Svc + "SendEmailPrintStatusResult", report("ID").ToString()))
    End Function
End Module
