/*
 * Adds three void operations to the MFPCoreWS SOAP client. NotifyReadEnd and CancelJob act on a
 * job id of the OSA_JOB_ID_TYPE kind that CreateJob returns, and ShowScreen sends a screen URL for
 * a UI session. Each call sends the Security header set on the client. Each passes generic by ref,
 * so the caller's value goes out and the device's reply replaces it.
 */
namespace Torvalix.WebServices.MFPService {
    using System.Web.Services.Description;
    using System.Web.Services.Protocols;
    
    /// <summary>
    /// The rest of the MFPCoreWS client: ending and cancelling a job and showing a page on the
    /// device's panel.
    /// </summary>
    public partial class MFPCoreWS {
        
        /// <summary>
        /// Invoke throws a SoapException when the device answers with a fault, so in that case the
        /// assignment back to generic is never reached and the caller's value stays as it was.
        /// </summary>
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/NotifyReadEnd", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void NotifyReadEnd([System.Xml.Serialization.XmlElementAttribute("job-id")] OSA_JOB_ID_TYPE jobid, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("NotifyReadEnd", new object[] {jobid, generic});
            // With no return value, the reply's generic attribute is the first and only result, so
            // it sits at index 0 rather than 1 as in the methods that return data.
            generic = ((string)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/CancelJob", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void CancelJob([System.Xml.Serialization.XmlElementAttribute("job-id")] OSA_JOB_ID_TYPE jobid, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            object[] results = this.Invoke("CancelJob", new object[] {jobid, generic});
            generic = ((string)(results[0]));
        }
        
        [System.Web.Services.Protocols.SoapHeaderAttribute("Security")]
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute(Ns + "/ShowScreen", RequestNamespace=Ns, ResponseNamespace=Ns, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public void ShowScreen([System.Xml.Serialization.XmlElementAttribute("screen-url")] string screenurl, [System.Xml.Serialization.XmlElementAttribute("ui-session-id")] string uisessionid, [System.Xml.Serialization.XmlAttributeAttribute()] ref string generic) {
            // The argument array must follow the parameter order: screen-url, then ui-session-id,
            // then generic.
            object[] results = this.Invoke("ShowScreen", new object[] {screenurl, uisessionid, generic});
            generic = ((string)(results[0]));
        }
    }
}
