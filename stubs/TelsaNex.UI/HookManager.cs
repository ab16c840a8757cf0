// Stand-in for the native API-hook DLL. Nothing is hooked here: it keeps what it is told, so the
// hooked procedures can be called through the handler it holds, as the DLL would call them.
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace TelsaNex.UI.Interop
{
	[Flags]
	public enum HookApiFlags
	{
		ALLSCROLLBAR = 0x01,
		ALLUXTHEME = 0x02,
		ALLSYSCOLOR = 0x04,
		ALLSYSDRAWING = 0x08,
		ALLSYSMETRICS = 0x10,
		DRAWMENUBAR = 0x20,
		ENABLEDHOOKS = ALLSCROLLBAR | ALLUXTHEME | ALLSYSCOLOR | ALLSYSDRAWING | ALLSYSMETRICS | DRAWMENUBAR
	}

	public static class HookManager
	{
		private static Dictionary<int, int> _systemMetrics = new Dictionary<int, int>();

		public static HookApiFlags InitializedFlags { get; private set; }
		public static string Path { get; private set; }
		public static APIHOOKHANDLER? Handler { get; private set; }
		public static HookApiFlags EnabledHooks { get; private set; }
		public static bool DrawMenuBar { get; private set; }
		public static bool ListBoxHook { get; private set; }
		public static bool HeaderTextColorHook { get; private set; }
		public static int HeaderTextColor { get; private set; }
		public static bool ButtonTextColorHook { get; private set; }
		public static int ButtonTextColor { get; private set; }
		public static int[] SystemColors { get; private set; }
		public static uint? TrademarkFlags { get; internal set; }

		public static IDictionary<int, int> SystemMetrics
		{
			get
			{
				return _systemMetrics;
			}
		}

		public static bool Initialize(HookApiFlags flags, string path)
		{
			InitializedFlags = flags;
			Path = path;
			return true;
		}

		public static void HookAPIProc(ref APIHOOKHANDLER handler)
		{
			Handler = handler;
		}

		public static void UnHookAPIProc()
		{
			Handler = null;
		}

		public static void EnableSystemHooks(HookApiFlags flags, bool enabled)
		{
			EnabledHooks = enabled ? EnabledHooks | flags : EnabledHooks & ~flags;
		}

		public static void EnableDrawMenuBar(bool enabled)
		{
			DrawMenuBar = enabled;
		}

		public static void EnableListBoxHook(IntPtr hTheme, bool enabled)
		{
			ListBoxHook = enabled;
		}

		public static void EnableHeaderTextColorHook(IntPtr hTheme, int color, bool enabled)
		{
			HeaderTextColor = color;
			HeaderTextColorHook = enabled;
		}

		public static void EnableButtonTextColorHook(IntPtr hTheme, int color, bool enabled)
		{
			ButtonTextColor = color;
			ButtonTextColorHook = enabled;
		}

		public static void SetSystemMetrics(int index, int value)
		{
			_systemMetrics[index] = value;
		}

		public static void SetSystemColors(int[] colors)
		{
			SystemColors = colors;
		}

		/// <summary>
		/// A system message reaches every open form of the calling thread, which is redrawn.
		/// </summary>
		public static void BroadcastSystemEvent(uint msg)
		{
			foreach(Form form in NativeMethods.ThreadForms())
			{
				form.Invalidate(true);
			}
		}

		public static void Shutdown()
		{
			InitializedFlags = 0;
			Path = null;
			Handler = null;
			EnabledHooks = 0;
			DrawMenuBar = ListBoxHook = HeaderTextColorHook = ButtonTextColorHook = false;
			HeaderTextColor = ButtonTextColor = 0;
			SystemColors = null;
			TrademarkFlags = null;
			_systemMetrics.Clear();
		}
	}
}
