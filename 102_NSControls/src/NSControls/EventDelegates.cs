/*
 * Declares the handler signatures for color-changed and color-panel-closing events.
 */
using System;

namespace NSControls
{
	public delegate void ColorChangedEventHandler(object sender, ColorChangedEventArgs e);
	public delegate void ColorPanelClosingEventHandler(object sender, EventArgs e);
}
