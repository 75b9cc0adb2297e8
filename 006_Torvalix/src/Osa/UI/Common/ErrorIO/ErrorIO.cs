namespace Osa.UI.Common.ErrorIO
{
	using System;
	using System.Web;
	using System.Web.Caching;

	/// <summary>
	/// Where an error is kept for the error page: nowhere, in the session, in the error page's query
	/// string, in the web cache or in a database.
	/// </summary>
	public enum StorageMethodEnum
	{
		DISABLED,
		SESSION,
		QUERY_STRING,
		WEB_CACHE,
		DATABASE,
	}

	/// <summary>
	/// Keeps an error for the error page; Store returns what the error page's URL must carry to find it.
	/// </summary>
	public interface IErrorIOHandler
	{
		void Clear();
		string Store(Exception ex);
	}

	public static class ErrorIOFactory
	{
		/// <summary>
		/// The handler for a storage method; there is no error database, so DATABASE is refused.
		/// </summary>
		public static IErrorIOHandler Create(StorageMethodEnum storageMethod)
		{
			switch (storageMethod)
			{
				case StorageMethodEnum.SESSION:
					return new SessionErrorIO();
				case StorageMethodEnum.QUERY_STRING:
					return new QueryStringErrorIO();
				case StorageMethodEnum.WEB_CACHE:
					return new WebCacheErrorIO();
				default:
					throw new NotSupportedException(storageMethod.ToString());
			}
		}
	}

	/// <summary>
	/// Keeps the error in the current session under "OsaError"; the URL carries nothing.
	/// </summary>
	internal class SessionErrorIO : IErrorIOHandler
	{
		internal const string Key = "OsaError";

		public void Clear()
		{
			HttpContext.Current.Session.Remove(Key);
		}

		public string Store(Exception ex)
		{
			HttpContext.Current.Session[Key] = ex;
			return string.Empty;
		}
	}

	/// <summary>
	/// Carries the error's message in the URL: "?OsaError=message".
	/// </summary>
	internal class QueryStringErrorIO : IErrorIOHandler
	{
		public void Clear()
		{
		}

		public string Store(Exception ex)
		{
			return "?" + SessionErrorIO.Key + "=" + HttpUtility.UrlEncode(ex.Message);
		}
	}

	/// <summary>
	/// Keeps the error in the web cache for an hour under a new id; the URL carries "?OsaErrorId=id".
	/// </summary>
	internal class WebCacheErrorIO : IErrorIOHandler
	{
		public void Clear()
		{
			string id = HttpContext.Current.Request.QueryString[SessionErrorIO.Key + "Id"];
			if (id != null)
			{
				HttpRuntime.Cache.Remove(SessionErrorIO.Key + id);
			}
		}

		public string Store(Exception ex)
		{
			string id = Guid.NewGuid().ToString("N");
			HttpRuntime.Cache.Insert(SessionErrorIO.Key + id, ex, null, DateTime.Now.AddHours(1), Cache.NoSlidingExpiration);
			return "?" + SessionErrorIO.Key + "Id=" + id;
		}
	}
}
