// Stand-in for OLE Automation's standard picture object (the StdPicture coclass of oleaut32),
// which COM creates and Mono cannot. It carries the handle of a picture the program already holds
// (a cursor, an icon, a bitmap) behind the stdole.IPictureDisp interface, so that the handle can be
// taken back out as OLE's picture gives it; it has no device to render on.
namespace OleAut
{
    public sealed class StdPicture : stdole.IPictureDisp
    {
        /// <summary>OLE's picture types (PICTYPE_*).</summary>
        public const short PictureTypeNone = 0, PictureTypeBitmap = 1, PictureTypeIcon = 3;

        public StdPicture(int nHandle, short nType, int nWidth, int nHeight)
        {
            Handle = nHandle;
            Type = nType;
            Width = nWidth;
            Height = nHeight;
        }

        public int Handle { get; }
        public int hPal { get; set; }
        public short Type { get; }
        /// <summary>The size in HIMETRIC units (hundredths of a millimetre), as OLE gives it.</summary>
        public int Width { get; }
        public int Height { get; }

        public void Render(int hdc, int x, int y, int cx, int cy, int xSrc, int ySrc, int cxSrc, int cySrc, System.IntPtr prcWBounds)
        {
            throw new System.NotSupportedException("No OLE device to render a picture on.");
        }
    }
}
