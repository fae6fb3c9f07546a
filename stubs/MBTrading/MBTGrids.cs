// Stand-in for MB Trading's ActiveX quote and grid controls (AxMBTQQLib, AxMBTGRIDSLib: balances,
// FX board, open orders, positions, watch list, order book, level II), which draw the desktop's own
// data. No desktop stands behind them: each is a plain empty control that keeps the settings the
// form gives it (its OCX state, the level II symbol, the watch list chosen).
using System.ComponentModel;
using System.Windows.Forms;

namespace MBTGridsBase
{
    public class AxMbtControl : Control, ISupportInitialize
    {
        public AxHost.State OcxState { get; set; }
        public ContainerControl ContainingControl { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace AxMBTQQLib
{
    public class AxMbtBalances : MBTGridsBase.AxMbtControl { }
    public class AxMbtFX : MBTGridsBase.AxMbtControl { }
}

namespace AxMBTGRIDSLib
{
    public class AxMbtOpenOrdersCtrl : MBTGridsBase.AxMbtControl { }
    public class AxMbtPositionsCtrl : MBTGridsBase.AxMbtControl { }
    public class AxMbtOrderBook : MBTGridsBase.AxMbtControl { }

    public class AxMbtL2 : MBTGridsBase.AxMbtControl
    {
        /// <summary>The symbol whose book the control shows.</summary>
        public string Symbol { get; set; }
    }

    public class AxMbtWatch : MBTGridsBase.AxMbtControl
    {
        public bool DefaultWatchlist { get; private set; }

        /// <summary>Shows the user's default watch list.</summary>
        public void SetDefaultWatchlist() { DefaultWatchlist = true; }
    }
}
