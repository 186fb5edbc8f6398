/*
 * Holds the numeric WMF constants and the objects that Load builds from metafile record data.
 * MetaBitmap reads a bitmap info header, a palette where one is needed, and bottom-up pixel rows
 * into a System.Drawing Bitmap. MetaBrush reads a logical brush record and, for pattern styles,
 * has a nested MetaBitmap read the bitmap that follows from the same reader position. GetBrush
 * then turns the loaded fields into a GDI+ Brush, using the given State for background colour and
 * mode. Each object must be loaded before it is asked for its bitmap or brush, or it returns its
 * defaults.
 */
namespace Obmevel.WMF {
	using System;
	using System.IO;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	
	public class Defs {
		public const uint PlaceableKey =0x9AC6CDD7;
		
		public const int BoldThreshold =600;
		
		public class PenStyle {
			public const int Solid =0x00;
			public const int Dash =0x01;
			public const int Dot =0x02;
			public const int DashDot =0x03;
			public const int DashDotDot =0x04;
			public const int Null =0x05;
		}
		
		public class BrushStyle {
			public const int Solid =0;
			public const int Null =1;
			public const int Hatched =2;
			public const int Pattern =3;
			public const int Indexed =4;
			public const int DIBPattern =5;
			public const int DIBPatternPt =6;
			public const int Pattern8x8 =7;
			public const int DIBPattern8x8 =8;
		}
		
		public class HatchStyle {
			public const int Horizontal =0x0;
			public const int Vertical =0x1;
			public const int ForwardDiagonal =0x2;
			public const int BackwardDiagonal =0x3;
			public const int Cross =0x4;
			public const int DiagonalCross =0x5;
		}
		
		public class FillMode {
			public const int Alternate =0x01;
			public const int Winding =0x02;
		}
		
		public class BackMode {
			public const int Transparent =0x01;
			public const int Opaque =0x02;
		}
		
		public class TextOut {
			public const int Opaque =0x0002;
			public const int Clipped =0x0004;
		}
		
		public class TextAlignment {
			public const int Position =0x0001;
			public const int Right =0x0002;
			public const int Center =0x0006;
			public const int Bottom =0x0008;
			public const int BaseLine =0x0018;
		}
		
		public class FontCharset {
			public const int Greek =0xA2;
			public const int Turkish =0xA3;
			public const int Hebrew =0xB2;
			public const int Arabic =0xB3;
			public const int Baltic =0xBA;
			public const int Russian =0xCC;
			public const int EasternEuropean =0xEE;
			public const int EasternPC437 =0xFE;
		}

		public class Functions {
			public const int Arc =0x0817;
			public const int Chord =0x0830;
			public const int CreateBitmap =0x06FE;
			public const int CreateBitmapIndirect =0x02FD;
			public const int CreateBrushIndirect =0x02FC;
			public const int CreateDIBPatternBrush =0x0142;
			public const int CreateFontIndirect =0x02FB;
			public const int CreatePalette =0x00F7;
			public const int CreatePatternBrush =0x01F9;
			public const int CreatePenIndirect =0x02FA;
			public const int CreateRegion =0x06FF;
			public const int DeleteObject =0x01F0;
			public const int DibStretchBlt =0x0B41;
			public const int Ellipse =0x0418;
			public const int ExtTextOut =0x0A32;
			public const int LineTo =0x0213;
			public const int MoveTo =0x0214;
			public const int OffsetWindowOrg =0x020F;
			public const int Pie =0x081A;
			public const int Polygon =0x0324;
			public const int Polyline =0x0325;
			public const int PolyPolygon =0x0538;
			public const int Rectangle =0x041B;
			public const int RestoreDC =0x0127;
			public const int RoundRect =0x061C;
			public const int SaveDC =0x001E;
			public const int SelectObject =0x012D;
			public const int SetBkColor =0x0201;
			public const int SetBkMode =0x0102;
			public const int SetPixel =0x041F;
			public const int SetPolyFillMode =0x0106;
			public const int SetTextAlign =0x012E;
			public const int SetTextCharExtra =0x0108;
			public const int SetTextColor =0x0209;
			public const int SetWindowExt =0x020C;
			public const int SetWindowOrg =0x020B;
			public const int StretchDIBits =0x0F43;
			public const int TextOut =0x0521;
		}
	}
	
