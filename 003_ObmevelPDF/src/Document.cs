/*
 * Builds a PDF file in memory and writes it to a stream. Add gives each object the next serial id
 * and a link back to this document, then lets the object register dependents through AddNotify.
 * The Get and Register methods first ask a cache keyed on their inputs and only create, number and
 * add a resource when nothing is found. Generate writes the header, then the added objects in the
 * order they were added while recording their byte offsets, then the cross-reference table and
 * trailer. It finally clears the fields, so one instance produces one file.
 */
namespace Obmevel.PDF
{
    using System.IO;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using Obmevel.Collections;
    using Obmevel.PDF.Resources;
    using Obmevel.Drawing;
    using Obmevel.Drawing.Imaging.Compressors;
    using Obmevel.Drawing.Imaging.Converters;
    using Obmevel.Compression.Flate;
    using Obmevel.Encoding.Ascii85;
    using Obmevel.TTF;

    public class Document
    {
        private Options _options;
        private Permissions _permissions;
        /// <summary>
        /// Lowercase family names, exposed through BasicFonts.
        /// </summary>
        private StringArray _basicFonts;
        private Catalog _catalog;
        private Info _info;
        private Encrypt _encrypt;
        private Pages _pages;
        private Outline _outlines;
        private ViewerPreferences _vp;
        private Metadata _metadata;
        /// <summary>
        /// Last id handed out by Add, so ids start at 1; entry 0 of the cross-reference table is
        /// the free-list head written by Generate.
        /// </summary>
        private int _serialId;
        /// <summary>
        /// Every added object in Add order, which is also the order Generate writes them and lists
        /// them in the cross-reference table.
        /// </summary>
        private ObjectCollection _content;
        /// <summary>
        /// Per-kind resource counters: slot 0 fonts, 1 images, 2 ExtGStates, 3 patterns (shading
        /// and tiling share it), 4 templates. Each starts at 0, so the first resource of a kind
        /// gets index 1.
        /// </summary>
        private int[] _indexes;
        private Resources.FontManager _fontManager;
        private Resources.ImageManager _imageManager;
        private Resources.ExtGStateManager _egStateManager;
        private Resources.PatternManager _patternManager;
        private Resources.URIManager _uriManager;
        private Resources.StreamManager _streamManager;
        /// <summary>
        /// Distinct font resources, searched by InternalName so that two requests yielding the same
        /// internal name share one resource; Generate embeds those flagged Embeded.
        /// </summary>
        private FontCollection _fonts;
        /// <summary>
        /// Used as a set: each template is stored as both its own key and value.
        /// </summary>
        private System.Collections.Hashtable _templates;
        private Engine _compressor;
        private Encoder _encoder;
        private Encryptor _encryptor;

        public Document()
        {
            _options = new Options();
            _permissions = new Permissions();

            _basicFonts = new StringArray(25);
            _basicFonts.Add("arial");
            _basicFonts.Add("arial black");
            _basicFonts.Add("arial narrow");
            _basicFonts.Add("book antiqua");
            _basicFonts.Add("bookman old style");
            _basicFonts.Add("century gothic");
            _basicFonts.Add("century schoolbook");
            _basicFonts.Add("comic sans ms");
            _basicFonts.Add("courier");
            _basicFonts.Add("courier new");
            _basicFonts.Add("garamond");
            _basicFonts.Add("georgia");
            _basicFonts.Add("impact");
            _basicFonts.Add("letter gothic mt");
            _basicFonts.Add("microsoft sans serif");
            _basicFonts.Add("monospace");
            _basicFonts.Add("monotype corsiva");
            _basicFonts.Add("serif");
            _basicFonts.Add("tahoma");
            _basicFonts.Add("times new roman");
            _basicFonts.Add("times new roman mt extra bold");
            _basicFonts.Add("verdana");

            _serialId = 0;
            _content = new ObjectCollection();
            _indexes = new int[5];
            _fonts = new FontCollection();
            _templates = new System.Collections.Hashtable();
            _fontManager = new Resources.FontManager();
            _imageManager = new Resources.ImageManager();
            _egStateManager = new Resources.ExtGStateManager();
            _patternManager = new Resources.PatternManager();
            _uriManager = new Resources.URIManager();
            _streamManager = new Resources.StreamManager();
            
            _catalog = new Catalog();
            _info = new Info();
            _encrypt = new Encrypt();
            _pages = new Pages();
            _outlines = new Outline();
            _vp = new ViewerPreferences();
            _metadata = new Metadata();
            
            // Add order fixes the ids: catalog 1, info 2, pages 3, outlines 4, viewer preferences
            // 5, metadata 6. Encrypt is only added later, in Generate.
            Add(_catalog);
            Add(_info);
            Add(_pages);
            Add(_outlines);
            Add(_vp);
            Add(_metadata);
            
            // Linking after Add works because Catalog reads these fields only when it is written.
            _catalog.Pages = _pages;
            _catalog.Outlines = _outlines;
            _catalog.ViewerPreferences = _vp;
            _catalog.Metadata=_metadata;
            
            _compressor = new Engine();
            _encoder = new Encoder();
            _encryptor = new Encryptor();
        }

