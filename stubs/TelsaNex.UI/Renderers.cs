// Stand-in for the skin renderers. A renderer is not rebuilt here: these keep their settings and
// draw nothing.
using System;
using System.Windows.Forms;
using TelsaNex.UI.Interop;
using TelsaNex.VisualStyles;

namespace TelsaNex.UI
{
	public class SkinRenderer : ISystemRenderer, IUXThemeRenderer, IDisposable
	{
		/// <summary>
		/// Nothing is drawn, so the skin is not kept.
		/// </summary>
		public SkinRenderer(VisualStyleSkin skin)
		{
		}

		public bool EraseControlBackground { get; set; }
		public bool OverrideControlColors { get; set; }
		public bool UseSystemFonts { get; set; }
		public bool EnableTextShadow { get; set; }
		public bool EnableToggleButtons { get; set; }
		public bool EnableFlatStyles { get; set; }
		public bool FlatMenus { get; set; }
		public bool ShowMDIMenu { get; set; }
		public bool ShowFocusCues { get; set; }
		public bool EraseClippedControls { get; set; }
		public bool EnableAeroOptimizations { get; set; }
		public bool EnableAeroTransitions { get; set; }
		public ToolStripRenderer ToolStripRenderer { get; set; }

		public bool DrawEdge(IntPtr hDC, ref NativeMethods.RECT lprc, int edges, int grfFlags)
		{
			return true;
		}

		public bool DrawFrameControl(IntPtr hDC, ref NativeMethods.RECT lprc, int uType, int uState)
		{
			return true;
		}

		/// <summary>
		/// 0 is S_OK: the part was drawn.
		/// </summary>
		public int DrawThemeBackground(IntPtr hTheme, IntPtr hDC, int iPartID, int iStateID, ref NativeMethods.RECT pRect, IntPtr pClipRect)
		{
			return 0;
		}

		public void Dispose()
		{
		}
	}

	public enum ProfessionalToolStripStyle
	{
		System,
		Mixed,
		Professional,
		OfficeBlue,
		OfficeOlive,
		OfficeSilver,
		OfficeRoyale
	}

	public class ProfessionalToolstripRenderer : ToolStripProfessionalRenderer
	{
		private ProfessionalToolStripStyle _style;

		public ProfessionalToolstripRenderer(SkinRenderer renderer, ProfessionalToolStripStyle style)
		{
			_style = style;
		}

		public ProfessionalToolStripStyle Style
		{
			get
			{
				return _style;
			}
		}
	}

	public class ShadowRenderer : IDisposable
	{
		public int ShadowStyle { get; set; }

		public void Dispose()
		{
		}
	}
}