	/// <summary>
	/// Each subclass constructor sets _type; the base Load reads nothing, so a plain MetaObject
	/// leaves the reader where it was.
	/// </summary>
	public class MetaObject {
		protected MetaObjectType _type;
		
		public MetaObject() : base() {
			_type =MetaObjectType.Default;
		}
		
		public MetaObjectType Type {
			get {
				return _type;
			}
		}
		
		public virtual void Load(Reader reader) {
		}
	}
	
	public class MetaBitmap : MetaObject {
		class Header {
			int _size;
			int _width;
			int _height;
			int _planes;
			int _bitCount;
			int _compression;
			int _sizeImage;
			int _xPelsPerMeter;
			int _yPelsPerMeter;
			int _clrUsed;
			int _clrImportant;
			
			public Header() {
				_size =0;
				_width =0;
				_height =0;
				_planes =0;
				_bitCount =0;
				_compression =0;
				_sizeImage =0;
				_xPelsPerMeter =0;
				_yPelsPerMeter =0;
				_clrUsed =0;
				_clrImportant =0;
			}
			
			public int Size {
				get {
					return _size;
				}
				set {
					_size =value;
				}
			}
			
			public int Width {
				get {
					return _width;
				}
				set {
					_width =value;
				}
			}
			
			public int Height {
				get {
					return _height;
				}
				set {
					_height =value;
				}
			}
			
			public int Planes {
				get {
					return _planes;
				}
				set {
					_planes =value;
				}
			}
			
			public int BitCount {
				get {
					return _bitCount;
				}
				set {
					_bitCount =value;
				}
			}
			
			public int Compression {
				get {
					return _compression;
				}
				set {
					_compression =value;
				}
			}
			
			public int SizeImage {
				get {
					return _sizeImage;
				}
				set {
					_sizeImage =value;
				}
			}
			
			public int XPelsPerMeter {
				get {
					return _xPelsPerMeter;
				}
				set {
					_xPelsPerMeter =value;
				}
			}
			
			public int YPelsPerMeter {
				get {
					return _yPelsPerMeter;
				}
				set {
					_yPelsPerMeter =value;
				}
			}
			
			public int ClrUsed {
				get {
					return _clrUsed;
				}
				set {
					_clrUsed =value;
				}
			}
			
			public int ClrImportant {
				get {
					return _clrImportant;
				}
				set {
					_clrImportant =value;
				}
			}
			
			/// <summary>
			/// Reads 40 bytes in the field order shown below. Width and height below 1 are raised
			/// to 1, so a zero or negative height becomes a single row.
			/// </summary>
			public void Load(Reader reader) {
				//typedef struct tagBITMAPINFOHEADER{
				//	DWORD biSize;
				//	LONG biWidth;
				//	LONG biHeight;
				//	WORD biPlanes;
				//	WORD biBitCount
				//	DWORD biCompression;
				//	DWORD biSizeImage;
				//	LONG biXPelsPerMeter;
				//	LONG biYPelsPerMeter;
				//	DWORD biClrUsed;
				//	DWORD biClrImportant;
				//} BITMAPINFOHEADER, *PBITMAPINFOHEADER;
				
				_size =reader.ReadInt();
				
				_width =reader.ReadInt();
				_height =reader.ReadInt();
				
				// Planes and BitCount are 16-bit fields, so they are read with ReadShort between
				// the 32-bit reads.
				_planes =reader.ReadShort();
				_bitCount =reader.ReadShort();
				_compression =reader.ReadInt();
				_sizeImage =reader.ReadInt();
				_xPelsPerMeter =reader.ReadInt();
				_yPelsPerMeter =reader.ReadInt();
				_clrUsed =reader.ReadInt();
				_clrImportant =reader.ReadInt();
				
				if(_width <1) {
					_width =1;
				}
				if(_height <1) {
					_height =1;
				}
			}

		}
		
		/// <summary>
		/// Stays null until Load runs.
		/// </summary>
		Bitmap _bitmap;

		public MetaBitmap() {
			_type =MetaObjectType.Bitmap;
			_bitmap =null;
		}
		
