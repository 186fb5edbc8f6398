using System;
using System.Drawing;
using System.Globalization;

namespace Obmevel.Utils
{
	/// <summary>
	/// Этот класс состоит из статических методов, которые преобразуют различные типы.
	/// </summary>
	public class Converter
	{
		private static NumberFormatInfo _nfi; 
		private static DateTimeFormatInfo _dtfi; 

		static Converter() 
		{
			// Built with user overrides off and fixed separators so formatting does not depend on
			// the machine's regional settings.
			_nfi = new CultureInfo("en-US",false).NumberFormat;
			_nfi.NumberDecimalSeparator = ".";

			_dtfi = new CultureInfo("en-US",false).DateTimeFormat;
			_dtfi.DateSeparator = "/";
			_dtfi.TimeSeparator = ":";
		}

        /// <summary>
        /// Доступ к глобальному объекту NumberFormatInfo. 
		/// Пример использования: Converter.NumberFormatInfo 
        /// </summary>
        public static NumberFormatInfo NumberFormatInfo
		{
			get
			{
				return _nfi;
			}
		}

        /// <summary>
        /// Доступ к глобальному объекту DateTimeFormatInfo. 
        /// Example: Converter.DateTimeFormatInfo 
        /// </summary>
        public static DateTimeFormatInfo DateTimeFormatInfo
		{
			get
			{
				return _dtfi;
			}
		}


		//************ INT - INT - INT - INT - INT - INT - INT - INT - INT - INT - INT - INT 

		/// <summary>
		/// Этот метод служит для преобразования цифр(числовых, шестнадцатеричных, восьмеричных) 
		/// из поля типа СhаR в число типа Int.
		/// </summary>
		/// <param name="ch">Цифра типа CHAR системы исчесления 8, 10 или 16.</param>
		/// <param name="radix">Система исчесления цифры.</param>
		/// <returns>Цифра типа Int.</returns>
		public static int ToDigit(char ch, int radix) 
		{
			int ret = 0;

			switch(radix) 
			{

				case 8 :

					ret = ch-'0';
					break;
				
				case 10 :

					ret = ch-'0';
					break;
				
				case 16 :

					// Any char that is not 0-9, a-f or A-F yields 0; radix 8 and 10 do no range
					// check at all.
					if (ch >= 48 && ch <= 57) ret = ch-'0';
					else if (ch >= 97 && ch <= 102) ret = ch-'a'+10;
					else if (ch >= 65 && ch <= 70) ret = ch-'A'+10;

					break;
			}

			return ret;
		}

		/// <summary>
		/// Этот метод служит для преобразования цифр(числовых, шестнадцатеричных, восьмеричных) 
		/// из строки(типа String) в число типа Int.
		/// </summary>
		/// <param name="text">Текст с числом типа String.</param>
		/// <returns>Цифра типа Int.</returns>
		public static int ToInt(string text) 
		{
			int srcLen = text.Length;
			int result = 0;
            
			if ( srcLen == 0 ) return 0;
			if ( srcLen == 1 ) return ToDigit(text[0], 10);
			
			int srcPos = 0;
			bool minusSign = false;

			if (text[srcPos] == '-') 
			{
				if ( srcLen == 2 ) return -ToDigit(text[1], 10); 
				minusSign = true;
				srcPos++;
			}
			
			int radix = 10;

			// A leading '0' means octal and "0x" means hex, so "010" parses as 8 and "0x1A" as 26.
			if ( text[srcPos] == '0' ) 
			{
				radix = 8;
				srcPos++;
				if ( text[srcPos] == 'x' ) 
				{
					radix = 16;
					srcPos++;
				}
			}
			
			// Digits accumulate in int and wrap on overflow.
			while( srcPos < srcLen ) 
			{
				char ch = text[srcPos];
				result *= radix;
				result += ToDigit(ch, radix);
				srcPos++;
			}
			
			if ( minusSign ) result = -result;

			return result; 
		}

