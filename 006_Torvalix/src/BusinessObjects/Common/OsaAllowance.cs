namespace Torvalix.BusinessObjects.Common
{
	using System;
	using System.Collections;
	using System.Collections.Generic;

	/// <summary>
	/// A device's access-control list: for each feature (sys-name), whether it is allowed ("true")
	/// or not; AccountID names the account it was made for.
	/// </summary>
	public class OsaAcl
	{
		private string _accountId;
		private SortedList<string, string> _entries = new SortedList<string, string>();

		public OsaAcl()
		{
		}

		internal OsaAcl(OsaAcl acl)
		{
			_accountId = acl._accountId;
			_entries = new SortedList<string, string>(acl._entries);
		}

		public string AccountID
		{
			get { return _accountId; }
			set { _accountId = value; }
		}

		/// <summary>
		/// Gets or sets the entry of a feature; null when the list has none.
		/// </summary>
		public string this[string sysName]
		{
			get
			{
				string value;
				return _entries.TryGetValue(sysName, out value) ? value : null;
			}
			set { _entries[sysName] = value; }
		}

		internal IDictionary<string, string> Entries
		{
			get { return _entries; }
		}
	}

	/// <summary>
	/// The limits a device keeps for its features.
	/// </summary>
	public class OsaAllowance
	{
		private OsaLimitsFeatures _features = new OsaLimitsFeatures();

		public OsaAllowance()
		{
		}

		/// <summary>
		/// A copy that shares no limits with the allowance it copies.
		/// </summary>
		public OsaAllowance(OsaAllowance allowance)
		{
			foreach (OsaLimitsFeature feature in allowance.LimitsFeatures)
			{
				_features.Add(new OsaLimitsFeature(feature.Name, new OsaLimits(feature.Limits)));
			}
		}

		public OsaLimitsFeatures LimitsFeatures
		{
			get { return _features; }
		}
	}

	/// <summary>
	/// The features of an allowance by name; a feature it has not throws ArgumentException.
	/// </summary>
	public class OsaLimitsFeatures : IEnumerable<OsaLimitsFeature>
	{
		private List<OsaLimitsFeature> _features = new List<OsaLimitsFeature>();

		public int Count
		{
			get { return _features.Count; }
		}

		public OsaLimitsFeature this[FeatureLimitsNameEnum name]
		{
			get
			{
				OsaLimitsFeature feature = _features.Find(delegate(OsaLimitsFeature f) { return f.Name == name; });
				if (feature == null)
				{
					throw new ArgumentException(name.ToString(), "name");
				}
				return feature;
			}
		}

		public void Add(OsaLimitsFeature feature)
		{
			_features.Add(feature);
		}

		public IEnumerator<OsaLimitsFeature> GetEnumerator()
		{
			return _features.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}

	/// <summary>
	/// One feature and its limits.
	/// </summary>
	public class OsaLimitsFeature
	{
		private FeatureLimitsNameEnum _name;
		private OsaLimits _limits;

		public OsaLimitsFeature(FeatureLimitsNameEnum name, OsaLimits limits)
		{
			_name = name;
			_limits = limits;
		}

		public FeatureLimitsNameEnum Name
		{
			get { return _name; }
		}

		public OsaLimits Limits
		{
			get { return _limits; }
			set { _limits = value; }
		}
	}

	/// <summary>
	/// The limits of a feature by name (e.g. "pages" = "100"); a name it has not gives null.
	/// Its enumerator walks a copy, so the limits can be set while they are walked.
	/// </summary>
	public class OsaLimits
	{
		private SortedList _limits = new SortedList();

		public OsaLimits()
		{
		}

		internal OsaLimits(OsaLimits limits)
		{
			if (limits != null)
			{
				_limits = new SortedList(limits._limits);
			}
		}

		public object this[object key]
		{
			get { return _limits[key]; }
			set { _limits[key] = value; }
		}

		public IDictionaryEnumerator GetEnumerator()
		{
			return new SortedList(_limits).GetEnumerator();
		}
	}

	/// <summary>
	/// The settings of a job an authorization is asked for.
	/// </summary>
	public class OsaJobSettings
	{
		private JobModeEnum _jobMode;

		public JobModeEnum JobMode
		{
			get { return _jobMode; }
			set { _jobMode = value; }
		}
	}
}
