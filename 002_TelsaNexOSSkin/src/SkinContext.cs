/*
 * Drives application-wide skinning. It installs native API hooks and a window-hook provider,
 * builds a skin renderer from a compressed embedded skin resource, and attaches that renderer to
 * an extender for each hooked form, dialog, control or raw window. The hook provider calls back
 * through the IWindowHook methods as windows are created. The hooked scroll-bar and drawing APIs
 * call back through IAPIHookProc, which forwards each call to the matching extender or to the
 * renderer. Property setters only store values: LoadSkin must run before Refresh, which does
 * nothing without a loaded skin and, on its first successful call, activates hooking and pushes
 * the stored settings to the renderer. System colours are replaced both through the hook manager
 * and by writing into System.Drawing's private known-color table, whose saved original
 * RemoveApplicationSkin can restore.
 */
using System;
using System.Collections;
using System.IO;
using System.Drawing;
using System.Threading;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using TelsaNex.UI;
using TelsaNex.UI.Interop;
using TelsaNex.Drawing;
using System.IO.Compression;
using TelsaNex.VisualStyles;

namespace TelsaNex.OSSkin
{
	/// <summary>
	/// Constructing an instance initializes the hook manager and installs the API hooks at once,
	/// and Dispose shuts the hook manager down, so the instance's lifetime bounds all skinning
	/// work.
	/// </summary>
	internal sealed class SkinContext : IWindowHook, IAPIHookProc
	{
		/// <summary>
		/// Passed together with the enabled-hook flags to HookManager.Initialize in the
		/// constructor.
		/// </summary>
		private const string HOOK_DLL_PATH = "\\OSSkin\\3.2.9.5";

		private WindowHookProvider _hookProvider;
		private SkinRenderer _skinRenderer;
		private ShadowRenderer _shadowRenderer;
		private VisualStyleSkin _skin;

		private ToolStripRenderStyle _toolStripStyle;

		private APIHOOKHANDLER _hookHandler;
		private GDISurface _surface;

		private TargetControls _targetControls;
		private ShadowStyle _shadowStyle;
		private SkinMode _skinMode;
		
		/// <summary>
		/// Set through HostForm and read only once, at the first activation in Automatic mode, so
		/// that its child controls are hooked as well.
		/// </summary>
		private Form _hostForm;
		
		private Color _sysActiveCapText;
		private Color _sysInActiveCapText;

		/// <summary>
		/// Colour array taken from the current skin and indexed by SystemColorIndex; LoadSkin fills
		/// it and UpdateSystemColors reads it.
		/// </summary>
		private int[] _systemColors;
		/// <summary>
		/// Copy of System.Drawing's known-color table, taken on the first UpdateSystemColors call
		/// before any entry is overwritten; RestoreSystemColors copies entries back from it.
		/// </summary>
		private int[] _knownColors;

		/// <summary>
		/// The include and exclude tags are trimmed by their setters and are consulted only when
		/// TargetControls is TaggedControls, with the include tag taking precedence.
		/// </summary>
		private string _includeTag;
		private string _excludeTag;

		/// <summary>
		/// True only while ApplySkin's HookWindow call runs, which makes both CanExtend overloads
		/// return true for every window hooked in that call.
		/// </summary>
		private bool _overrideExtend;
		private bool _skinEnabled;
		private bool _shadowVisible;
		
		private bool _useSystemFonts;
		private bool _skinWin32Dialogs;
		private bool _skinFlatStyles;	
		private bool _skinToggleButtons;

		private bool _hookSysColors;
		private bool _hookSysDrawing;
		private bool _hookVisualStyles;
		private bool _hookSysMetrics;

		private bool 
			_customBkgrdPaint, 
			_textShadowVisible;
	
		private bool _showMDIMenu;
		private bool _showFocusCues;
		private bool _flatMenus;

		/// <summary>
		/// Set by the first Refresh that finds a skin loaded; until then both CanExtend overloads
		/// yield false unless _overrideExtend is set, so extenders are created but not extended.
		/// </summary>
		private bool _activated;
		private bool _enableAeroOpt;
		private bool _enableAeroTrans;

		private bool _disposed;
		/// <summary>
		/// Kept in a field so the delegate handed to EnumThreadWindows stays reachable by the
		/// garbage collector while native code calls back into it.
		/// </summary>
		private NativeMethods.EnumThreadWindowsDelegate _enumThreadUICallback;

		/// <summary>
		/// The defaults target all forms and controls, use bold shadows, and enable every system
		/// hook group except visual styles. The constructor throws if HookManager.Initialize fails,
		/// and it does so before any API handler is installed.
		/// </summary>
		public SkinContext(SkinMode mode)
		{
			_surface = new GDISurface(new Size(256, 256));

			_targetControls = TargetControls.FormsAndControls;
			_customBkgrdPaint = true;
			
			_shadowVisible = true;
			_shadowStyle = ShadowStyle.Bold;	
			_textShadowVisible = true;
			
			_useSystemFonts = false;

			_hookSysDrawing = true;
			_hookSysColors = true;
			_hookSysMetrics = true;
			_hookVisualStyles = false;

			_skinEnabled = true;
			_skinWin32Dialogs = true;
			_skinToggleButtons = true;
			_skinFlatStyles = true;

			_showMDIMenu = true;
			_showFocusCues = true;

			_skinMode = mode;
			_enableAeroOpt = true;
			_enableAeroTrans = true;

			_sysActiveCapText = SystemColors.ActiveCaptionText;
			_sysInActiveCapText = SystemColors.InactiveCaptionText;

			_shadowRenderer = new ShadowRenderer();
			_shadowRenderer.ShadowStyle = (int)_shadowStyle;

			_enumThreadUICallback = new NativeMethods.EnumThreadWindowsDelegate(EnumThreadUICallback);

			if(!HookManager.Initialize(HookApiFlags.ENABLEDHOOKS, HOOK_DLL_PATH))
			{
				throw new Exception("Unable to initialize hook manager for current thread");
			}

			// Every handler field is bound to this instance's explicit interface implementations
			// before the struct is passed by reference to HookManager.HookAPIProc;
			// RestoreApplicationSkin later passes the same struct again.
			_hookHandler = new APIHOOKHANDLER();
			_hookHandler._showScrollBarEvent = new ShowScrollBarEvent(((IAPIHookProc)this).ShowScrollBar);
			_hookHandler._enableScrollBarEvent = new EnableScrollBarEvent(((IAPIHookProc)this).EnableScrollBar);
			_hookHandler._setScrollPosEvent = new SetScrollPosEvent(((IAPIHookProc)this).SetScrollPos);			
			_hookHandler._getScrollInfoEvent = new GetScrollInfoEvent(((IAPIHookProc)this).GetScrollInfo);
			_hookHandler._setScrollInfoEvent = new SetScrollInfoEvent(((IAPIHookProc)this).SetScrollInfo);

			_hookHandler._drawEdgeEvent = new DrawEdgeEvent(((IAPIHookProc)this).DrawEdge);
			_hookHandler._drawFrameControlEvent = new DrawFrameControlEvent(((IAPIHookProc)this).DrawFrameControl);
			_hookHandler._drawThemeBackgroundEvent = new DrawThemeBackgroundEvent(((IAPIHookProc)this).DrawThemeBackground);
			
			HookManager.HookAPIProc(ref _hookHandler);

			// In Manual mode, Refresh and RestoreApplicationSkin never call HookWindows, so
			// windows get hooked only through ApplySkin.
			if(_skinMode == SkinMode.Automatic)
			{				
				_hookProvider = new WindowHookProvider(this, WindowHookProvider.HookMode.Automatic);
			}
			else
			{
				_hookProvider = new WindowHookProvider(this, WindowHookProvider.HookMode.Manual);
			}
		}