		/// <summary>
		/// Этот метод служит для преобразования чила типа Int в число типа String(десичное).
		/// </summary>
		/// <param name="value">Число типа Int;</param>
		/// <returns>Строка типа String.</returns>
		public static string ToString(int value) 
		{
			// Int32.MinValue is returned directly because -MinValue overflows back to itself and
			// the loop would never produce its digits.
			if ( value == Int32.MinValue ) return "-2147483648";
			if ( value == Int32.MaxValue ) return "2147483647";
			if ( value == 0 ) return "0";

			// Twelve slots hold ten digits plus a sign.
			int arrLen = 12;
			char[] arr = new char[arrLen];
			bool minusSign = false;
            
			if ( value < 0 ) 
			{
				minusSign = true;
				value = -value;
			}
			
			// Digits are written from the right end, least significant first.
			int arrPos = arrLen-1;
			
			while( value != 0 ) 
			{
				int dig = value%10;
				arr[arrPos] = Defs.Digits[dig];
				arrPos--;
				value /= 10;
			}
			
			if ( minusSign ) 
			{
				arr[arrPos] = '-';
			}
			else 
			{
				arrPos++;
			}

			return new String(arr, arrPos, arrLen-arrPos);
		}

		/// <summary>
		/// Этот метод служит для преобразования чила типа Byte в число типа String(шестнадцатеричное).
		/// </summary>
		/// <param name="b">Число типа Byte;</param>
		/// <returns>Строка типа String.</returns>
		public static string ToHex(byte b) 
		{
			char[] res = new char[2];

			res[0] = Defs.HexDigits[b >> 4];
			res[1] = Defs.HexDigits[b & 0xF];

			return new string(res, 0, 2);
		}

		/// <summary>
		/// Этот метод служит для преобразования чила типа Int в число типа String(шестнадцатеричное).
		/// </summary>
		/// <param name="value">Число типа Int.</param>
		/// <returns>Строка типа String.</returns>
		public static string ToHex(int value) 
		{
			if ( value == 0 ) return "0";
			
			int arrLen = 8;
			char[] arr = new char[arrLen];
			int arrPos = arrLen - 1;
			// Converting to uint makes the shift logical, so negatives print as 8 hex digits: -1
			// gives "FFFFFFFF".
			uint lvalue = (uint)value;

			for (uint i = 16-1;lvalue!=0;lvalue >>= 4) 
			{
				int dig = (int)(lvalue & i);
				arr[arrPos] = Defs.HexDigits[dig];
				arrPos--;
			}
			
			arrPos++;
			
			return new String(arr, arrPos, arrLen-arrPos);
		}

		/// <summary>
		/// Этот метод служит для преобразования чила типа Int в число типа String(восьмиричное).
		/// </summary>
		/// <param name="value">Число типа Int.</param>
		/// <returns>Строка типа String.</returns>
		public static string ToOctal(int value) 
		{
			if ( value == 0 ) return "0";

			int arrLen = 12;
			char[] arr = new char[arrLen];
			int arrPos = arrLen-1;
			// Uint gives 3-bit groups with no sign extension; -1 prints as 11 octal digits.
			uint lvalue = (uint)value;

			for (uint i = 8-1;lvalue!=0;lvalue >>= 3) 
			{
				int dig = (int)(lvalue & i);
				arr[arrPos] = Defs.HexDigits[dig];
				arrPos--;
			}

			arrPos++;

			return new String(arr, arrPos, arrLen-arrPos);
		}

		/// <summary>
		/// Этот метод служит для преобразования чила типа Int в число типа String(двоичное).
		/// </summary>
		/// <param name="value">Число типа Int.</param>
		/// <returns>Строка типа String.</returns>
		public static string ToBin(int value) 
		{
			if ( value == 0 ) return "0";
			
			int arrLen = 32;
			char[] arr = new char[arrLen];
			int arrPos = arrLen-1;
			// Negatives print as their full 32-bit pattern.
			uint lvalue = (uint)value;

			for (uint i = 2-1;lvalue!=0;lvalue >>= 1) 
			{
				int dig = (int)(lvalue & i);
				arr[arrPos] = Defs.HexDigits[dig];
				arrPos--;
			}

			arrPos++;

			return new String(arr, arrPos, arrLen-arrPos);
		}

