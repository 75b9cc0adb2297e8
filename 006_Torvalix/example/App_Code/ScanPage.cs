// The example's scan page: the page a device's browser opens with DeviceId and UISessionId.
// GET shows the session and device SessionModule bound the request to and where scans are
// delivered; POST scans for that session, keeping each delivered document in App_Data/scans.
using System;
using System.IO;
using System.Web;
using System.Web.SessionState;

using Torvalix.BusinessObjects;
using Torvalix.BusinessObjects.Common;
using Torvalix.BusinessObjects.Documents;
using Torvalix.BusinessObjects.Job;

public class ScanPage : IHttpHandler, IRequiresSessionState
{
	public bool IsReusable
	{
		get { return true; }
	}

	public void ProcessRequest(HttpContext context)
	{
		OsaSessionState session = OsaSessionState.CurrentSession;
		if (session == null)
		{
			throw new HttpException(400, "Open this page from a device, with DeviceId and UISessionId.");
		}
		OsaScanJob job = new OsaScanJob(session);
		context.Response.ContentType = "text/plain";
		context.Response.Write("session " + session.UISessionId + " on device " + session.DeviceID + "\n");
		context.Response.Write("scans go by " + job.TransferMethod.GetType().Name + " to " + job.TransferMethod.Service.PathToFile + "\n");
		if (context.Request.HttpMethod != "POST")
		{
			return;
		}

		string folder = Path.Combine(context.Request.PhysicalApplicationPath, "App_Data/scans");
		job.DocumentReady += delegate(object sender, OsaDocumentReadyEventArgs e)
		{
			Directory.CreateDirectory(folder);
			foreach (TorvalixDocument document in e.Documents)
			{
				using (FileStream copy = File.Create(Path.Combine(folder, document.DocumentName)))
				{
					document.DocumentStream.CopyTo(copy);
				}
				document.Delete();
			}
		};
		job.Create(new OsaCredentials(context.Request.Form["AccountId"], null));
		job.Execute();
		context.Response.Write("job " + job.JobId + " executed\n");
	}
}
