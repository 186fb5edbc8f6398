/*
 * Base for the node classes; Type stays Default unless a subclass constructor overwrites _type.
 */
using System;

namespace Obmevel.HTML
{
	public class Element
	{
		protected ElementType _type;
		public ElementType Type
		{
			get
			{
				return this._type;
			}
		}
		public Element()
		{
			this._type = ElementType.Default;
		}
	}
}
