using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ZenveLor;

namespace NSControls
{
	/// <summary>
	/// A row (or rows) of color wells to pick from. Clicking a well makes its color the panel's
	/// Color and raises ColorChanged; setting Color from code only marks the matching well (or
	/// none, for Color.Empty) and raises nothing, so a form can clear the other panels from a
	/// ColorChanged handler.
	/// </summary>
	public class ColorPanel : Control
	{
		private Color color = Color.Empty;
		private ColorSet colorSet = ColorSet.Custom;
		private ColorSortOrder colorSortOrder = ColorSortOrder.Unsorted;
		private Size colorWellSize = new Size(16, 16);
		private Color[] customColors = new Color[0];

		public event ColorChangedEventHandler ColorChanged;

		public ColorPanel()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
		}

		public Color Color
		{
			get { return color; }
			set { color = value; Invalidate(); }
		}

		public ColorSet ColorSet
		{
			get { return colorSet; }
			set { Utils.CheckValidEnumValue("ColorSet", value, typeof(ColorSet)); colorSet = value; Invalidate(); }
		}

		public ColorSortOrder ColorSortOrder
		{
			get { return colorSortOrder; }
			set { Utils.CheckValidEnumValue("ColorSortOrder", value, typeof(ColorSortOrder)); colorSortOrder = value; Invalidate(); }
		}

		public Size ColorWellSize
		{
			get { return colorWellSize; }
			set { colorWellSize = value; Invalidate(); }
		}

		/// <summary>
		/// The wells of the Custom set.
		/// </summary>
		public Color[] CustomColors
		{
			get { return customColors; }
			set { customColors = value ?? new Color[0]; Invalidate(); }
		}

		/// <summary>
		/// The wells' colors: the named system or web colors, or the custom ones, in the sort order.
		/// </summary>
		private Color[] Wells()
		{
			var colors = colorSet == ColorSet.Custom ? customColors.AsEnumerable()
				: Enum.GetValues(typeof(KnownColor)).Cast<KnownColor>().Select(Color.FromKnownColor)
					.Where(c => c.IsSystemColor == (colorSet == ColorSet.System) && c.A == 255);
			switch (colorSortOrder)
			{
				case ColorSortOrder.Name: return colors.OrderBy(c => c.Name).ToArray();
				case ColorSortOrder.Brightness: return colors.OrderBy(c => c.GetBrightness()).ToArray();
				case ColorSortOrder.Hue: return colors.OrderBy(c => c.GetHue()).ToArray();
				case ColorSortOrder.Saturation: return colors.OrderBy(c => c.GetSaturation()).ToArray();
				case ColorSortOrder.Distance:
					// Nearest to the panel's color first, by distance in RGB.
					return colors.OrderBy(c => Math.Pow(c.R - color.R, 2) + Math.Pow(c.G - color.G, 2) + Math.Pow(c.B - color.B, 2)).ToArray();
				default: return colors.ToArray();
			}
		}

		/// <summary>
		/// Where well nIndex lies: left to right, as many to a row as fit, the block centred.
		/// </summary>
		private Rectangle WellBounds(int nIndex, int nCount)
		{
			int nColumns = Math.Max(1, Math.Min(nCount, ClientSize.Width / Math.Max(1, colorWellSize.Width)));
			int nRows = (nCount + nColumns - 1) / nColumns;
			int nLeft = (ClientSize.Width - nColumns * colorWellSize.Width) / 2;
			int nTop = Math.Max(0, (ClientSize.Height - nRows * colorWellSize.Height) / 2);
			return new Rectangle(new Point(nLeft + (nIndex % nColumns) * colorWellSize.Width, nTop + (nIndex / nColumns) * colorWellSize.Height), colorWellSize);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			try
			{
				Color[] acWells = Wells();
				e.Graphics.Clear(BackColor);
				for (int i = 0; i < acWells.Length; i++)
				{
					Rectangle rWell = WellBounds(i, acWells.Length);
					rWell.Inflate(-2, -2);
					using (SolidBrush oBrush = new SolidBrush(acWells[i]))
						e.Graphics.FillRectangle(oBrush, rWell);
					e.Graphics.DrawRectangle(SystemPens.ControlDark, rWell);
					if (!color.IsEmpty && acWells[i].ToArgb() == color.ToArgb())
					{
						rWell.Inflate(1, 1);
						e.Graphics.DrawRectangle(SystemPens.ControlText, rWell);
					}
				}
				base.OnPaint(e);
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}

		/// <summary>
		/// A left click on a well picks its color.
		/// </summary>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			try
			{
				base.OnMouseDown(e);
				if (e.Button != MouseButtons.Left)
					return;
				Color[] acWells = Wells();
				for (int i = 0; i < acWells.Length; i++)
				{
					if (WellBounds(i, acWells.Length).Contains(e.Location))
					{
						Color = acWells[i];
						if (ColorChanged != null)
							ColorChanged(this, new ColorChangedEventArgs(acWells[i]));
						return;
					}
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
	}
}