        public Options Options
        {
            get { return _options; }
        }

        public Permissions Permissions
        {
            get { return _permissions; }
        }

        public Catalog Catalog
        {
            get { return _catalog; }
        }

        public Info Info
        {
            get { return _info; }
        }

        public Encrypt Encrypt
        {
            get { return _encrypt; }
        }

        public Pages Pages
        {
            get { return _pages; }
        }

        public Outline Outlines
        {
            get { return _outlines; }
        }

        public ViewerPreferences ViewerPreferences
        {
            get { return _vp; }
        }

        public Metadata Metadata
        {
            get { return _metadata; }
        }

        public StringArray BasicFonts
        {
            get { return _basicFonts; }
        }

        public Engine Compressor
        {
            get { return _compressor; }
        }

        public Encoder Encoder
        {
            get { return _encoder; }
        }

        public Encryptor Encryptor
        {
            get { return _encryptor; }
        }

        /// <summary>
        /// Reads the whole file into a byte buffer and closes it before registering, so the
        /// registered MemoryStream does not hold the file open.
        /// </summary>
        public void RegisterFont(string fileName,string name, FontStyle style)
        {
            FileStream fs=new FileStream(fileName,FileMode.Open, FileAccess.Read);
            int size=(int)fs.Length;
            byte[] buffer=new byte[size];
            fs.Read(buffer,0,size);
            fs.Close();
            MemoryStream ms=new MemoryStream(buffer);
            
            RegisterFont(ms,name,style);
        }

        /// <summary>
        /// Stores the stream under the name and style pair for a later GetFont(LocalFont) call; a
        /// null stream is ignored.
        /// </summary>
        public void RegisterFont(System.IO.Stream stream,string name, FontStyle style)
        {
            if (stream!=null)
            {
                _streamManager.AddStream(name,style,stream);
            }
        }

        /// <summary>
        /// Returns the resource cached for the font's name and style if there is one. Otherwise it
        /// reads the font data and builds a new resource. If an existing resource has the same
        /// InternalName, that one is returned instead. Only a resource with no match goes into the
        /// list and the cache.
        /// </summary>
        public Font GetFont(System.Drawing.Font font, bool embed)
        {
            if (font == null)
            {
                return null;
            }
            Font resource = _fontManager.GetFont(font.Name, font.Style);
            if (resource != null)
            {
                return resource;
            }
            // Without font data the call returns null before any index is spent.
            MemoryStream ms=Obmevel.TTF.Font.GetData(font);
            if (ms == null)
            {
                return null;
            }
            
            // The counter advances before the duplicate check, so a font that matches an existing
            // one still uses up an index and font indexes can skip numbers.
            _indexes[0]++;
            resource = new Font(_indexes[0],ms);
            resource.Document = this;
            string name=resource.InternalName;
            if (name!=null)
            {
                for(int i=0, count=_fonts.Size;i<count;i++)
                {          
                    if (name.Equals(_fonts[i].InternalName))
                    {
                        resource = _fonts[i];
                        // Embedding is only ever switched on: a later call with embed false leaves
                        // an already embedded font embedded.
                        if (embed)
                        {
                            resource.Embeded=true;
                        }
                        return resource;               
                    }
                }
            }
            if (embed)
            {
                resource.Embeded=true;
            }
            _fonts.Add(resource);
            // A resource found by InternalName above is not cached under the new name and style,
            // so such a request repeats the search next time; a new resource is cached here.
            _fontManager.AddFont(font.Name, font.Style, resource);
            return resource;
        }