		/// <summary>
		/// A bit count other than 1, 8 or 24 reads no pixels and leaves the new bitmap blank.
		/// </summary>
		public override void Load(Reader reader) {
			Header header =new Header();
			header.Load(reader);

			int width =header.Width;
			int height =header.Height;

			// Each row is padded to a multiple of 4 bytes. For example, width 10 at 24 bits gives
			// (240+31)/32*4 = 32 bytes. A bit count of 0 is counted as 1, and the long arithmetic
			// keeps large widths from overflowing.
			long stride =((((long) width) *Math.Max(header.BitCount,1) +31) /32) *4;
			// Fails before the Bitmap is allocated if fewer than height*stride bytes remain in the
			// stream.
			CheckAvailable(reader,height,stride);

			_bitmap =new Bitmap(width,height);
			
			switch(header.BitCount) {
				case 1:
					Color color0,color1;

					// Two palette entries: set bits draw color1 and clear bits draw color0.
					color0 =reader.ReadColor();
					color1 =reader.ReadColor();

					// For example, width 10 uses 2 data bytes per row and needs 2 padding bytes to
					// reach 4.
					int packed =(width +7) /8;
					int align =(((packed +3) /4) *4) - packed;

					// The most significant bit is tested, then p is shifted left, so pixels come
					// from each byte's high bit first.
					byte bit =0x80;
					
					// Rows are stored bottom-up, so decoding starts at the last image row.
					for(int v =height -1;v >= 0;v--) {
						for(int h =0;h <width;) {
							byte mask =0x00;
							byte p =(byte) reader.ReadByte();
							// mask counts the bits taken from the current byte. The h < width test
							// stops the loop early, so the unused low bits of a row's final byte
							// are ignored.
							while(mask < 0x08 && h < width) {
								if((p & bit) == bit) {
									_bitmap.SetPixel(h,v,color1);
								} else {
									_bitmap.SetPixel(h,v,color0);
								}
								
								p <<=1;
								mask++; h++;
							}
						}
						
						// Skips the row padding by moving the stream position rather than reading
						// it.
						reader.Stream.Position +=align;
					}
					
					break;
				
				case 8:
					// One palette index per pixel; width 5 needs 3 padding bytes.
					int pBytes =width;
					int aBytes =(((pBytes +3) /4) *4) -pBytes;
					
					// A ClrUsed of 0 means the full 256-entry palette.
					int colorCount =header.ClrUsed;
					if(colorCount ==0) {
						colorCount =256;
					}
					CheckAvailable(reader,colorCount,1);
					
					Color[] dict =new Color[colorCount];
					for(int i =0;i <colorCount;i++) {
						dict[i] =reader.ReadColor();
					}

					for(int v =height -1;v >= 0;v--) {
						for(int h =0;h <width;h++) {
							// A negative result from ReadByte becomes index 0, and an index past
							// the palette is clamped to the last entry.
							int index =reader.ReadByte(); if(index < 0) { index=0x00; }
								   if(index > (colorCount -1)) { index =(colorCount -1); }
							
							Color color =dict[index];
							_bitmap.SetPixel(h,v,color);
						}
						
						reader.Stream.Position +=aBytes;
					}
					
					break;

				case 24:
					// Three bytes per pixel, stored blue, green, red; width 5 gives 15 bytes and 1
					// padding byte.
					pBytes =width *3;
					aBytes =(((pBytes +3) /4) *4) -pBytes;

					for(int v =height -1;v >= 0;v--) {
						for(int h =0;h <width;h++) {
							int b =reader.ReadByte();
							int g =reader.ReadByte();
							int r =reader.ReadByte();
							
							Color color =Color.FromArgb(r,g,b);
							_bitmap.SetPixel(h,v,color);
						}
						
						reader.Stream.Position +=aBytes;
					}
					break;
			}
		}

		/// <summary>
		/// Returns null if Load has not run.
		/// </summary>
		public Bitmap GetBitmap() {
			return _bitmap;
		}

		/// <summary>
		/// Compares count with available/size instead of multiplying, so the check cannot overflow.
		/// For example, with 100 bytes left, size 32 and count 4, 4 &gt; 3 throws. A size of 0
		/// passes any non-negative count.
		/// </summary>
		private static void CheckAvailable(Reader reader,long count,long size) {
			long available =reader.Stream.Length -reader.Stream.Position;
			if(count <0 || size <0 || (size >0 && count >available /size)) {
				throw new InvalidDataException("Bitmap data exceeds the available record data.");
			}
		}
	}

	public class MetaBrush : MetaObject {
		int _style;
		Color _color;
		HatchStyle _hatch;
		Bitmap _bitmap;
		