		/// <summary>
		/// LoadSkin indexes this array with the numeric value of a SkinStyle, so the entry order
		/// must match that enum, and a value outside 0 to 24 throws IndexOutOfRangeException. Each
		/// name is appended to the embedded-resource prefix to form the resource name.
		/// </summary>
		static string[] _skins = new string[]
		{
			"XP (Blue).dat", "XP (Silver).dat", "XP (Olive).dat", "XP (Royale).dat", "Office2007 (Blue).dat",
			"Office2007 (Black).dat", "Office2007 (Silver).dat", "Office2010 (Blue).dat", "Office2010 (Silver).dat",
			"Vista (Basic).dat", "Vista (Black).dat", "Vista (Silver).dat", "Aero (Blue).dat", "Aero (Blue).dat",
			"Aero (Black).dat", "Aero (Silver).dat", "Windows Metro (Blue).dat", "Windows Metro (White).dat",
			"OSX (Panther).dat", "OSX (Tiger).dat", "OSX (Panther).dat", "OSX (Leopard).dat", "OSX (iTunes).dat",
			"OSX (Brushed).dat", "OSX (Brushed).dat"
		};

		#region IDispose Implementation
		~SkinContext()
		{
			Dispose(false);
		}
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		/// <summary>
		/// Cleanup happens only when disposing is true and only once, so the finalizer's call with
		/// false changes nothing. The hook manager is shut down before windows are unhooked and
		/// renderers disposed, and clearing the references plus setting _disposed makes a second
		/// Dispose a no-op.
		/// </summary>
		internal void Dispose(bool disposing)
		{
			if(disposing && !_disposed)
			{
				HookManager.Shutdown();

				if(_hookProvider != null)
				{
					_hookProvider.UnHookWindows();
					_hookProvider.Dispose();
				}

				if(_skinRenderer != null)
				{
					_skinRenderer.Dispose();
				}

				if(_shadowRenderer != null)
				{
					_shadowRenderer.Dispose();
				}

				if(_surface != null)
				{
					_surface.Dispose();
				}

				if(_skin != null)
				{
					_skin.Dispose();
				}

				_hookProvider = null; 
				_skinRenderer = null;
				_shadowRenderer = null;
				_surface = null;
				_skin = null;
				_hostForm = null;

				_disposed = true;
			}
		}
		#endregion

		#region IWindowHook Implementation
		/// <summary>
		/// Builds a form extender, decides whether the form may be extended, sets up its shadow
		/// without repainting, and attaches the renderer only if a skin is loaded. A frameless form
		/// that is layered or has a Transparent back colour is never extended; for example, a
		/// borderless form with BackColor Transparent keeps canExtend false even when every control
		/// is targeted.
		/// </summary>
		IExtenderControl IWindowHook.OnCreateForm(Form form, WindowStyles styles)
		{
			IExtenderControl context = null;

			FormExtender formContext = WinFormsExtenderFactory.CreateFormExtender(form, styles);
			if(formContext != null)
			{
				bool canExtend = CanExtend(form);	
				if(!styles.Framed)
				{
					if(styles.Layered || form.BackColor.ToKnownColor() == KnownColor.Transparent)
					{
						canExtend = false;
					}
				}

				// With only forms targeted, background erasing is turned off;
				// UpdateApplicationControls applies the same rule to existing forms later.
				if(_targetControls == TargetControls.Forms)
				{
					formContext.EraseBackground = false;
				}

				UpdateWindowShadow(formContext, false);
				if(_skinRenderer != null)
				{
					formContext.Renderer = _skinRenderer;
					formContext.Extend(canExtend);
				}
				context = formContext;
			}
			return context;
		}

		/// <summary>
		/// Native dialogs are wrapped only when SkinNativeDialogs is on, and when a renderer exists
		/// they are always extended, regardless of TargetControls or tags.
		/// </summary>
		IExtenderControl IWindowHook.OnCreateDialog(IntPtr hWnd, WindowStyles styles)
		{
			IExtenderControl context = null;
			if(_skinWin32Dialogs)
			{
				context = Win32ExtenderFactory.CreateDialogExtender(hWnd, styles);
				if(context != null)
				{
					if(context is IShadowWindow)
					{
						UpdateWindowShadow((IShadowWindow)context, false);
					}
					if(_skinRenderer != null)
					{
						context.Renderer = _skinRenderer;
						context.Extend(true);
					}
				}
			}
			return context;
		}

		/// <summary>
		/// For a composite control whose Tag is a string, the tag is copied to all child controls
		/// before the extend check, so tag-based targeting treats those children the same way as
		/// their container.
		/// </summary>
		IExtenderControl IWindowHook.OnCreateControl(Control control)
		{
			IExtenderControl extender = WinFormsExtenderFactory.CreateControlExtender(control);
			if(extender != null)
			{
				if(extender.IsCompositeControl && control.Tag != null && control.Tag is string)
				{
					ApplyControlTags(control, control.Tag);
				}
				bool canExtend = CanExtend(control);
				if(_skinRenderer != null)
				{
					extender.Renderer = _skinRenderer;
					extender.Extend(canExtend);
				}
			}
			return extender;
		}
		/// <summary>
		/// Handles raw Win32 windows. While a dialog is active, windows of the system popup-menu
		/// class "#32768" get no extender; the first-character test runs before the full string
		/// comparison. Other windows inside a dialog are wrapped only if SkinNativeDialogs is on
		/// and are then always extended. Outside dialogs, CanExtend(hWnd, className) decides.
		/// </summary>
		IExtenderControl IWindowHook.OnCreateWindow(IntPtr hWnd, string className, WindowStyles styles)
		{
			IExtenderControl extender = null;

			if(_hookProvider.DialogActive && className[0] == '#' && className == "#32768")
			{
				return null;
			}
			if(!_hookProvider.DialogActive || (_skinWin32Dialogs && _hookProvider.DialogActive))
			{
				extender = Win32ExtenderFactory.CreateControlExtender(hWnd, className, styles);
				if(extender != null)
				{
					bool canExtend;
					if(_hookProvider.DialogActive)
					{
						canExtend = true;
					}
					else
					{
						canExtend = CanExtend(hWnd, className);
					}

					if(_skinRenderer != null)
					{
						extender.Renderer = _skinRenderer;
						extender.Extend(canExtend);
					}
				}
			}
			return extender;
		}
		/// <summary>
		/// Destroy notifications from the hook provider are ignored; these three methods are empty.
		/// </summary>
		void IWindowHook.OnDestroyDialog(IntPtr hWnd)
		{
		}
		void IWindowHook.OnDestroyControl(IExtenderControl extender)
		{
		}
		void IWindowHook.OnDestroyWindow(IExtenderControl extender)
		{
		}
		#endregion
		#region IAPIHookProc Implementation
		/// <summary>
		/// Each scroll-bar hook looks up the extender registered for hwnd. If that extender
		/// implements IScrollBarHandler, the call is forwarded to it; otherwise a default is
		/// returned, which is true here and 0 for SetScrollPos and SetScrollInfo.
		/// </summary>
		bool IAPIHookProc.ShowScrollBar(IntPtr hwnd, int wBar, bool fShow)
		{
			IScrollBarHandler scrollBarHandler = _hookProvider.Windows[hwnd] as IScrollBarHandler;
			if(scrollBarHandler != null)
			{
				return scrollBarHandler.ShowScrollBar(hwnd, wBar, fShow);
			}
			return true;
		}
		bool IAPIHookProc.EnableScrollBar(IntPtr hwnd, int wSBflags, uint wArrows)
		{
			IScrollBarHandler scrollBarHandler = _hookProvider.Windows[hwnd] as IScrollBarHandler;
			if(scrollBarHandler != null)
			{
				return scrollBarHandler.EnableScrollBar(hwnd, wSBflags, wArrows);
			}
			return true;
		}
		int IAPIHookProc.SetScrollPos(IntPtr hwnd, int nBar, int nPos, bool fRedraw)
		{
			IScrollBarHandler scrollBarHandler = _hookProvider.Windows[hwnd] as IScrollBarHandler;
			if(scrollBarHandler != null)
			{
				return scrollBarHandler.SetScrollPos(hwnd, nBar, nPos, fRedraw);
			}
			return 0;
		}
		bool IAPIHookProc.GetScrollInfo(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi)
		{
			IScrollBarHandler scrollBarHandler = _hookProvider.Windows[hwnd] as IScrollBarHandler;
			if(scrollBarHandler != null)
			{
				return scrollBarHandler.GetScrollInfo(hwnd, fnBar, ref lpsi);
			}
			return true;
		}
		int IAPIHookProc.SetScrollInfo(IntPtr hwnd, int fnBar, ref SCROLLINFO lpsi, bool fRedraw)
		{
			IScrollBarHandler scrollBarHandler = _hookProvider.Windows[hwnd] as IScrollBarHandler;
			if(scrollBarHandler != null)
			{
				return scrollBarHandler.SetScrollInfo(hwnd, fnBar, ref lpsi, fRedraw);
			}
			return 0;
		}
		/// <summary>
		/// The drawing hooks forward straight to the current skin renderer through its
		/// ISystemRenderer or IUXThemeRenderer interface, so a renderer from LoadSkin must already
		/// exist.
		/// </summary>
		bool IAPIHookProc.DrawEdge(IntPtr hDC, ref NativeMethods.RECT lprc, int edges, int grfFlags)
		{
			ISystemRenderer renderer = _skinRenderer as ISystemRenderer;
			return renderer.DrawEdge(hDC, ref lprc, edges, grfFlags);
		}
		bool IAPIHookProc.DrawFrameControl(IntPtr hDC, ref NativeMethods.RECT lprc, int uType, int uState)
		{
			ISystemRenderer renderer = _skinRenderer as ISystemRenderer;
			return renderer.DrawFrameControl(hDC, ref lprc, uType, uState);
		}
		int IAPIHookProc.DrawThemeBackground(IntPtr hTheme, IntPtr hDC, int iPartID, int iStateID, 
											 ref NativeMethods.RECT pRect, IntPtr pClipRect)
		{
			IUXThemeRenderer renderer = _skinRenderer as IUXThemeRenderer;
			return renderer.DrawThemeBackground(hTheme, hDC, iPartID, iStateID, ref pRect, pClipRect);
		}
		#endregion

