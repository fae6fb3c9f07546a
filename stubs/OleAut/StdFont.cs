// Stand-in for OLE Automation's standard font object (the StdFont coclass of oleaut32), which
// code creates with New stdole.StdFontClass: under Mono there is no COM to create it (ole32 is
// missing). This one holds the same description (name, size in points, style, weight, character
// set) behind the same stdole.Font interface, as the OLE object does before it is realised.
namespace OleAut
{
    public sealed class StdFont : stdole.Font
    {
        const short WeightNormal = 400, WeightBold = 700;

        public string Name { get; set; } = "MS Sans Serif";
        public decimal Size { get; set; } = 8;
        public bool Italic { get; set; }
        public bool Underline { get; set; }
        public bool Strikethrough { get; set; }
        public short Charset { get; set; }
        public short Weight { get; set; } = WeightNormal;

        /// <summary>Bold is the weight at or over 550, and setting it sets the weight, as OLE's font does.</summary>
        public bool Bold
        {
            get { return Weight >= 550; }
            set { Weight = value ? WeightBold : WeightNormal; }
        }
    }
}
