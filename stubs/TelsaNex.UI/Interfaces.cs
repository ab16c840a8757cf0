// Stand-in for the window-extender library's interfaces and window styles.
using System;
using System.Windows.Forms;
using TelsaNex.UI.Interop;

namespace TelsaNex.UI
{
	/// <summary>
	/// Told of each window the window hook sees created or destroyed.
	/// </summary>
	public interface IWindowHook
	{
		IExtenderControl OnCreateForm(Form form, WindowStyles styles);
		IExtenderControl OnCreateDialog(IntPtr hWnd, WindowStyles styles);
		IExtenderControl OnCreateControl(Control control);
		IExtenderControl OnCreateWindow(IntPtr hWnd, string className, WindowStyles styles);
		void OnDestroyDialog(IntPtr hWnd);
		void OnDestroyControl(IExtenderControl extender);
		void OnDestroyWindow(IExtenderControl extender);
	}

	public interface IExtenderControl
	{
		SkinRenderer Renderer { get; set; }
		bool IsExtended { get; }
		bool IsCompositeControl { get; }
		bool IsToolStrip { get; }
		Control Control { get; }
		IntPtr Handle { get; }
		void Extend(bool extend);
		void Refresh();
	}

	public interface IShadowWindow
	{
		ShadowExtender Shadow { get; }
	}

	public interface ITransparentControl
	{
		Control BackgroundControl { get; set; }
	}

	public interface IScrollBarHandler
	{
		bool ShowScrollBar(IntPtr hwnd, int wBar, bool fShow);
		bool EnableScrollBar(IntPtr hwnd, int wSBflags, uint wArrows);
		int SetScrollPos(IntPtr hwnd, int nBar, int nPos, bool fRedraw);
		bool GetScrollInfo(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi);
		int SetScrollInfo(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi, bool fRedraw);
	}

	public interface ISystemRenderer
	{
		bool DrawEdge(IntPtr hDC, ref NativeMethods.RECT lprc, int edges, int grfFlags);
		bool DrawFrameControl(IntPtr hDC, ref NativeMethods.RECT lprc, int uType, int uState);
	}

	public interface IUXThemeRenderer
	{
		int DrawThemeBackground(IntPtr hTheme, IntPtr hDC, int iPartID, int iStateID, ref NativeMethods.RECT pRect, IntPtr pClipRect);
	}

	/// <summary>
	/// The styles of a window: a native window has none, a form has those of its properties.
	/// </summary>
	public struct WindowStyles
	{
		private bool _framed;
		private bool _layered;

		public WindowStyles(Form form)
		{
			_framed = form.FormBorderStyle != FormBorderStyle.None;
			_layered = form.Opacity < 1 || !form.TransparencyKey.IsEmpty;
		}

		public bool Framed
		{
			get
			{
				return _framed;
			}
		}

		public bool Layered
		{
			get
			{
				return _layered;
			}
		}
	}
}