		#region SkinContext Internal Methods
		/// <summary>
		/// Does nothing while skinning is removed. Style 0, for example, opens the fixed prefix
		/// plus "XP (Blue).dat". Only a skin whose Version is "5.0.0" replaces the current one; any
		/// other is disposed, and the previous skin and renderer stay in place.
		/// </summary>
		internal void LoadSkin(SkinStyle style)
		{
			if(_skinEnabled == true)
			{
				string skinPath = _skins[(int)style];
				using(Stream skinStream = GetDecompressedResource("TelsaNex.OSSkin.TelsaNex.OSSkin.Resources." + skinPath))
				{
					VisualStyleSkin skin = new VisualStyleSkin(skinStream);
					if(skin.Version == "5.0.0")
					{
						if(_skin != null)
						{
							_skin.Dispose();
						}
						if(_skinRenderer != null)
						{
							_skinRenderer.Dispose();
						}

						_skin = skin;
						// A new renderer is built from the stored settings, but existing extenders
						// still hold the previous, now disposed, renderer until a Refresh with
						// RefreshFlags.Skin reassigns it.
						_skinRenderer = new SkinRenderer(_skin);
						_skinRenderer.EraseControlBackground = !_customBkgrdPaint;
						_skinRenderer.OverrideControlColors = !_hookSysColors;
						_skinRenderer.UseSystemFonts = _useSystemFonts;
						_skinRenderer.EnableTextShadow = _textShadowVisible;
						_skinRenderer.EnableToggleButtons = _skinToggleButtons;
						// EnableFlatStyles receives the inverse of the SkinFlatStyles setting,
						// here and in Refresh alike.
						_skinRenderer.EnableFlatStyles = !_skinFlatStyles;
						// FlatMenus is forced on here; the next Refresh replaces it with the value
						// of the FlatMenus property.
						_skinRenderer.FlatMenus = true;
						_skinRenderer.ShowMDIMenu = _showMDIMenu;
						_skinRenderer.ShowFocusCues = _showFocusCues;
						_skinRenderer.EraseClippedControls = true;
						_skinRenderer.EnableAeroOptimizations = _enableAeroOpt;
						_skinRenderer.EnableAeroTransitions = _enableAeroTrans;

						ProfessionalToolStripStyle toolStyle = GetProfToolStripStyle(_toolStripStyle);
						_skinRenderer.ToolStripRenderer = new ProfessionalToolstripRenderer(_skinRenderer, toolStyle);
						
						// A skin named MacOSX, compared case-insensitively, gets tool strips
						// without rounded edges.
						if(String.Compare(_skin.Name, "MacOSX", StringComparison.OrdinalIgnoreCase) == 0)
						{
							((ProfessionalToolstripRenderer)_skinRenderer.ToolStripRenderer).RoundedEdges = false;
						}
						// Caption, caption-button, frame and scroll-bar metrics are overridden
						// from the skin's metrics table. Menu height keeps the real system value,
						// and the padded border is forced to 0.
						HookManager.SetSystemMetrics(SM_CYCAPTION, _skin.Metrics.CaptionHeightAdjust);
						HookManager.SetSystemMetrics(SM_CXSIZE, _skin.Metrics.CaptionHeightAdjust);
						HookManager.SetSystemMetrics(SM_CYSIZE, _skin.Metrics.CaptionHeightAdjust);
						HookManager.SetSystemMetrics(SM_CYSMCAPTION, _skin.Metrics.SMCaptionHeightAdjust);
						HookManager.SetSystemMetrics(SM_CXSMSIZE, _skin.Metrics.SMCaptionHeightAdjust);
						HookManager.SetSystemMetrics(SM_CYSMSIZE, _skin.Metrics.SMCaptionHeightAdjust);
						HookManager.SetSystemMetrics(SM_CXFRAME, _skin.Metrics.SizingFrameWidth);
						HookManager.SetSystemMetrics(SM_CYFRAME, _skin.Metrics.SizingFrameWidth);
						HookManager.SetSystemMetrics(SM_CXDLGFRAME, _skin.Metrics.FixedFrameWidth);
						HookManager.SetSystemMetrics(SM_CYDLGFRAME, _skin.Metrics.FixedFrameWidth);
						HookManager.SetSystemMetrics(SM_CXVSCROLL, _skin.Metrics.ScrollBarWidth);
						HookManager.SetSystemMetrics(SM_CYHSCROLL, _skin.Metrics.ScrollBarHeight);
						HookManager.SetSystemMetrics(SM_CYMENU, SystemInformation.MenuHeight);
						HookManager.SetSystemMetrics(SM_CXPADDEDBORDER, 0);

						// The skin's colour array is stored for UpdateSystemColors and also passed
						// to the hook manager.
						_systemColors = _skin.GetSystemColors();
						HookManager.SetSystemColors(_systemColors);
					}
					else
					{
						skin.Dispose();
					}
				}
			}
		}
		/// <summary>
		/// Does nothing unless a skin is loaded and skinning is enabled. _activated is set before
		/// HookWindows runs, so extenders created during that call already pass CanExtend. The
		/// stored settings are then copied to both renderers, and the flagged steps run in a fixed
		/// order: skin, tool strips, controls, system colours, redraw, shadow. For example, Skin |
		/// Redraw (2 + 32 = 34) reassigns the renderer to every extender and then redraws all of
		/// the thread's windows.
		/// </summary>
		internal void Refresh(SkinContext.RefreshFlags state)
		{
			if(_skin != null && _skinEnabled)
			{
				ValidateLicense();

				if(!_activated)
				{
					_activated = true;

					if(_skinMode == SkinMode.Automatic)
					{
						_hookProvider.HookWindows();
						if(_hostForm != null)
						{
							_hookProvider.HookChildControls(_hostForm);
						}
					}
				}
				UpdateSystemHooks(true);

				_skinRenderer.OverrideControlColors = !_hookSysColors;
				_skinRenderer.EraseControlBackground = !_customBkgrdPaint;
				_skinRenderer.UseSystemFonts = _useSystemFonts;
				_skinRenderer.EnableTextShadow = _textShadowVisible;
				_skinRenderer.EnableToggleButtons = _skinToggleButtons;
				_skinRenderer.EnableFlatStyles = !_skinFlatStyles;
				_skinRenderer.FlatMenus = _flatMenus;
				_skinRenderer.ShowMDIMenu = _showMDIMenu;
				_skinRenderer.ShowFocusCues = _showFocusCues;
				_shadowRenderer.ShadowStyle = (int)_shadowStyle;
				
				_skinRenderer.EnableAeroOptimizations = _enableAeroOpt;
				_skinRenderer.EnableAeroTransitions = _enableAeroTrans;

				if((state & SkinContext.RefreshFlags.Skin) != 0)
				{
					UpdateApplicationSkin();
				}

				if((state & SkinContext.RefreshFlags.ToolStrips) != 0)
				{
					UpdateToolStripControls();
				}

				if((state & SkinContext.RefreshFlags.Controls) != 0)
				{
					UpdateApplicationControls();
				}

				if((state & SkinContext.RefreshFlags.SystemColors) != 0)
				{
					UpdateSystemColors();
				}

				if((state & SkinContext.RefreshFlags.Redraw) != 0)
				{
					RedrawApplicationUI(TargetControls.FormsAndControls);
				}

				if((state & SkinContext.RefreshFlags.Shadow) != 0)
				{
					UpdateApplicationShadow();
				}
			}
		}

