/*
 * Block with a read-only kind tag, Default here and changed by subclass constructors such as Image
 * and Separator, plus extra width and extra height values that start at zero.
 */
using System;

namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class Unit:Block
	{
		// Constructors
		
		public Unit()
		{
			_type = UnitType.Default;
			_extraWidth = 0.0f;
			_extraHeight = 0.0f;
		}
		
		
		// Properties
		
		// type
		
		public UnitType Type
		{
			get
			{
				return _type;
			}
		}
		
		
		// extra width
		
		public float ExtraWidth
		{
			get
			{
				return _extraWidth;
			}
			set
			{
				_extraWidth = value;
			}
		}
		
		
		// extra height
		
		public float ExtraHeight
		{
			get
			{
				return _extraHeight;
			}
			set
			{
				_extraHeight = value;
			}
		}
		
		
		// Fields
		
		protected UnitType _type;
		protected float _extraWidth;
		protected float _extraHeight;
		
	}
}