		//************ FLOAT - FLOAT - FLOAT - FLOAT - FLOAT - FLOAT - FLOAT - FLOAT - FLOAT - FLOAT 

		/// <summary>
		/// Этот метод служит для преобразования чила типа Float в число типа String(десичное) 
		/// с точностью precision после запятой.
		/// </summary>
		/// <param name="value">Число типа Float.</param>
		/// <param name="precision">Точность.</param>
		/// <returns>Строка типа String.</returns>
		public static string ToString(float value, int precision) 
		{
			// Whole values print with no decimal point; otherwise the value is scaled by
			// 10^precision and truncated, so 3.14159 with precision 2 becomes 314.
			if ( value >= int.MaxValue || value <= int.MinValue ) return value.ToString("0", _nfi);
			if ( (int)value == value ) 
			{
				precision = 0;
			}
			else 
			{
				for (int  i = 0; i < precision; i++) 
				{
					if ( Math.Abs(value * 10) >= int.MaxValue ) { precision = i; break; }
					value *= 10;
				}
			}
			
			int ivalue = (int)value;
			// A value that truncates to 0 after scaling prints as "0".
			if ( ivalue == 0 ) return "0";
			
			int arrLen = 20;
			char[] arr = new char[arrLen];
			bool minusSign = false;
			
			if ( ivalue < 0 ) 
			{
				minusSign = true;
				ivalue = -ivalue;
			}
			
			int arrPos = arrLen-1;
			
			while( ivalue != 0 ) 
			{
				int dig = ivalue%10;
				arr[arrPos] = Defs.Digits[dig];
				arrPos--;
				ivalue /= 10;
			}
			
			if ( precision == 0 ) 
			{
				if ( minusSign ) 
				{
					arr[arrPos] = '-';
				}
				else 
				{
					arrPos++;
				}

				return new String(arr, arrPos, arrLen-arrPos);
			}
			
			arrPos++;

			int preLen = arrLen-arrPos;
			int intLen = preLen-precision;
			int rightPrecEnd = arrLen-precision;

			arrLen--;

			// Trailing zeros of the fractional part are trimmed back to the first non-zero digit.
			for ( ; arrLen > rightPrecEnd ; arrLen--) 
			{
				if ( arr[arrLen] != '0' ) break;
			}

			arrLen++;
			
			// When digits exceed the precision there is an integer part: 314 with precision 2
			// becomes "3.14".
			if ( intLen > 0 ) 
			{
				if ( minusSign ) 
				{
					arr[--arrPos] = '-';
					intLen++;
				}
				return new String(arr, arrPos, intLen) + "." + new String(arr, rightPrecEnd, arrLen-rightPrecEnd);
			}
			else 
			{
				// Otherwise zeros are padded to the precision and "0." prefixed: 5 with precision
				// 2 becomes "0.05".
				while(preLen < precision) 
				{
					arr[--arrPos] = '0';
					preLen++;
				}

				arr[--arrPos] = '.';
				arr[--arrPos] = '0';
				
				if ( minusSign ) 
				{
					arr[--arrPos] = '-';
				}

				return new String(arr, arrPos, arrLen-arrPos);
			}
		}

		//************ COLOR - COLOR - COLOR - COLOR - COLOR - COLOR - COLOR - COLOR - COLOR - COLOR 

		/// <summary>
		/// Этот метод служит для преобразования типа System.Drawing.Color в RGB.
		/// </summary>
		/// <param name="color">Цвет формата System.Drawing.Color.</param>
		/// <returns>Возвращает цвет формата RGB(Int).</returns>
		public static int ToRGB(Color color) 
		{
			// Packs as 0xRRGGBB; alpha is dropped.
			int res = color.R;
			res <<= 8;
			res |= color.G;
			res <<= 8;
			res |= color.B;

			return res;
		}

