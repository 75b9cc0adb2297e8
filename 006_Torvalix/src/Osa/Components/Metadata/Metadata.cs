namespace Osa.Components.Metadata
{
	using System;
	using System.Collections.Generic;

	/// <summary>
	/// One named entry of a job's settings, as the device describes them (a property or a complex
	/// of properties, named by its sys-name).
	/// </summary>
	public abstract class MetadataBase
	{
		private string _name;

		protected MetadataBase(string name)
		{
			_name = name;
		}

		/// <summary>
		/// Gets the sys-name of the entry.
		/// </summary>
		public string Name
		{
			get { return _name; }
		}

		/// <summary>
		/// Returns a copy that shares nothing with this entry.
		/// </summary>
		public abstract MetadataBase Copy();
	}

	/// <summary>
	/// A property holding a string value.
	/// </summary>
	public class MetadataString : MetadataBase
	{
		private string _value;

		public MetadataString(string name, string value) : base(name)
		{
			_value = value;
		}

		public virtual string StringValue
		{
			get { return _value; }
			set { _value = value; }
		}

		public override MetadataBase Copy()
		{
			return new MetadataString(Name, _value);
		}
	}

	/// <summary>
	/// A property whose value is one of the values the device allows; a value outside them is
	/// refused.
	/// </summary>
	public class MetadataStringChoice : MetadataString
	{
		private string[] _choices;

		public MetadataStringChoice(string name, string value, string[] choices) : base(name, value)
		{
			_choices = choices;
		}

		/// <summary>
		/// Gets the chosen value.
		/// </summary>
		public string Value
		{
			get { return StringValue; }
		}

		public override string StringValue
		{
			get { return base.StringValue; }
			set
			{
				if (_choices != null && _choices.Length > 0 && Array.IndexOf(_choices, value) < 0)
				{
					throw new ArgumentOutOfRangeException("value", value, Name + ": " + string.Join(", ", _choices));
				}
				base.StringValue = value;
			}
		}

		public override MetadataBase Copy()
		{
			return new MetadataStringChoice(Name, StringValue, _choices);
		}
	}

	/// <summary>
	/// A property the device allows only "true" or "false" for.
	/// </summary>
	public class MetadataBool : MetadataBase
	{
		private bool _value;

		public MetadataBool(string name, bool value) : base(name)
		{
			_value = value;
		}

		public bool Value
		{
			get { return _value; }
			set { _value = value; }
		}

		public override MetadataBase Copy()
		{
			return new MetadataBool(Name, _value);
		}
	}

	/// <summary>
	/// A complex: its entries in order, reached by position or, as a list, by sys-name (an unknown
	/// sys-name gives an empty list).
	/// </summary>
	public class MetadataCollection : MetadataBase
	{
		private List<MetadataBase> _items = new List<MetadataBase>();

		public MetadataCollection(string name) : base(name)
		{
		}

		public int Count
		{
			get { return _items.Count; }
		}

		public MetadataBase this[int index]
		{
			get { return _items[index]; }
		}

		public List<MetadataBase> this[string name]
		{
			get { return _items.FindAll(delegate(MetadataBase item) { return item.Name == name; }); }
		}

		public void Add(MetadataBase item)
		{
			_items.Add(item);
		}

		public override MetadataBase Copy()
		{
			MetadataCollection copy = new MetadataCollection(Name);
			foreach (MetadataBase item in _items)
			{
				copy.Add(item.Copy());
			}
			return copy;
		}
	}
}