        /// <summary>
        /// Follows the same steps as the other overload, but the font data comes from a stream
        /// given earlier to RegisterFont under the same name and style; with no such stream the
        /// result is null.
        /// </summary>
        public Font GetFont(LocalFont font, bool embed)
        {
            if (font == null)
            {
                return null;
            }
            Font resource = _fontManager.GetFont(font.Name, font.Style);
            if (resource != null)
            {
                return resource;
            }
            System.IO.Stream str = _streamManager.GetStream(font.Name,font.Style);
            if (str == null)
            {
                return null;
            }
            _indexes[0]++;
            resource = new Font(_indexes[0],str);
            resource.Document = this;
            string name=resource.InternalName;
            if (name!=null)
            {
                for(int i=0, count=_fonts.Size;i<count;i++)
                {          
                    if (name.Equals(_fonts[i].InternalName))
                    {
                        resource = _fonts[i];
                        if (embed)
                        {
                            resource.Embeded=true;
                        }                        
                        return resource;               
                    }
                }
            }
            if (embed)
            {
                resource.Embeded=true;
            }
            _fonts.Add(resource);
            _fontManager.AddFont(font.Name, font.Style, resource);
            return resource;
        }

        public PDF.Image GetImage(System.Drawing.Image image, IConverter converter, ICompressor compressor, bool cached)
        {
            if (image == null)
            {
                return null;
            }
            PDF.Image resource = null;
            // With cached false the image is neither looked up nor stored, so every call creates
            // and adds a new image object even for the same picture.
            if (cached)
            {
                // The lookup is given the image together with its converter and compressor.
                resource = _imageManager.GetImage(image, converter, compressor);
                if (resource != null)
                {
                    return resource;
                }
            }

            _indexes[1]++;
            resource = new PDF.Image(_indexes[1]);
            resource.InternalImage = image;
            resource.Converter = converter;
            resource.Compressor = compressor;
            if (cached)
            {
                _imageManager.AddImage(image, converter, compressor, resource);
            }
            // Images, unlike fonts, go through Add here and receive an object id.
            Add(resource);
            return resource;
        }

        public ExtGState GetExtGState(float strokeOpacity, float fillOpacity)
        {
            // When the manager finds a state for the same opacity pair, e.g. a second call with
            // (0.5, 1), that object is returned and neither the counter nor an id is spent.
            ExtGState resource = _egStateManager.GetExtGState(strokeOpacity, fillOpacity);
            if (resource != null)
            {
                return resource;
            }
            _indexes[2]++;
            resource = new ExtGState(_indexes[2]);
            resource.StrokeOpacity = strokeOpacity;
            resource.FillOpacity = fillOpacity;
            _egStateManager.AddExtGState(resource);
            Add(resource);
            return resource;
        }