		/// <summary>
		/// Acts only on a control that has a handle and a WinForms extender. Enabling custom
		/// background paint turns the extender's erasing off, and then the control and its children
		/// are invalidated.
		/// </summary>
		internal void EnableCustomBackgroundPaint(Control control, bool enabled)
		{
			if(control.IsHandleCreated)
			{
				WinFormsExtenderControl extender = _hookProvider.Windows[control.Handle] as WinFormsExtenderControl;
				if(extender != null)
				{
					extender.EraseBackground = !enabled;
					control.Invalidate(true);
				}
			}
		}

		/// <summary>
		/// Uses the same lookup as EnableCustomBackgroundPaint, sets CustomPaint, and invalidates
		/// the control together with its children.
		/// </summary>
		internal void EnableCustomPaint(Control control, bool enabled)
		{
			if(control.IsHandleCreated)
			{
				WinFormsExtenderControl extender = _hookProvider.Windows[control.Handle] as WinFormsExtenderControl;
				if(extender != null)
				{
					extender.CustomPaint = enabled;
					control.Invalidate(true);
				}
			}
		}

		/// <summary>
		/// Tells a transparency-capable extender which control supplies its background and then
		/// repaints the control; controls without a handle or without such an extender are ignored.
		/// </summary>
		internal void PaintBackground(Control control, Control parent)
		{
			if(control.IsHandleCreated)
			{
				ITransparentControl extender = _hookProvider.Windows[control.Handle] as ITransparentControl;
				if(extender != null)
				{
					extender.BackgroundControl = parent;
					control.Invalidate();
				}
			}
		}

		/// <summary>
		/// Acts only while skinning is enabled. System hooks are turned off and the API and window
		/// hooks removed before colours are restored, and the thread's windows are redrawn last so
		/// they repaint unskinned. The saved colour table is restored only when system-colour
		/// hooking is on.
		/// </summary>
		internal void RemoveApplicationSkin()
		{
			if(_skinEnabled)
			{
				_skinEnabled = false;
				
				UpdateSystemHooks(false);
				HookManager.UnHookAPIProc();
				_hookProvider.UnHookWindows();

				if(_hookSysColors)
				{
					RestoreSystemColors();
				}
			
				RedrawApplicationUI(TargetControls.FormsAndControls);
			}
		}

		/// <summary>
		/// Reverses RemoveApplicationSkin: system hooks and the same API handler struct are
		/// reinstalled, and in Automatic mode windows are rehooked, colours reapplied and shadows
		/// recreated. UpdateSystemHooks reads _skin here, so a skin must have been loaded.
		/// _skinEnabled is set only after these steps, and then everything is redrawn.
		/// </summary>
		internal void RestoreApplicationSkin()
		{
			if(!_skinEnabled)
			{
				UpdateSystemHooks(true);
				HookManager.HookAPIProc(ref _hookHandler);

				if(_skinMode == SkinMode.Automatic)
				{
					_hookProvider.HookWindows();
					if(_hookSysColors)
					{
						UpdateSystemColors();
					}

					CreateApplicationShadow();
				}
				_skinEnabled = true;
				RedrawApplicationUI(TargetControls.FormsAndControls);
			}
		}

		internal void ApplySkin(Form form)
		{
			ApplySkin(form, true);
		}
		internal void RemoveSkin(Form form)
		{
			RemoveSkin(form, true);
		}

		/// <summary>
		/// _overrideExtend is raised only for the duration of HookWindow, so every window hooked
		/// there is extended regardless of activation, TargetControls or tags, and a Form also gets
		/// its shadow created. The call is ignored while skinning is removed or before the handle
		/// exists.
		/// </summary>
		internal void ApplySkin(Control control, bool childControls)
		{
			if(_skinEnabled && control.IsHandleCreated)
			{
				_overrideExtend = true;
				_hookProvider.HookWindow(control.Handle, childControls);
				_overrideExtend = false;

				Form form = control as Form;
				if(form != null)
				{
					CreateFormShadow(form);
				}
			}

		}
		/// <summary>
		/// Mirrors ApplySkin but does no shadow handling.
		/// </summary>
		internal void RemoveSkin(Control control, bool childControls)
		{
			if(_skinEnabled && control.IsHandleCreated)
			{
				_hookProvider.UnHookWindow(control.Handle, childControls);
			}
		}

		
		#endregion
		#region SkinContext Properties
		internal Form HostForm
		{
			set
			{
				_hostForm = value;
			}
		}
		internal SkinRenderer Renderer
		{
			get
			{
				return _skinRenderer;
			}
		}		
		/// <summary>
		/// The setter trims non-null values, so " skin " is stored as "skin". CanExtend compares
		/// the stored tag with Tag.ToString() without trimming that side, and it treats an empty
		/// string the same as no tag.
		/// </summary>
		internal string IncludeTag
		{
			get
			{
				return _includeTag;
			}
			set
			{
				if(value != null) 
				{
					_includeTag = value.Trim();
				}
				else
				{
					_includeTag = value;
				}
			}
		}
		internal string ExcludeTag
		{
			get
			{
				return _excludeTag;
			}
			set
			{              
				if(value != null) 
				{
					_excludeTag = value.Trim();
				}
				else
				{
					_excludeTag = value;
				}				
			}
		}

		/// <summary>
		/// These setters only store values. The renderer sees the stored values at the next
		/// LoadSkin or Refresh, and TargetControls affects windows as they are created and existing
		/// windows on a Refresh with RefreshFlags.Controls.
		/// </summary>
		internal TargetControls TargetControls
		{
			set
			{
				_targetControls = value;
			}
		}

		internal bool CustomBackgroundPaint
		{
			set
			{
				_customBkgrdPaint = value;
			}
		}

		/// <summary>
		/// The hook flags take effect through UpdateSystemHooks, which Refresh and
		/// RestoreApplicationSkin call.
		/// </summary>
		internal bool HookVisualStyles
		{
			set
			{
				_hookVisualStyles = value;
			}
		}

		/// <summary>
		/// Besides the hook itself, this chooses between the two colour-update paths in
		/// UpdateSystemColors and decides whether RemoveApplicationSkin restores the saved colour
		/// table.
		/// </summary>
		internal bool HookSystemColors
		{
			set
			{
				_hookSysColors = value;
			}
		}

		internal bool HookSystemDrawing
		{
			set
			{
				_hookSysDrawing = value;
			}
		}
		
		internal bool HookSystemMetrics
		{
			set
			{
				_hookSysMetrics = value;
			}
		}

		internal ToolStripRenderStyle ToolStripStyle
		{
			set
			{
				_toolStripStyle = value;
			}
		}

		internal bool ShowMDIMenu
		{
			set
			{
				_showMDIMenu = value;
			}
		}

		internal bool ShowFocusCues
		{
			set
			{
				_showFocusCues = value;
			}
		}
	
