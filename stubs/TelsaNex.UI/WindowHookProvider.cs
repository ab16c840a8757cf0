// Stand-in for the window-creation hook. No window creation can be hooked here: it walks the
// calling thread's forms and their controls instead, and in Automatic mode does so again each
// time the application goes idle.
using System;
using System.Collections;
using System.Windows.Forms;
using TelsaNex.UI.Interop;

namespace TelsaNex.UI
{
	public class WindowHookProvider : IDisposable
	{
		public enum HookMode
		{
			Automatic,
			Manual
		}

		private IWindowHook _windowHook;
		private HookMode _mode;
		private Hashtable _windows = new Hashtable();

		public WindowHookProvider(IWindowHook windowHook, HookMode mode)
		{
			_windowHook = windowHook;
			_mode = mode;
			if(_mode == HookMode.Automatic)
			{
				Application.Idle += OnApplicationIdle;
			}
		}

		/// <summary>
		/// The extenders, by window handle.
		/// </summary>
		public Hashtable Windows
		{
			get
			{
				return _windows;
			}
		}

		/// <summary>
		/// No native dialog runs here.
		/// </summary>
		public bool DialogActive
		{
			get
			{
				return false;
			}
		}

		public void HookWindows()
		{
			foreach(Form form in NativeMethods.ThreadForms())
			{
				Hook(form, true, true);
			}
		}

		public void HookChildControls(Form form)
		{
			foreach(Control control in form.Controls)
			{
				Hook(control, true, true);
			}
		}

		public void HookWindow(IntPtr handle, bool childControls)
		{
			Control control = NativeMethods.ControlFromHandle(handle);
			if(control != null)
			{
				Hook(control, childControls, false);
			}
		}

		public void UnHookWindow(IntPtr handle, bool childControls)
		{
			Control control = NativeMethods.ControlFromHandle(handle);
			if(childControls && control != null)
			{
				foreach(Control child in control.Controls)
				{
					if(child.IsHandleCreated)
					{
						UnHookWindow(child.Handle, true);
					}
				}
			}
			IExtenderControl extender = _windows[handle] as IExtenderControl;
			if(extender != null)
			{
				extender.Extend(false);
				_windowHook.OnDestroyControl(extender);
				_windows.Remove(handle);
			}
		}

		public void UnHookWindows()
		{
			foreach(IntPtr handle in new ArrayList(_windows.Keys))
			{
				UnHookWindow(handle, false);
			}
		}

		public void Dispose()
		{
			Application.Idle -= OnApplicationIdle;
		}

		/// <summary>
		/// Only windows that exist are hooked. A kept window is skipped when skipKept is set, and
		/// hooked anew otherwise.
		/// </summary>
		private void Hook(Control control, bool childControls, bool skipKept)
		{
			if(!control.IsHandleCreated)
			{
				return;
			}
			if(!skipKept || !_windows.ContainsKey(control.Handle))
			{
				Form form = control as Form;
				IExtenderControl extender = form != null ? _windowHook.OnCreateForm(form, new WindowStyles(form)) : _windowHook.OnCreateControl(control);
				if(extender != null)
				{
					_windows[control.Handle] = extender;
				}
			}
			if(childControls)
			{
				foreach(Control child in control.Controls)
				{
					Hook(child, true, skipKept);
				}
			}
		}

		private void OnApplicationIdle(object sender, EventArgs e)
		{
			HookWindows();
		}
	}
}
