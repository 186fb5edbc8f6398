/*
 * Serializes a link action as a PDF dictionary with type Action, subtype URI and the stored
 * address as a string atom. The parameterless constructor starts with an empty address.
 */
using System;

using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	public class URIAction:Action
	{
		private string _uri;
		
		public URIAction()
			: this("")
		{}
		
		public URIAction(string uri)
		{
			_uri = uri;
		}

		public string  URI
		{
			get {return _uri;}
			set {_uri=value;}
		}

		protected override void WriteBody(Writer writer)
		{
			Dictionary dic = new Dictionary();
			dic.WrapBound = 1;
			Dictionary.EntryCollection entries = dic.Content;
			entries.Add(new Name("Type"), new Name("Action"));
			entries.Add(new Name("S"),    new Name("URI"));
			entries.Add(new Name("URI"),  new Atoms.String(_uri));
			dic.Write(writer);
		}
	}
}
