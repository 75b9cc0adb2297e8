namespace Torvalix.BusinessObjects
{
	using System;

	/// <summary>
	/// The part's messages by key (e.g. "Exception.InvalidAccount"). No message texts are kept:
	/// a message is its key, followed by the values it is formatted with.
	/// </summary>
	internal sealed class Resource
	{
		private static readonly Resource _manager = new Resource();

		private Resource()
		{
		}

		public static Resource ResourceManager
		{
			get { return _manager; }
		}

		public string this[string key]
		{
			get { return key; }
		}

		/// <summary>
		/// The message for a key with its values, e.g. "Exception.InvalidAccount: alice".
		/// </summary>
		public string FormatMessage(string key, params object[] args)
		{
			if (args == null || args.Length == 0)
			{
				return key;
			}
			return key + ": " + string.Join(", ", Array.ConvertAll(args, delegate(object arg) { return Convert.ToString(arg); }));
		}
	}
}
