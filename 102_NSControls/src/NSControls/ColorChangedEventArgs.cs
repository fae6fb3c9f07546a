/*
 * Carries the new Color for a color-changed event: the constructor stores it, and the read-only
 * Color property returns it unchanged.
 */
using System;
using System.Drawing;
using ZenveLor;

namespace NSControls
{
	public class ColorChangedEventArgs : EventArgs
	{
		private Color color;

		public ColorChangedEventArgs(Color color)
		{
			try
			{
				this.color = color;
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}

		public Color Color
		{
			get
			{
				return (color);
			}
		}
	}
}
