namespace Obmevel.PDF
{
	// PDF > PageMode
	public enum CatalogPageMode {UseNone, UseOutlines, UseThumbs, FullScreen}
}