		/// <summary>
		/// Этот метод служит для преобразования типа System.Drawing.Color в ARGB.
		/// </summary>
		/// <param name="color">Цвет формата System.Drawing.Color.</param>
		/// <returns>Возвращает цвет формата ARGB(Int).</returns>
		public static int ToARGB(Color color) 
		{
			// Packs as 0xAARRGGBB; an alpha of 128 or more gives a negative int.
			int res = color.A;
			res <<= 8;
			res |= color.R;
			res <<= 8;
			res |= color.G;
			res <<= 8;
			res |= color.B;

			return res;
		}

		//************ NUMBERING - NUMBERING - NUMBERING - NUMBERING - NUMBERING - NUMBERING - N

		/// <summary>
		/// Этот метод переводит цифры в строку букв.
		/// </summary>
		/// <param name="number">Число типа Int.</param>
		/// <returns>Строка типа String.</returns>
		public static string ToLetterNumber(int number)
		{
			string s = ("");

			// Letter sequence a..z then aa..zz and so on: 1 is "a", 27 is "aa", 28 is "bb". The
			// letter repeats once per extra 26.
			char c = (char)('a' + (number-1)%26);
			s += (c);

			while (number>26)
			{
				number -= 26;
				s += (c);
			}

			return s;
		}

		/// <summary>
		/// Этот метод переводит цифры в римские числа. 
		/// </summary>
		/// <param name="number">Число типа Int.</param>
		/// <returns>Строка типа String.</returns>
		public static string ToRomanNumber(int number)
		{
			string s = ("");

			// Input is clamped to 1..5999 so every digit indexes the Roman tables.
			if (number<1) 
			{
				number = 1;
			}
			if (number>5999) 
			{
				number = 5999;
			}

			// Splits into decimal digits: 1987 gives 1, 9, 8, 7.
			int thousands = (number-number%1000)/1000;

			number %= 1000;

			int hundreds = (number-number%100)/100;

			number %= 100;

			int tens = (number-number%10)/10;
			
			int units = number %10;

			s += (Defs.RomanThousands[thousands]);
			s += (Defs.RomanHundreds[hundreds]);
			s += (Defs.RomanTens[tens]);
			s += (Defs.RomanUnits[units]);

			return s;
		}

		//************ DENSITI - DENSITI - DENSITI - DENSITI - DENSITI - DENSITI - DENSITI - DENS

		/// <summary>
		/// Этот метод переводит твипы в пункты. 20 -> 1 pt.
		/// </summary>
		/// <param name="twips">Число т (типа Float).</param>
		/// <returns>Число п (типа Float).</returns>
		public static float TwipsToPoints(float twips)
		{
			// 20 twips make one point: 240 twips are 12 pt.
			return twips/20f;
		}

		/// <summary>
		/// Этот метод переводит пункты в твипы. 1 pt -> 20.
		/// </summary>
		/// <param name="points">Число п (типа Float).</param>
		/// <returns>Число т (типа Float).</returns>
		public static float PointsToTwips(float points)
		{
			return points * 20f;
		}

		/// <summary>
		/// Этот метод переводит пиксели в пункты. Прим.: 96 px -> 72 pt.
		/// </summary>
		/// <param name="pixels">Число п (типа Float).</param>
		/// <returns>Число т (типа Float).</returns>
		public static float PixelsToPoints(float pixels)
		{
			// Assumes 96 pixels per inch against 72 points per inch: 16 px are 12 pt.
			return pixels/96f*72f;
		}

		/// <summary>
		/// Этот метод переводит пункты в пиксели. Прим.: 72 pt -> 96 px.
		/// </summary>
		/// <param name="points">Число п (типа Float).</param>
		/// <returns>Число т (типа Float).</returns>
		public static float PointsToPixels(float points)
		{
			return points/72f*96f;
		}
	}
}
