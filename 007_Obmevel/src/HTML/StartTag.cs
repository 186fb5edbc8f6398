namespace Obmevel.HTML
{
	/// <summary>
	/// Opening tag with its attributes, looked up by name without regard to case.
	/// </summary>
	public class StartTag : Element
	{
		private string _name;
		private AttributeCollection _attributes;

		public StartTag(string name)
		{
			this._type = ElementType.StartTag;
			this._name = name;
			this._attributes = new AttributeCollection();
		}

		public string Name
		{
			get { return this._name; }
		}

		public AttributeCollection Attributes
		{
			get { return this._attributes; }
		}
	}

	/// <summary>
	/// Name and value of a tag attribute; an attribute given without value has the value "".
	/// </summary>
	public class Attribute
	{
		private string _name;
		private string _value;

		public Attribute(string name, string value)
		{
			this._name = name;
			this._value = value;
		}

		public string Name
		{
			get { return this._name; }
		}

		public string Value
		{
			get { return this._value; }
		}
	}

	/// <summary>
	/// A run of white space between content.
	/// </summary>
	public class WhiteSpace : Element
	{
		public WhiteSpace()
		{
			this._type = ElementType.WhiteSpace;
		}
	}
}
