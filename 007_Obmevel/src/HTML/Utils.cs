using System.Drawing;
using System.Globalization;

namespace Obmevel.HTML
{
	/// <summary>
	/// Typed look-up of tag attributes: a missing attribute, or a value that does not read as the
	/// type, gives the default.
	/// </summary>
	public class Utils
	{
		public static NumberFormatInfo NumberFormatInfo
		{
			get { return Obmevel.Utils.Converter.NumberFormatInfo; }
		}

		public static string GetAttribute(StartTag tag, string name, string defaultValue)
		{
			Attribute attribute = tag.Attributes.GetItem(name);
			return attribute == null || attribute.Value == null ? defaultValue : attribute.Value;
		}

		/// <summary>
		/// Reads "#RRGGBB", "#RGB" or a colour name.
		/// </summary>
		public static Color GetAttribute(StartTag tag, string name, Color defaultValue)
		{
			string value = GetAttribute(tag, name, (string)null);
			if (value == null || value.Length == 0) return defaultValue;
			try
			{
				return ColorTranslator.FromHtml(value);
			}
			catch (System.Exception)
			{
				return defaultValue;
			}
		}

		public static float GetAttribute(StartTag tag, string name, float defaultValue)
		{
			float result;
			string value = GetAttribute(tag, name, (string)null);
			return float.TryParse(value, NumberStyles.Float, NumberFormatInfo, out result) ? result : defaultValue;
		}
	}
}