		internal bool UseSystemFonts
		{
			set
			{ 
				_useSystemFonts = value; 
			}
		}
		/// <summary>
		/// Besides native dialog wrapping, this gates the system-colour API hook and the choice of
		/// colour-update path.
		/// </summary>
		internal bool SkinNativeDialogs
		{
			set
			{
				_skinWin32Dialogs = value;
			}
		}
		public bool SkinToggleButtons
		{
			set
			{
				_skinToggleButtons = value;
			}
		}
		public bool SkinFlatStyles
		{
			set
			{
				_skinFlatStyles = value;
			}
		}
		public bool FlatMenus
		{
			set
			{
				_flatMenus = value;
			}
		}
		internal bool ShadowVisible
		{
			set
			{
				_shadowVisible = value;
			}
		}
		internal bool TextShadowVisible
		{
			set
			{
				_textShadowVisible = value;
			}
		}

		internal bool EnableAeroOptimizations
		{
			set
			{
				_enableAeroOpt = value;
			}
		}
		internal bool EnableAeroTransitions
		{
			set
			{
				_enableAeroTrans = value;
			}
		}
		/// <summary>
		/// ShadowStyle.Small selects two-edge shadows in UpdateWindowShadow, and every other style
		/// adds the bottom edge.
		/// </summary>
		internal ShadowStyle ShadowStyle
		{
			set
			{
				_shadowStyle = value;
			}
		}
		#endregion
		#region SkinContext Implementation
		/// <summary>
		/// Inflates a deflate-compressed manifest resource into a memory stream in 16 KB chunks. A
		/// missing resource yields a null stream, which the DeflateStream constructor rejects with
		/// ArgumentNullException.
		/// </summary>
		private Stream GetDecompressedResource(string resourceName)
		{
			Assembly assembly = Assembly.GetExecutingAssembly();
			using(Stream compressedStream = assembly.GetManifestResourceStream(resourceName))
			{
				MemoryStream memoryStream = new MemoryStream();
				using(DeflateStream deflateStream = new DeflateStream(compressedStream, CompressionMode.Decompress))
				{
					int bytesRead = 0;
					byte[] buff = new byte[16384];
					do
					{
						// Read returns 0 only at the end of the data, and the final zero-length
						// Write then adds nothing.
						bytesRead = deflateStream.Read(buff, 0, buff.Length);
						memoryStream.Write(buff, 0, bytesRead);
					}
					while(bytesRead != 0);
				}
				// Rewound so the reader starts at the first byte; the caller owns and disposes the
				// returned stream.
				memoryStream.Position = 0;
				return memoryStream;	
			}
		}
	
		/// <summary>
		/// Works on a snapshot array, so the loops do not enumerate the live Windows collection.
		/// Every extender receives the current renderer first; then tool strips are refreshed, and
		/// after them all other extenders.
		/// </summary>
		private void UpdateApplicationSkin()
		{
			IExtenderControl[] controls = new IExtenderControl[_hookProvider.Windows.Count];
			_hookProvider.Windows.Values.CopyTo(controls, 0);

			for(int i = 0; i < controls.Length; i++)
			{
				controls[i].Renderer = _skinRenderer;
			}

			for(int i = 0; i < controls.Length; i++)
			{
				if(controls[i].IsToolStrip)
				{
					controls[i].Refresh();
				}
			}

			for(int i = 0; i < controls.Length; i++)
			{
				if(!controls[i].IsToolStrip)
				{
					controls[i].Refresh();
				}
			}
		}

		/// <summary>
		/// Re-evaluates CanExtend for every hooked window. Extenders backed by a WinForms control
		/// use the control overload, and forms additionally get EraseBackground set according to
		/// whether only forms are targeted.
		/// </summary>
		private void UpdateApplicationControls()
		{
			IExtenderControl[] controls = new IExtenderControl[_hookProvider.Windows.Count];
			_hookProvider.Windows.Values.CopyTo(controls, 0);

			IExtenderControl extender;
			for(int i = 0; i < controls.Length; i++)
			{
				extender = controls[i];

				bool canExtend = false;
				if(extender.Control != null)
				{
					canExtend = CanExtend(extender.Control);
					if(extender is FormExtender)
					{
						FormExtender formExtender = (FormExtender)extender;

						if(_targetControls == TargetControls.Forms)
						{
							formExtender.EraseBackground = false;
						}
						else
						{
							formExtender.EraseBackground = true;
						}
						// A form whose extended state already matches the new result is
						// invalidated, so its new EraseBackground value is repainted.
						if(formExtender.IsExtended == canExtend)
						{
							formExtender.Invalidate();
						}
					}
				}
				else
				{
					// Native windows are passed an empty class name here, so the ComboLBox rule in
					// CanExtend never applies to them.
					canExtend = CanExtend(extender.Handle, "");
				}
				extender.Extend(canExtend);

				// Extended windows with a shadow get a shadow handle created on demand and their
				// shadow settings applied with a repaint.
				if(canExtend && (extender is IShadowWindow))
				{
					IShadowWindow window = (IShadowWindow)extender;
					if(!window.Shadow.IsHandleCreated)
					{ 
						window.Shadow.CreateControl();
					}
					UpdateWindowShadow(window, true);
				}
			}
		}

		/// <summary>
		/// Builds a new tool-strip renderer from the current ToolStripStyle, then reassigns the
		/// renderer to and refreshes only the ToolStripExtender instances.
		/// </summary>
		private void UpdateToolStripControls()
		{			
			ProfessionalToolStripStyle toolStyle = GetProfToolStripStyle(_toolStripStyle);

			_skinRenderer.ToolStripRenderer = new ProfessionalToolstripRenderer(_skinRenderer, toolStyle);
	
			IExtenderControl[] controls = new IExtenderControl[_hookProvider.Windows.Count];
			_hookProvider.Windows.Values.CopyTo(controls, 0);

			for(int i = 0; i < controls.Length; i++)
			{
				if(controls[i] is ToolStripExtender)
				{
					controls[i].Renderer = _skinRenderer;
					controls[i].Refresh();
				}
			}
		}
		
		private void UpdateApplicationShadow()
		{
			ICollection extenders = _hookProvider.Windows.Values;
			foreach(IExtenderControl extender in extenders)
			{
				if(extender is IShadowWindow)
				{
					UpdateWindowShadow((IShadowWindow)extender, true);
				}
			}
		}

		/// <summary>
		/// Assigns the shared shadow renderer and the edges: ShadowStyle.Small gives DownRight,
		/// while Bold gives DownRightBottom. Enabled follows ShadowVisible, and the shadow repaints
		/// only when refresh is true; window creation passes false.
		/// </summary>
		private void UpdateWindowShadow(IShadowWindow extender, bool refresh)
		{
			ShadowExtender window = extender.Shadow;

			window.Renderer = _shadowRenderer;
			window.Edges = _shadowStyle != ShadowStyle.Small ? TelsaNex.UI.ShadowEdges.DownRightBottom : TelsaNex.UI.ShadowEdges.DownRight;
			window.Enabled = _shadowVisible;

			if(refresh)
			{
				window.Refresh();
			}
		}