        /// <summary>
        /// Turns a brush into a PDF pattern. A linear gradient becomes a shading pattern with an
        /// axial shading. A texture brush becomes a tiling pattern over its image, and a hatch
        /// brush a tiling pattern over a small bitmap drawn from a style table. A pattern found for
        /// the brush is returned as it was created, including the matrix from that call's arena.
        /// Any other brush type, or a texture brush without an image, leaves resource null; Add
        /// ignores null, so null is returned.
        /// </summary>
        public Pattern GetPattern(System.Drawing.Brush brush, Arena arena)
        {
            Pattern resource = _patternManager.GetPattern(brush);
            if (resource != null)
            {
                return resource;
            }
            if (brush is LinearGradientBrush)
            {
                LinearGradientBrush brush1 = (LinearGradientBrush)brush;
                _indexes[3]++;
                ShadingPattern pattern = new ShadingPattern(_indexes[3]);
                AxialShading shading = new AxialShading();
                pattern.Shading = shading;
                // The gradient axis takes only the brush rectangle's X and Width, with y values
                // zero; the matrix below carries the brush transform and page placement.
                shading.Coords=new RectangleF(brush1.Rectangle.X, 0, brush1.Rectangle.Width, 0);

                // The matrix is built from five steps, each appended: flip, brush transform,
                // graphics offset, graphics state matrix, flip. Each flip maps y to arena.Height -
                // y. With Height 800 and identity for the other steps, the flips cancel: y 100
                // becomes 700 and then 100 again.
                System.Drawing.Drawing2D.Matrix m=new System.Drawing.Drawing2D.Matrix(1.0F,0,0,-1.0F,0,arena.Height);
                m.Multiply(brush1.Transform,MatrixOrder.Append);                
                m.Translate(arena.Graphics.OffsetX, arena.Graphics.OffsetY, MatrixOrder.Append);
                m.Multiply(arena.Graphics.State.Matrix,MatrixOrder.Append);
                System.Drawing.Drawing2D.Matrix mt=new System.Drawing.Drawing2D.Matrix(1.0F,0,0,-1.0F,0,arena.Height);
                m.Multiply(mt,MatrixOrder.Append);
                
                // Elements is ordered M11, M12, M21, M22, Dx, Dy and is copied field by field into
                // the pattern's own matrix.
                Obmevel.Drawing.Matrix mp=pattern.Matrix;
                mp.M11=m.Elements[0];
                mp.M12=m.Elements[1];
                mp.M21=m.Elements[2];
                mp.M22=m.Elements[3];
                mp.Dx=m.Elements[4];
                mp.Dy=m.Elements[5];
                
                LinearGradientFunction f=new LinearGradientFunction();
                shading.Function=f;
                ColorBlend blend=null;
                // Any exception while reading InterpolationColors is swallowed and leaves blend
                // null, which selects the two-colour branch.
                try
                {
                    blend=brush1.InterpolationColors;
                }
                catch 
                {
                }
                if (blend!=null)
                {
                    f.Colors=blend.Colors;
                    f.Positions=blend.Positions;
                }
                else
                {
                    // The two end colours at positions 0 and 1 give a plain two-stop gradient.
                    f.Colors=brush1.LinearColors;
                    f.Positions=new float[]{0.0F,1.0F};
                }
                resource = pattern;
            }
            else if (brush is TextureBrush)
            {
                TextureBrush brush1 = (TextureBrush)brush;
                if (brush1.Image!=null)
                {
                    _indexes[3]++;
                    TilingPattern pattern = new TilingPattern(_indexes[3]);
                    pattern.InternalImage=brush1.Image;
                    resource=pattern; 
                }
            }
            else if (brush is HatchBrush)
            {
                HatchBrush brush1 = (HatchBrush)brush;
                
                // Cross is the fallback for hatch styles that have no case below.
                BrushStyle style = BrushStyle.Cross;
                switch(brush1.HatchStyle)
                {
                    case HatchStyle.BackwardDiagonal:
                        style=BrushStyle.BackwardDiagonal;
                        break;
                    case HatchStyle.Cross:
                        style=BrushStyle.Cross;
                        break;
                    case HatchStyle.DiagonalBrick:
                        style=BrushStyle.DiagonalBrick;
                        break;
                    case HatchStyle.DiagonalCross:
                        style=BrushStyle.DiagonalCross;
                        break;
                    case HatchStyle.Divot:
                        style=BrushStyle.Divot;
                        break;
                    case HatchStyle.ForwardDiagonal:
                        style=BrushStyle.ForwardDiagonal;
                        break;
                    case HatchStyle.Horizontal:
                        style=BrushStyle.Horizontal;
                        break;
                    case HatchStyle.HorizontalBrick:
                        style=BrushStyle.HorizontalBrick;
                        break;
                    case HatchStyle.OutlinedDiamond:
                        style=BrushStyle.OutlinedDiamond;
                        break;
                    case HatchStyle.Percent05:
                        style=BrushStyle.Percent05;
                        break;
                    case HatchStyle.Percent10:
                        style=BrushStyle.Percent10;
                        break;
                    case HatchStyle.Percent20:
                        style=BrushStyle.Percent20;
                        break;
                    case HatchStyle.Percent25:
                        style=BrushStyle.Percent25;
                        break;
                    case HatchStyle.Percent30:
                        style=BrushStyle.Percent30;
                        break;
                    case HatchStyle.Percent40:
                        style=BrushStyle.Percent40;
                        break;
                    case HatchStyle.Percent50:
                        style=BrushStyle.Percent50;
                        break;
                    case HatchStyle.Percent60:
                        style=BrushStyle.Percent60;
                        break;
                    case HatchStyle.Percent70:
                        style=BrushStyle.Percent70;
                        break;
                    case HatchStyle.Percent75:
                        style=BrushStyle.Percent75;
                        break;
                    case HatchStyle.Percent80:
                        style=BrushStyle.Percent80;
                        break;
                    case HatchStyle.Percent90:
                        style=BrushStyle.Percent90;
                        break;
                    case HatchStyle.Shingle:
                        style=BrushStyle.Shingle;
                        break;
                    case HatchStyle.SolidDiamond:
                        style=BrushStyle.SolidDiamond;
                        break;
                    case HatchStyle.Sphere:
                        style=BrushStyle.Sphere;
                        break;
                    case HatchStyle.Trellis:
                        style=BrushStyle.Trellis;
                        break;
                    case HatchStyle.Vertical:
                        style=BrushStyle.Vertical;
                        break;
                    case HatchStyle.Wave:
                        style=BrushStyle.Wave;
                        break;
                    case HatchStyle.Weave:
                        style=BrushStyle.Weave;
                        break;
                    case HatchStyle.ZigZag:
                        style=BrushStyle.ZigZag;
                        break;
                }
                // The chosen style's Width, Height and flat Pattern array set the bitmap size and
                // pixel colours.
                int width = style.Width;
                int height = style.Height;

                Bitmap img = new Bitmap(width, height);

                Color background = brush1.BackgroundColor;
                Color foreground = brush1.ForegroundColor;

                // Each channel is the integer mean of both colours; for example, white and black
                // give 255 / 2 = 127.
                byte rBytes = (byte)((background.R + foreground.R) / 2);
                byte gBytes = (byte)((background.G + foreground.G) / 2);
                byte bBytes = (byte)((background.B + foreground.B) / 2);
                Color midColor = Color.FromArgb(rBytes, gBytes, bBytes);

                // Pattern is read row by row, so counter equals k * width + j; with width 8 the
                // pixel at column 3, row 2 reads entry 19. Value 0 paints the background, 1 the
                // foreground and 2 the mid colour; any other value leaves the pixel as created.
                int counter = 0;
                for (int k = 0; k < height; k++)
                {
                    for (int j = 0; j < width; j++)
                    {
                        byte value = style.Pattern[counter];
                        if (value == 0)
                        {
                            img.SetPixel(j, k, background);
                        }
                        if (value == 1)
                        {
                            img.SetPixel(j, k, foreground);
                        }
                        if (value == 2)
                        {
                            img.SetPixel(j, k, midColor);
                        }
                        counter++;
                    }
                }
                _indexes[3]++;
                TilingPattern pattern = new TilingPattern(_indexes[3]);
                pattern.InternalImage = img;
                resource = pattern;
            }
            // The new pattern is cached against the brush and added, so it gets an object id.
            _patternManager.AddPattern(brush, resource);
            Add(resource);
            return resource;
        }

