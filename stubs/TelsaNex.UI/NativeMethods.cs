// Stand-in for the Win32 calls (user32/kernel32) and the hook DLL's trademark switch. There is no
// Win32 here: windows are the managed controls of the calling thread.
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

namespace TelsaNex.UI.Interop
{
	public static class NativeMethods
	{
		public delegate bool EnumThreadWindowsDelegate(IntPtr hWnd, IntPtr lParam);

		public struct RECT
		{
			public int left;
			public int top;
			public int right;
			public int bottom;
		}

		private const uint RDW_ALLCHILDREN = 0x80;
		private const uint RDW_UPDATENOW = 0x100;

		public static int GetCurrentThreadId()
		{
			return Thread.CurrentThread.ManagedThreadId;
		}

		/// <summary>
		/// Calls back with each open form created on the thread. Only the calling thread's forms
		/// can be told apart here, so another thread's ID enumerates nothing.
		/// </summary>
		public static bool EnumThreadWindows(int threadId, EnumThreadWindowsDelegate callback, IntPtr lParam)
		{
			if(threadId != GetCurrentThreadId())
			{
				return false;
			}
			foreach(Form form in ThreadForms())
			{
				if(!callback(form.Handle, lParam))
				{
					break;
				}
			}
			return true;
		}

		public static bool RedrawWindow(IntPtr hWnd, IntPtr lprcUpdate, IntPtr hrgnUpdate, uint flags)
		{
			Control control = ControlFromHandle(hWnd);
			if(control == null)
			{
				return false;
			}
			control.Invalidate((flags & RDW_ALLCHILDREN) != 0);
			if((flags & RDW_UPDATENOW) != 0)
			{
				control.Update();
			}
			return true;
		}

		public static IntPtr GetParent(IntPtr hWnd)
		{
			Control control = ControlFromHandle(hWnd);
			return control != null && control.Parent != null ? control.Parent.Handle : IntPtr.Zero;
		}

		public static uint ssapihook_10(uint flags)
		{
			HookManager.TrademarkFlags = flags;
			return flags;
		}

		/// <summary>
		/// Control.FromHandle, but null for a native window: Mono's throws InvalidCastException for
		/// a NativeWindow that belongs to no control.
		/// </summary>
		internal static Control ControlFromHandle(IntPtr hWnd)
		{
			try
			{
				return Control.FromHandle(hWnd);
			}
			catch(InvalidCastException)
			{
				return null;
			}
		}

		/// <summary>
		/// The open forms with a window, made on the calling thread.
		/// </summary>
		internal static Form[] ThreadForms()
		{
			List<Form> forms = new List<Form>();
			foreach(Form form in Application.OpenForms)
			{
				if(form.IsHandleCreated && !form.InvokeRequired)
				{
					forms.Add(form);
				}
			}
			return forms.ToArray();
		}
	}

	public static class NativeHelper
	{
		public static int TOINT32(IntPtr value)
		{
			return value.ToInt32();
		}
	}
}