		/// <summary>
		/// Defaults: a solid-style brush in black with a Cross hatch.
		/// </summary>
		public MetaBrush() {
			_type =MetaObjectType.Brush;
			
			_style =0;
			_color =Color.Black;
			_hatch =HatchStyle.Cross;
			_bitmap =null;
		}
		
		public int Style {
			get {
				return _style;
			}
			set {
				_style =value;
			}
		}
		
		public Color Color {
			get {
				return _color;
			}
			set {
				_color =value;
			}
		}
		
		public HatchStyle Hatch {
			get {
				return _hatch;
			}
			set {
				_hatch =value;
			}
		}
		
		public Bitmap Bitmap {
			get {
				return _bitmap;
			}
			set {
				_bitmap =value;
			}
		}
		
		/// <summary>
		/// Solid, Null and Hatched styles all read a colour and a hatch value. A hatch value
		/// outside the six known codes leaves _hatch unchanged.
		/// </summary>
		public override void Load(Reader reader) {
			//typedef struct _logbrush {
			//	UINT lbStyle;
			//	COLORREF lbColor;
			//	LONG lbHatch;
			//}LOGBRUSH;
			
			_style =reader.ReadShort();
			
			switch(_style) {
				case Defs.BrushStyle.Solid:
				case Defs.BrushStyle.Null:
				case Defs.BrushStyle.Hatched: {
					_color =reader.ReadColor();
					int hatch =reader.ReadShort();
					switch(hatch) {
						case Defs.HatchStyle.Horizontal :
							_hatch =HatchStyle.Horizontal;
							break;
						case Defs.HatchStyle.Vertical :
							_hatch =HatchStyle.Vertical;
							break;
						case Defs.HatchStyle.ForwardDiagonal :
							_hatch =HatchStyle.ForwardDiagonal;
							break;
						case Defs.HatchStyle.BackwardDiagonal :
							_hatch =HatchStyle.BackwardDiagonal;
							break;
						case Defs.HatchStyle.Cross :
							_hatch =HatchStyle.Cross;
							break;
						case Defs.HatchStyle.DiagonalCross :
							_hatch =HatchStyle.DiagonalCross;
							break;
						default :
							break;
					}
				}   break;

				// Falls through to DIBPattern, so both styles read an embedded bitmap.
				case Defs.BrushStyle.Pattern: {
					//typedef struct _logbrush {
					//	UINT lbStyle;
					//	ULONG lbReserved[1];
					//	UINT lbHatch;//HBITMAP
					//}LOGBRUSH;
				}   goto case Defs.BrushStyle.DIBPattern;
				case Defs.BrushStyle.DIBPattern: {
					//typedef struct _logbrush {
					//	UINT lbStyle;
					//	ULONG lbReserved[1];
					//	UINT lbHatch;//HANDLE
					//}LOGBRUSH;
					reader.Stream.Position +=2;
					
					MetaBitmap bitmap =new MetaBitmap();
					bitmap.Load(reader);
					
					_bitmap =bitmap.GetBitmap();
				}   break;
				
				// The 8x8 pattern styles and unknown styles read nothing after the style value.
				default:
				case Defs.BrushStyle.Pattern8x8:
				case Defs.BrushStyle.DIBPattern8x8: {
				}   break;
			}
		}
		
		/// <summary>
		/// Returns null for Null, for unknown or 8x8 styles, and for a pattern brush with no
		/// bitmap, so callers must handle null.
		/// </summary>
		public Brush GetBrush(State state) {
			if(_style ==Defs.BrushStyle.Null) {
				return null;
			}
			if(_style ==Defs.BrushStyle.Solid) {
				return new SolidBrush(_color);
			}
			if(_style ==Defs.BrushStyle.Hatched) {
				Color backColor =Color.White;
				// Any back mode other than Transparent uses the state's BackColor behind the hatch
				// lines; Transparent uses white.
				if(state.BackMode !=Defs.BackMode.Transparent) {
					backColor =state.BackColor;
				}
				return new HatchBrush(_hatch,_color,backColor);
			}
			// A DIB pattern brush also loads a bitmap, so both Pattern and DIBPattern give a
			// TextureBrush.
			if(_style ==Defs.BrushStyle.Pattern || _style ==Defs.BrushStyle.DIBPattern) {
				if(_bitmap ==null) {
					return null;
				}
				return new TextureBrush(_bitmap);
			}
			return null;
		}
	}
}
