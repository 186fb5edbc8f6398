/*
 * Models the PDF document catalog. It holds links to the page tree, outline, viewer preferences
 * and metadata objects. When written, it emits them as indirect references in one dictionary,
 * together with the page mode. Document sets all four links right after adding those objects, so a
 * freshly built document writes every optional entry.
 */
namespace Obmevel.PDF
{
    public enum CatalogPageMode
    {
        // Default value
        UseNone,
        // UseOutlines
        UseOutlines,
        // UseThumbs
        UseThumbs,
        // FullScreen
        FullScreen
    }

    public class Catalog : Object
    {
        private Pages _pages;
        private Outline _outlines;
        private CatalogPageMode _pageMode;
        private ViewerPreferences _vp;
        private Metadata _metadata;

        /// <summary>
        /// Without an argument the catalog starts in UseNone, so a PageMode entry is still written.
        /// </summary>
        public Catalog() : this(CatalogPageMode.UseNone)
        {
        }
        
        public Catalog(CatalogPageMode pageMode)
        {
            _pages = null;
            _outlines = null;
            _pageMode=pageMode;
            _vp=null;
            _metadata=null;
        }

        public Pages Pages
        {
            get { return _pages; } set { _pages=value; }
        }

        public Outline Outlines
        {
            get { return _outlines; } set { _outlines=value; }
        }

        public CatalogPageMode PageMode
        {
            get { return _pageMode; } set { _pageMode=value; }
        }

        public ViewerPreferences ViewerPreferences
        {
            get { return _vp; } set { _vp=value; }
        }

        public Metadata Metadata
        {
            get { return _metadata; } set { _metadata=value; }
        }

        protected override void WriteBody(Writer writer)
        {
          // The dictionary is rebuilt on every write, so property changes made any time before
          // writing are reflected.
          Atoms.Dictionary dict=new Atoms.Dictionary();
          dict.WrapBound=1;
          
          Atoms.Dictionary.EntryCollection content=dict.Content;

          // Type and the Pages reference are written unconditionally; the other entries are
          // written only when their object is set.
          content.Add(new Atoms.Name("Type"), new Atoms.Name("Catalog"));          
          
          // Required
          content.Add(new Atoms.Name("Pages"), new Atoms.Reference(_pages));            
          
          // Optionals
          if (_outlines!=null)
          {
            content.Add(new Atoms.Name("Outlines"), new Atoms.Reference(_outlines));            
          }  
           
          // Each enum member maps to the PDF name with the same spelling, and a value outside the
          // four members adds no PageMode entry.
          switch(_pageMode)
          {
            case CatalogPageMode.UseNone:
              content.Add(new Atoms.Name("PageMode"), new Atoms.Name("UseNone"));                            
              break;
            case CatalogPageMode.UseOutlines:
              content.Add(new Atoms.Name("PageMode"), new Atoms.Name("UseOutlines"));                            
              break;
            case CatalogPageMode.UseThumbs:
              content.Add(new Atoms.Name("PageMode"), new Atoms.Name("UseThumbs"));                            
              break;
            case CatalogPageMode.FullScreen:
              content.Add(new Atoms.Name("PageMode"), new Atoms.Name("FullScreen"));                            
              break;              
          }
          
          if (_vp!=null)
          {
            content.Add(new Atoms.Name("ViewerPreferences"), new Atoms.Reference(_vp));            
          }
          
          if (_metadata!=null)
          {
            content.Add(new Atoms.Name("Metadata"), new Atoms.Reference(_metadata));            
          }
                
          dict.Write(writer);
        }
    }
}