		/// <summary>
		/// Only Automatic mode enables the system hook groups, each according to its stored
		/// setting.
		/// </summary>
		private void UpdateSystemHooks(bool enabled)
		{
			if(_skinMode == SkinMode.Automatic)
			{
				if(enabled)
				{
					HookManager.EnableSystemHooks(HookApiFlags.ALLSCROLLBAR, true);
					HookManager.EnableSystemHooks(HookApiFlags.ALLUXTHEME, _hookVisualStyles);

					// The system-colour API hook is on only when both colour hooking and native
					// dialog skinning are on; in the other colour-hook case, UpdateSystemColors
					// uses the reflection path instead.
					if(_hookSysColors && _skinWin32Dialogs)
					{
						HookManager.EnableSystemHooks(HookApiFlags.ALLSYSCOLOR, _hookSysColors);
					}
					else
					{
						HookManager.EnableSystemHooks(HookApiFlags.ALLSYSCOLOR, false);
					}

					HookManager.EnableSystemHooks(HookApiFlags.ALLSYSDRAWING, _hookSysDrawing);
					HookManager.EnableSystemHooks(HookApiFlags.ALLSYSMETRICS, _hookSysMetrics);

					HookManager.EnableSystemHooks(HookApiFlags.DRAWMENUBAR, true);
					HookManager.EnableDrawMenuBar(true);

					if(Platform.IsWinVistaPlus)
					{
						HookManager.EnableListBoxHook(UxThemeHandles.ListBox.Handle, true);
					}
					// Header and button text colours fall back to the skin's BtnText metric when
					// the element colour is empty; this reads _skin, so a skin must be loaded.
					GDIColor textColor;
					GDIColor hColor = _skin.Header.Element.TextColor;
					textColor = (hColor.IsEmpty) ? _skin.Metrics.BtnText : _skin.Header.Element.TextColor;
					
					HookManager.EnableHeaderTextColorHook(UxThemeHandles.Header.Handle, textColor.Value, true);
					textColor = (!_skin.Button.Element.TextColor.IsEmpty) ? _skin.Button.Element.TextColor : _skin.Metrics.BtnText;
					HookManager.EnableButtonTextColorHook(UxThemeHandles.Button.Handle, textColor.Value, true);
				}
				else
				{
					// Disabling switches the scroll-bar hooks and every other hook group off,
					// while EnableDrawMenuBar(true) is still called, as it is in every branch.
					HookManager.EnableSystemHooks(HookApiFlags.ALLSCROLLBAR, enabled);

					HookManager.EnableSystemHooks(HookApiFlags.ALLUXTHEME, false);
					HookManager.EnableSystemHooks(HookApiFlags.ALLSYSCOLOR, false);
					HookManager.EnableSystemHooks(HookApiFlags.ALLSYSDRAWING, false);
					HookManager.EnableSystemHooks(HookApiFlags.ALLSYSMETRICS, false);
					HookManager.EnableSystemHooks(HookApiFlags.DRAWMENUBAR, false);
					HookManager.EnableDrawMenuBar(true);
				}
			}
			else
			{
				// In Manual mode only the scroll-bar hooks follow the enabled argument, and all
				// other groups stay off.
				HookManager.EnableSystemHooks(HookApiFlags.ALLSCROLLBAR, enabled);

				HookManager.EnableSystemHooks(HookApiFlags.ALLUXTHEME, false);
				HookManager.EnableSystemHooks(HookApiFlags.ALLSYSCOLOR, false);
				HookManager.EnableSystemHooks(HookApiFlags.ALLSYSDRAWING, false);
				HookManager.EnableSystemHooks(HookApiFlags.ALLSYSMETRICS, false);
				HookManager.EnableSystemHooks(HookApiFlags.DRAWMENUBAR, false);
				HookManager.EnableDrawMenuBar(true);
			}
		}