        public URIAction GetURI(string href)
        {
            if (href == null)
            {
                return null;
            }
            // A null href returns null above; otherwise an action already cached for the href is
            // reused, and only a new one is created and added.
            URIAction resource = _uriManager.GetURI(href);
            if (resource != null)
            {
                return resource;
            }

            resource = new URIAction(href);

            _uriManager.AddURI(href, resource);
            Add(resource);
            return resource;
        }

        public void RegisterTemplate(Template template)
        {
            if (template == null)
            {
                return;
            }
            // Hashtable membership makes registration idempotent: a template already present keeps
            // its Index and is not added twice.
            if (!_templates.Contains(template))
            {
                _indexes[4]++;
                template.Index = _indexes[4];
                _templates.Add(template, template);
                Add(template);
            }
        }

        /// <summary>
        /// Null is ignored. Id and Document are set before AddNotify, so an object can use them and
        /// add dependents there. Those dependents go through this method too and get the following
        /// ids, as AxialShading does with its function.
        /// </summary>
        public void Add(Object obj)
        {
            if (obj != null)
            {
                _serialId++;
                obj.Id = _serialId;
                obj.Document = this;
                _content.Add(obj);
                obj.AddNotify();
            }
        }

        public MemoryStream Generate()
        {
            MemoryStream stream = new MemoryStream();
            Generate(stream);
            return stream;
        }

        public void Generate(string fileName)
        {
            // FileMode.Create replaces any existing file with that name.
            FileStream fs=new FileStream(fileName, FileMode.Create);
            Generate(fs);
            fs.Close();
        }

