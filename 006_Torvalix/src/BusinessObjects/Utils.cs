namespace Torvalix.BusinessObjects
{
	using System;
	using System.IO;
	using System.Net;
	using System.Web;

	internal static class Utils
	{
		/// <summary>
		/// The IP address in a server variable of the current request (REMOTE_ADDR, LOCAL_ADDR), an
		/// IPv4 address mapped into IPv6 given as IPv4; empty outside a request.
		/// </summary>
		public static string GetIPAddressFromServerVariables(string name)
		{
			HttpContext context = HttpContext.Current;
			if (context == null)
			{
				return string.Empty;
			}
			string value = context.Request.ServerVariables[name];
			IPAddress address;
			if (IPAddress.TryParse(value, out address) && address.IsIPv4MappedToIPv6)
			{
				return address.MapToIPv4().ToString();
			}
			return value ?? string.Empty;
		}
	}

	internal static class StreamUtility
	{
		/// <summary>
		/// Writes a stream, from its current position, to a new temporary file and returns its path.
		/// </summary>
		public static string StreamToFile(Stream stream)
		{
			string path = Path.GetTempFileName();
			using (FileStream file = new FileStream(path, FileMode.Create, FileAccess.Write))
			{
				stream.CopyTo(file);
			}
			return path;
		}
	}
}