		/// <summary>
		/// Makes System.Drawing's SystemColors report the skin's colours and then notifies windows,
		/// using one of two notification paths.
		/// </summary>
		private void UpdateSystemColors()
		{
			try
			{
				// Reads the private static colorTable array of System.Drawing.KnownColorTable by
				// reflection and overwrites entries in place, converting each skin colour from a
				// GDI colour to ARGB. Any failure, such as the type or field being absent, is
				// swallowed, and the entries written before the failure remain.
				Type knownColorTable = typeof(KnownColor).Assembly.GetType("System.Drawing.KnownColorTable");
				int[] colorTable = (int[])knownColorTable.InvokeMember("colorTable",	BindingFlags.Static | 
																						BindingFlags.NonPublic | 
																						BindingFlags.GetField, null, null, null);
				// The untouched table is copied only on the first call, so later calls never
				// replace the saved originals with skin colours.
				if(_knownColors == null)
				{
					_knownColors = new int[colorTable.Length];
					colorTable.CopyTo(_knownColors, 0);
				}
				colorTable[(int)KnownColor.ActiveBorder] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_ACTIVEBORDER]);
				colorTable[(int)KnownColor.ActiveCaption] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_ACTIVECAPTION]);
				colorTable[(int)KnownColor.ActiveCaptionText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_CAPTIONTEXT]);
				colorTable[(int)KnownColor.AppWorkspace] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_APPWORKSPACE]);

				colorTable[(int)KnownColor.ButtonFace] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_3DFACE]);
				colorTable[(int)KnownColor.ButtonHighlight] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_3DHIGHLIGHT]);
				colorTable[(int)KnownColor.ButtonShadow] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_3DSHADOW]);

				// Control and ButtonFace both take COLOR_3DFACE.
				colorTable[(int)KnownColor.Control] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_3DFACE]);
				colorTable[(int)KnownColor.ControlDark] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_BTNSHADOW]);
				colorTable[(int)KnownColor.ControlDarkDark] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_3DDKSHADOW]);
				colorTable[(int)KnownColor.ControlLight] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_3DLIGHT]);
				colorTable[(int)KnownColor.ControlLightLight] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_BTNHIGHLIGHT]);
				colorTable[(int)KnownColor.ControlText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_BTNTEXT]);
				colorTable[(int)KnownColor.Desktop] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_DESKTOP]);

				colorTable[(int)KnownColor.GradientActiveCaption] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_GRADIENTACTIVECAPTION]);
				colorTable[(int)KnownColor.GradientInactiveCaption] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_GRADIENTINACTIVECAPTION]);
				colorTable[(int)KnownColor.GrayText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_GRAYTEXT]);

				colorTable[(int)KnownColor.Highlight] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_HIGHLIGHT]);
				colorTable[(int)KnownColor.HighlightText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_HIGHLIGHTTEXT]);
				colorTable[(int)KnownColor.HotTrack] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_HOTLIGHT]);

				colorTable[(int)KnownColor.InactiveBorder] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_INACTIVEBORDER]);
				colorTable[(int)KnownColor.InactiveCaption] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_INACTIVECAPTION]);
				colorTable[(int)KnownColor.InactiveCaptionText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_INACTIVECAPTIONTEXT]);
				colorTable[(int)KnownColor.Info] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_INFOBK]);
				colorTable[(int)KnownColor.InfoText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_INFOTEXT]);

				colorTable[(int)KnownColor.Menu] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_MENU]);
				colorTable[(int)KnownColor.MenuBar] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_MENUBAR]);
				colorTable[(int)KnownColor.MenuHighlight] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_MENUHILIGHT]);
				colorTable[(int)KnownColor.MenuText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_MENUTEXT]);

				colorTable[(int)KnownColor.ScrollBar] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_SCROLLBAR]);

				colorTable[(int)KnownColor.Window] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_WINDOW]);
				colorTable[(int)KnownColor.WindowFrame] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_WINDOWFRAME]);
				colorTable[(int)KnownColor.WindowText] = GDIColor.ToArgbColor(_systemColors[(int)TelsaNex.UI.SystemColorIndex.COLOR_WINDOWTEXT]);
			}
			catch
			{
			}

			// With colour hooking on and native dialogs not skinned, System.Drawing's own colour
			// tracker is invoked as if the user had changed colours, and then all thread windows
			// are redrawn. Otherwise WM_SYSCOLORCHANGE is broadcast and pending messages are
			// pumped between zero-length sleeps, with any exception ignored.
			if(_hookSysColors && !_skinWin32Dialogs)
			{ 
				Type systemTracker = typeof(KnownColor).Assembly.GetType("System.Drawing.Internal.SystemColorTracker");
				object[] args;
				args = new object[] { this, new UserPreferenceChangedEventArgs(UserPreferenceCategory.Color) };
				
				systemTracker.InvokeMember("OnUserPreferenceChanged", BindingFlags.Static | 
																	  BindingFlags.NonPublic | 
																	  BindingFlags.InvokeMethod, null, null, 
																	  args);
				RedrawApplicationUI(TargetControls.FormsAndControls);
			}
			else
			{
				HookManager.BroadcastSystemEvent(WM_SYSCOLORCHANGE);
				try
				{
					Thread.Sleep(0);
					Application.DoEvents();
					Thread.Sleep(0);
				}
				catch
				{
				}
			}
		}
		/// <summary>
		/// Copies back only the entries UpdateSystemColors overwrote. If no snapshot was taken, the
		/// table is left alone, but WM_SYSCOLORCHANGE is still broadcast and messages are pumped.
		/// </summary>
		private void RestoreSystemColors()
		{
			try
			{
				Type knownColorTable = typeof(KnownColor).Assembly.GetType("System.Drawing.KnownColorTable");
				int[] colorTable = (int[])knownColorTable.InvokeMember("colorTable",BindingFlags.Static | 
																					BindingFlags.NonPublic | 
																					BindingFlags.GetField, null, null, null);
				if(_knownColors != null)
				{
					colorTable[(int)KnownColor.ActiveBorder] = _knownColors[(int)KnownColor.ActiveBorder];
					colorTable[(int)KnownColor.ActiveCaption] = _knownColors[(int)KnownColor.ActiveCaption];
					colorTable[(int)KnownColor.ActiveCaptionText] = _knownColors[(int)KnownColor.ActiveCaptionText];
					colorTable[(int)KnownColor.AppWorkspace] = _knownColors[(int)KnownColor.AppWorkspace];

					colorTable[(int)KnownColor.ButtonFace] = _knownColors[(int)KnownColor.ButtonFace];
					colorTable[(int)KnownColor.ButtonHighlight] = _knownColors[(int)KnownColor.ButtonHighlight];
					colorTable[(int)KnownColor.ButtonShadow] = _knownColors[(int)KnownColor.ButtonShadow];

					colorTable[(int)KnownColor.Control] = _knownColors[(int)KnownColor.Control];
					colorTable[(int)KnownColor.ControlDark] = _knownColors[(int)KnownColor.ControlDark];
					colorTable[(int)KnownColor.ControlDarkDark] = _knownColors[(int)KnownColor.ControlDarkDark];
					colorTable[(int)KnownColor.ControlLight] = _knownColors[(int)KnownColor.ControlLight];
					colorTable[(int)KnownColor.ControlLightLight] = _knownColors[(int)KnownColor.ControlLightLight];
					colorTable[(int)KnownColor.ControlText] = _knownColors[(int)KnownColor.ControlText];
					colorTable[(int)KnownColor.Desktop] = _knownColors[(int)KnownColor.Desktop];

					colorTable[(int)KnownColor.GradientActiveCaption] = _knownColors[(int)KnownColor.GradientActiveCaption];
					colorTable[(int)KnownColor.GradientInactiveCaption] = _knownColors[(int)KnownColor.GradientInactiveCaption];
					colorTable[(int)KnownColor.GrayText] = _knownColors[(int)KnownColor.GrayText];

					colorTable[(int)KnownColor.Highlight] = _knownColors[(int)KnownColor.Highlight];
					colorTable[(int)KnownColor.HighlightText] = _knownColors[(int)KnownColor.HighlightText];
					colorTable[(int)KnownColor.HotTrack] = _knownColors[(int)KnownColor.HotTrack];
					
					colorTable[(int)KnownColor.InactiveBorder] = _knownColors[(int)KnownColor.InactiveBorder];
					colorTable[(int)KnownColor.InactiveCaption] = _knownColors[(int)KnownColor.InactiveCaption];
					colorTable[(int)KnownColor.InactiveCaptionText] = _knownColors[(int)KnownColor.InactiveCaptionText];
					colorTable[(int)KnownColor.Info] = _knownColors[(int)KnownColor.Info];
					colorTable[(int)KnownColor.InfoText] = _knownColors[(int)KnownColor.InfoText];

					colorTable[(int)KnownColor.Menu] = _knownColors[(int)KnownColor.Menu];
					colorTable[(int)KnownColor.MenuBar] = _knownColors[(int)KnownColor.MenuBar];
					colorTable[(int)KnownColor.MenuHighlight] = _knownColors[(int)KnownColor.MenuHighlight];
					colorTable[(int)KnownColor.MenuText] = _knownColors[(int)KnownColor.MenuText];

					colorTable[(int)KnownColor.ScrollBar] = _knownColors[(int)KnownColor.ScrollBar];

					colorTable[(int)KnownColor.Window] = _knownColors[(int)KnownColor.Window];
					colorTable[(int)KnownColor.WindowFrame] = _knownColors[(int)KnownColor.WindowFrame];
					colorTable[(int)KnownColor.WindowText] = _knownColors[(int)KnownColor.WindowText];
				}
			}
			catch
			{
			}
			HookManager.BroadcastSystemEvent(WM_SYSCOLORCHANGE);

			try
			{
				Thread.Sleep(0);
				Application.DoEvents();
				Thread.Sleep(0);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Only extended windows that support shadows get one, and each shadow handle is created on
		/// demand before the settings are applied with a repaint.
		/// </summary>
		private void CreateApplicationShadow()
		{
			ICollection extenders = _hookProvider.Windows.Values;
			foreach(IExtenderControl extender in extenders)
			{
				if(extender is IShadowWindow && extender.IsExtended)
				{
					IShadowWindow shadow = (IShadowWindow)extender;
					if(!shadow.Shadow.IsHandleCreated)
					{
						shadow.Shadow.CreateControl();
					}
					UpdateWindowShadow(shadow, true);
				}
			}
		}

		/// <summary>
		/// Used by ApplySkin for a form that was just hooked; nothing happens unless the form's
		/// extender supports shadows and is extended.
		/// </summary>
		private void CreateFormShadow(Form form)
		{
			IExtenderControl control = _hookProvider.Windows[form.Handle] as IExtenderControl;
			if(control is IShadowWindow && control.IsExtended)
			{
				IShadowWindow extender = (IShadowWindow)control;
				if(!extender.Shadow.IsHandleCreated)
				{
					extender.Shadow.CreateControl();
				}
				UpdateWindowShadow(extender, true);
			}
		}
		/// <summary>
		/// Enumerates the calling thread's windows, passing the target set to the static callback
		/// through lParam.
		/// </summary>
		private void RedrawApplicationUI(TargetControls targets)
		{
			NativeMethods.EnumThreadWindows(NativeMethods.GetCurrentThreadId(), _enumThreadUICallback, new IntPtr((int)targets));
		}
		/// <summary>
		/// Picks the RedrawWindow flag set that matches the target. TaggedControls and None match
		/// no branch and redraw nothing, and returning true keeps the enumeration going over all
		/// windows.
		/// </summary>
		private static bool EnumThreadUICallback(IntPtr hWnd, IntPtr lParam)
		{
			TargetControls targets = (TargetControls)NativeHelper.TOINT32(lParam);
			if(targets == TargetControls.Forms)
			{
				NativeMethods.RedrawWindow(hWnd, IntPtr.Zero, IntPtr.Zero, REDRAW_WINDOW);
			}
			else if(targets == TargetControls.FormsAndControls)
			{
				NativeMethods.RedrawWindow(hWnd, IntPtr.Zero, IntPtr.Zero, REDRAW_FORMSANDCONTROLS);
			}
			else if(targets == TargetControls.Controls)
			{
				NativeMethods.RedrawWindow(hWnd, IntPtr.Zero, IntPtr.Zero, REDRAW_CONTROLS);
			}
			return true;
		}

		/// <summary>
		/// Copies tag onto every descendant, except that under a TabControl only the direct
		/// children are tagged. For example, a panel holding a group box that holds a button tags
		/// both the box and the button, while a tab control tags its tab pages but not their
		/// contents.
		/// </summary>
		private void ApplyControlTags(Control control, object tag)
		{
			bool tabControl = control is TabControl;
			Control.ControlCollection controls = control.Controls;
			Control ctrl;
			for(int i = 0; i < controls.Count; i++)
			{
				ctrl = controls[i];
				ctrl.Tag = tag;
				if(!tabControl && ctrl.Controls.Count > 0)
				{
					ApplyControlTags(ctrl, tag);
				}
			}
		}
		
		/// <summary>
		/// Decides whether a WinForms control is skinned. Under TaggedControls with include tag
		/// "skin", a control tagged "skin" passes and one tagged "other" fails; with only exclude
		/// tag "noskin" set, everything passes except controls tagged "noskin"; with neither tag
		/// set, everything passes.
		/// </summary>
		private bool CanExtend(Control control)
		{
			if(_overrideExtend)
			{
				return true;
			}

			bool canExtend = false;
			if(_activated)
			{
				switch(_targetControls)
				{
					case TargetControls.None:
						break;

					case TargetControls.FormsAndControls:
						canExtend = true;
						break;

					case TargetControls.Forms:
						if(control is Form)
						{				
							canExtend = true;
						}
						break;

					case TargetControls.Controls:
						if(!(control is Form))
						{				
							canExtend = true;
						}
						break;

					case TargetControls.TaggedControls:
						if(_includeTag != null && _includeTag != "")
						{
							if(control.Tag != null && _includeTag == control.Tag.ToString())
							{
								canExtend = true;
							}
						}
						else if(_excludeTag != null && _excludeTag !="")
						{
							canExtend = true;
							if(control.Tag != null && _excludeTag == control.Tag.ToString())
							{
								canExtend = false;
							}
						}
						else
						{
							canExtend = true;
						}
						break;
				}
			}

			// A tab page follows its tab control: it passes only if the parent passes this check
			// and is itself in the hooked windows collection. This replaces the result above
			// whenever the parent has a handle.
			if((control is TabPage) && control.Parent != null && control.Parent.IsHandleCreated)
			{
				canExtend = CanExtend(control.Parent);
				if(canExtend)
				{
					return control.Parent.IsHandleCreated && _hookProvider.Windows.ContainsKey(control.Parent.Handle);
				}
			}
			return canExtend;
		}
		/// <summary>
		/// Before activation every window is refused. A native window whose parent is a WinForms
		/// control inherits that parent's result; one with a native parent passes only if its class
		/// is ComboLBox; and a window without a parent never passes.
		/// </summary>
		private bool CanExtend(IntPtr hWnd, string className)
		{
			if(_overrideExtend)
			{
				return true;
			}

			bool canExtend = false;
			if(_activated)
			{
				if(_hookProvider.DialogActive || _targetControls != TargetControls.None)
				{
					IntPtr parent = NativeMethods.GetParent(hWnd);
					if(parent != IntPtr.Zero)
					{
						Control control = Control.FromHandle(parent);
						if(control != null)
						{
							canExtend = CanExtend(control);
						}
						else
						{
							if(className == COMBOLBOX)
							{
								canExtend = true;
							}
						}
					}
				}
			}
			return canExtend;
		}

		/// <summary>
		/// Maps styles one to one except OfficeAuto, which for a skin whose display name is XP
		/// picks the Office style matching its colour scheme (XP with scheme Olive gives
		/// OfficeOlive) and otherwise gives System. Unlisted values give Professional, and
		/// OfficeAuto reads _skin, so a skin must be loaded.
		/// </summary>
		private ProfessionalToolStripStyle GetProfToolStripStyle(ToolStripRenderStyle style)
		{
			ProfessionalToolStripStyle profStyle;
			switch(style)
			{
				case ToolStripRenderStyle.System:
					profStyle = ProfessionalToolStripStyle.System;
					break;

				case ToolStripRenderStyle.Mixed:
					profStyle = ProfessionalToolStripStyle.Mixed;
					break;

				case ToolStripRenderStyle.Professional:
					profStyle = ProfessionalToolStripStyle.Professional;
					break;
				
				case ToolStripRenderStyle.OfficeBlue:
					profStyle = ProfessionalToolStripStyle.OfficeBlue;
					break;

				case ToolStripRenderStyle.OfficeOlive:
					profStyle = ProfessionalToolStripStyle.OfficeOlive;
					break;

				case ToolStripRenderStyle.OfficeSilver:
					profStyle = ProfessionalToolStripStyle.OfficeSilver;
					break;

				case ToolStripRenderStyle.OfficeRoyale:
					profStyle = ProfessionalToolStripStyle.OfficeRoyale;
					break;

				case ToolStripRenderStyle.OfficeAuto:
					if(String.Compare(_skin.Information.DisplayName, "XP", StringComparison.OrdinalIgnoreCase) == 0)
					{
						if(String.Compare(_skin.Information.ColorScheme, "Blue", StringComparison.OrdinalIgnoreCase) == 0)
						{
							profStyle = ProfessionalToolStripStyle.OfficeBlue;
						}
						else if(String.Compare(_skin.Information.ColorScheme, "Olive", StringComparison.OrdinalIgnoreCase) == 0)
						{
							profStyle = ProfessionalToolStripStyle.OfficeOlive;
						}
						else if(String.Compare(_skin.Information.ColorScheme, "Silver", StringComparison.OrdinalIgnoreCase) == 0)
						{
							profStyle = ProfessionalToolStripStyle.OfficeSilver;
						}
						else if(String.Compare(_skin.Information.ColorScheme, "Royale", StringComparison.OrdinalIgnoreCase) == 0)
						{
							profStyle = ProfessionalToolStripStyle.OfficeRoyale;
						}
						else
						{
							profStyle = ProfessionalToolStripStyle.System;
						}
					}
					else
					{
						profStyle = ProfessionalToolStripStyle.System;
					}
					break;

				default:
					profStyle = ProfessionalToolStripStyle.Professional;
					break;
			}
			return profStyle;
		}
		#endregion

		#region SkinContext Private Methods
		/// <summary>
		/// Called by every Refresh. When the skin name is null or differs from all four names
		/// compared here, the value of A.F.d_ is passed to NativeMethods.ssapihook_10.
		/// </summary>
		private void ValidateLicense()
		{
			string skin = "";
			if(_skin != null)
			{
				skin = _skin.Name;
			}

			uint keyFlags;
			if(skin == null || (skin != global::A.L.A(1570) && skin != global::A.L.A(1573) && 
				skin != global::A.L.A(1576) && skin != global::A.L.A(1579)))
			{
				keyFlags = global::A.F.d_;
				uint trademarkcx = NativeMethods.ssapihook_10(keyFlags);
			}
		}
		#endregion

		#region SkinContext Constants
		/// <summary>
		/// The class name that CanExtend(IntPtr, string) accepts for native windows whose parent is
		/// not a WinForms control.
		/// </summary>
		private const string COMBOLBOX = "ComboLBox";

		/// <summary>
		/// GetSystemMetrics indices that LoadSkin overrides through HookManager.SetSystemMetrics.
		/// </summary>
		private const int SM_CXVSCROLL = 2;
		private const int SM_CYHSCROLL = 3;
		private const int SM_CYCAPTION = 4;
		private const int SM_CXDLGFRAME = 7;
		private const int SM_CYDLGFRAME = 8;
		private const int SM_CYMENU = 15;
		private const int SM_CXSIZE = 30;
		private const int SM_CYSIZE = 31;
		private const int SM_CXFRAME = 32;
		private const int SM_CYFRAME = 33;
		private const int SM_CYSMCAPTION = 51;
		private const int SM_CXSMSIZE = 52;
		private const int SM_CYSMSIZE = 53;
		private const int SM_CXPADDEDBORDER = 92;

		/// <summary>
		/// Broadcast after colour changes so windows reload their system colours.
		/// </summary>
		private const uint WM_SYSCOLORCHANGE = 0x0015;

		/// <summary>
		/// Flag sets passed to RedrawWindow by EnumThreadUICallback, one for each redrawable
		/// TargetControls value.
		/// </summary>
		private const uint REDRAW_WINDOW = 0x0501;
		private const uint REDRAW_FORMSANDCONTROLS = 0x0585;
		private const uint REDRAW_CONTROLS = 0x0185;
		#endregion
		/// <summary>
		/// Bit flags combined for Refresh. All (255) sets all six defined bits plus two unused
		/// ones, so every step runs.
		/// </summary>
		[Flags]
		internal enum RefreshFlags 
		{
			None = 0,
			Controls = 1,
			Skin = 2,
			Shadow = 4,
			SystemColors = 8,
			ToolStrips = 16,
			Redraw = 32,
			All = 255
		}
	}
}