        public void Generate(System.IO.Stream output)
        {
            Writer writer = new Writer(output);

            // Embed external fonts
            int i=0;
            int count=_fonts.Size;
            Font font;
            // Fonts flagged Embeded are embedded first, before any object is written.
            for(;i<count;i++)
            {
                font=_fonts[i];
                if (font.Embeded)
                {
                    font.Embed();
                }
            }

            ObjectArray list = new ObjectArray();

            // Writes the PDF 1.4 header line, followed by the binary marker comment line that the
            // format uses.
            writer.Write("%PDF-1.4");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            writer.Write("%");
            writer.Write((byte)226);
            writer.Write((byte)227);
            writer.Write((byte)207);
            writer.Write((byte)211);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            // The version comes from the executing assembly and is written as Major.Minor.Build.
            System.Version version=System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
            writer.Write("%--------------------------------------------");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            writer.Write("%");
            writer.Write(" Created with Obmevel PDF Library v.");
            writer.Write(version.Major);
            writer.Write(".");
            writer.Write(version.Minor);
            writer.Write(".");
            writer.Write(version.Build);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            writer.Write("%--------------------------------------------");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            // The counter after the header is where the first object starts; each cross-reference
            // entry stores the start of its object.
            int offset = writer.Counter;

            // The entry for object 0 is the free-list head, with generation 65535 as the PDF
            // format requires.
            XRef xr = new XRef(0, 65535);
            list.Add(xr);
            
            // The encrypt dictionary is added only now, so it takes the next id after everything
            // else. It is appended to _content before count is read below, so it is written with
            // the rest. Its keys are created before the writer gets the encryptor.
            if (_options.Encrypt)
            {
                Add(_encrypt);
                _encrypt.CreateKeys(_encryptor);
                writer.Encryptor=_encryptor;
            }

            i=0;
            // Count is read once, so objects added while writing would be missing from both the
            // loop and the cross-reference table.
            count=_content.Size;
            Object obj;
            for(;i<count;i++)
            {
                obj=_content[i];
                if (_options.Encrypt)
                {
                    // The encryptor is rekeyed with each object's id and generation before that
                    // object is written.
                    _encryptor.UpdateKey(obj.Id,obj.GenerationId);
                }
                // The entry records where this object begins, and after the write offset moves to
                // the next start. Example: if the header ends at 150 and the catalog writes 90
                // bytes, object 1 starts at 150 and object 2 at 240.
                xr=new XRef(offset, obj.GenerationId);
                list.Add(xr);
                obj.Write(writer);
                offset = writer.Counter;
            }

            // Size is the content count plus one for object 0, so with only the six constructor
            // objects it is 7.
            count = list.Size;

            writer.Write("xref");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            // A single subsection starts at object 0 and covers every entry, which matches ids 1
            // to n assigned in _content order.
            writer.Write("0 ");
            writer.Write(count);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            i = 0;
            for (; i < count; i++)
            {
                xr = (XRef)list[i];
                writer.Write(xr.ResourceName());
                writer.Write(Obmevel.Utils.Constants.NewLineByte);
            }

            writer.Write("trailer");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            writer.Write("<<");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            writer.Write("/Size ");
            // /Size equals the number of cross-reference entries.
            writer.Write(count);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            Obmevel.PDF.Atoms.Reference reference = null;

            writer.Write("/Root ");
            // Root and Info are indirect references to the catalog and info objects.
            reference = new Obmevel.PDF.Atoms.Reference(_catalog);
            reference.Write(writer);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            
            writer.Write("/Info ");
            reference = new Obmevel.PDF.Atoms.Reference(_info);
            reference.Write(writer);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            
            if (_options.Encrypt)
            {
                writer.Write("/Encrypt ");
                reference = new Obmevel.PDF.Atoms.Reference(_encrypt);
                reference.Write(writer);
                writer.Write(Obmevel.Utils.Constants.NewLineByte);
            }
            
            writer.Write(">>");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            writer.Write("startxref");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            // After the loop, offset holds the counter where the xref keyword began, which is the
            // value startxref needs.
            writer.Write(offset);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);

            writer.Write("%%EOF");
            
            // Every field except Options and Permissions is cleared once the file is written, so
            // further use of this instance meets null fields; a new Document is needed for another
            // file.
            _basicFonts=null;
            _content = null;
            _fonts = null;
            _templates = null;
            _fontManager = null;
            _imageManager = null;
            _egStateManager = null;
            _patternManager = null;
            _uriManager = null;
            _streamManager=null;
            _catalog = null;
            _info = null;
            _encrypt = null;
            _pages = null;
            _outlines = null;
            _vp = null;
            _metadata = null;
            _compressor=null;
            _encoder=null;
            _encryptor=null;
        }
    }
}
