// Stand-in for the hook DLL's interface: the hooked Win32 procedures and the handler struct that
// hands them to the DLL.
using System;
using System.Runtime.InteropServices;

namespace TelsaNex.UI.Interop
{
	[StructLayout(LayoutKind.Sequential)]
	public struct SCROLLINFO
	{
		public uint cbSize;
		public uint fMask;
		public int nMin;
		public int nMax;
		public uint nPage;
		public int nPos;
		public int nTrackPos;
	}

	public delegate bool ShowScrollBarEvent(IntPtr hwnd, int wBar, bool fShow);
	public delegate bool EnableScrollBarEvent(IntPtr hwnd, int wSBflags, uint wArrows);
	public delegate int SetScrollPosEvent(IntPtr hwnd, int nBar, int nPos, bool fRedraw);
	public delegate bool GetScrollInfoEvent(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi);
	public delegate int SetScrollInfoEvent(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi, bool fRedraw);
	public delegate bool DrawEdgeEvent(IntPtr hDC, ref NativeMethods.RECT lprc, int edges, int grfFlags);
	public delegate bool DrawFrameControlEvent(IntPtr hDC, ref NativeMethods.RECT lprc, int uType, int uState);
	public delegate int DrawThemeBackgroundEvent(IntPtr hTheme, IntPtr hDC, int iPartID, int iStateID,
												 ref NativeMethods.RECT pRect, IntPtr pClipRect);

	public struct APIHOOKHANDLER
	{
		public ShowScrollBarEvent _showScrollBarEvent;
		public EnableScrollBarEvent _enableScrollBarEvent;
		public SetScrollPosEvent _setScrollPosEvent;
		public GetScrollInfoEvent _getScrollInfoEvent;
		public SetScrollInfoEvent _setScrollInfoEvent;
		public DrawEdgeEvent _drawEdgeEvent;
		public DrawFrameControlEvent _drawFrameControlEvent;
		public DrawThemeBackgroundEvent _drawThemeBackgroundEvent;
	}

	public interface IAPIHookProc
	{
		bool ShowScrollBar(IntPtr hwnd, int wBar, bool fShow);
		bool EnableScrollBar(IntPtr hwnd, int wSBflags, uint wArrows);
		int SetScrollPos(IntPtr hwnd, int nBar, int nPos, bool fRedraw);
		bool GetScrollInfo(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi);
		int SetScrollInfo(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi, bool fRedraw);
		bool DrawEdge(IntPtr hDC, ref NativeMethods.RECT lprc, int edges, int grfFlags);
		bool DrawFrameControl(IntPtr hDC, ref NativeMethods.RECT lprc, int uType, int uState);
		int DrawThemeBackground(IntPtr hTheme, IntPtr hDC, int iPartID, int iStateID, ref NativeMethods.RECT pRect, IntPtr pClipRect);
	}
}
