// Stand-in for the window-extender library's platform facts: Win32 colour indices, the Windows
// version and the visual-style theme handles, of which there are none here.
using System;

namespace TelsaNex.UI
{
	/// <summary>
	/// The Win32 COLOR_ numbers.
	/// </summary>
	public enum SystemColorIndex
	{
		COLOR_SCROLLBAR = 0,
		COLOR_DESKTOP = 1,
		COLOR_ACTIVECAPTION = 2,
		COLOR_INACTIVECAPTION = 3,
		COLOR_MENU = 4,
		COLOR_WINDOW = 5,
		COLOR_WINDOWFRAME = 6,
		COLOR_MENUTEXT = 7,
		COLOR_WINDOWTEXT = 8,
		COLOR_CAPTIONTEXT = 9,
		COLOR_ACTIVEBORDER = 10,
		COLOR_INACTIVEBORDER = 11,
		COLOR_APPWORKSPACE = 12,
		COLOR_HIGHLIGHT = 13,
		COLOR_HIGHLIGHTTEXT = 14,
		COLOR_3DFACE = 15,
		COLOR_BTNSHADOW = 16,
		COLOR_3DSHADOW = 16,
		COLOR_GRAYTEXT = 17,
		COLOR_BTNTEXT = 18,
		COLOR_INACTIVECAPTIONTEXT = 19,
		COLOR_BTNHIGHLIGHT = 20,
		COLOR_3DHIGHLIGHT = 20,
		COLOR_3DDKSHADOW = 21,
		COLOR_3DLIGHT = 22,
		COLOR_INFOTEXT = 23,
		COLOR_INFOBK = 24,
		COLOR_HOTLIGHT = 26,
		COLOR_GRADIENTACTIVECAPTION = 27,
		COLOR_GRADIENTINACTIVECAPTION = 28,
		COLOR_MENUHILIGHT = 29,
		COLOR_MENUBAR = 30
	}

	public static class Platform
	{
		public static bool IsWinVistaPlus
		{
			get
			{
				return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
			}
		}
	}

	public static class UxThemeHandles
	{
		public static readonly UxThemeHandle ListBox = new UxThemeHandle();
		public static readonly UxThemeHandle Header = new UxThemeHandle();
		public static readonly UxThemeHandle Button = new UxThemeHandle();
	}

	/// <summary>
	/// A theme's data handle; with no theme data here it is always IntPtr.Zero.
	/// </summary>
	public class UxThemeHandle
	{
		public IntPtr Handle
		{
			get
			{
				return IntPtr.Zero;
			}
		}
	}
}
