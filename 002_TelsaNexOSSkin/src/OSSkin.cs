/*
 * Gathers skinning options on a Windows Forms component, creates a skin context through
 * SkinManager once a license validates, and forwards later option changes to that context. Each
 * setter stores its value in a field, ORs refresh flags into a pending set, pushes the value to
 * the live context if there is one, and then calls Refresh. Refresh does nothing while designing,
 * between BeginInit and EndInit, after disposal, or while BeginUpdate calls outnumber EndUpdate
 * calls. The first Refresh that gets past those checks builds and configures the context, and
 * every such Refresh hands over the pending flags and clears them. The static methods act on
 * SkinManager.CurrentContext rather than on an instance, and they do nothing when no context
 * exists.
 */
using System;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;
using System.ComponentModel;
using System.Diagnostics;
using System.Reflection;

using TelsaNex.OSSkin.Licensing;
using TelsaNex.UI;

namespace TelsaNex.OSSkin
{
	/// <summary>
	/// Provides skinning support for applications.
	/// </summary>
	[ToolboxBitmap(typeof(OSSkin), "TelsaNex.OSSkin.Resources.OSSkin.bmp")]
	[Designer("TelsaNex.OSSkin.Design.OSSkinDesigner, TelsaNex.OSSkin.Design, Version=3.2.0.0, Culture=neutral, PublicKeyToken=5f55849c2fa87cbf")]
	public sealed class OSSkin : Component, ISupportInitialize
	{
		#region Fields

		/// <summary>
		/// The live context. It is null until Refresh creates it and null again after Shutdown or
		/// Dispose. Setters check it to decide whether to push a value straight away or leave it
		/// for context creation.
		/// </summary>
		private SkinContext _context;
		private Form _hostForm;
		private bool _customBkrdPaint;
		/// <summary>
		/// Besides skinning dialogs, this also gates two hooks: when false, Refresh and the
		/// SkinCommonDialogs setter force HookSystemDrawing and HookVisualStyles off on the
		/// context.
		/// </summary>
		private bool _skinWin32Dialogs;
		private bool _skinWin32Controls;
		private bool _skinToggleButtons;
		private bool _skinFlatStyles;
		/// <summary>
		/// True between BeginInit and EndInit. Refresh and EndUpdate do nothing while it is set, so
		/// designer code can assign properties in any order without building the context partway
		/// through.
		/// </summary>
		private bool _initializing;
		private bool _useSystemFonts;
		/// <summary>
		/// The four hook fields hold what the caller asked for. The context can receive false
		/// instead when SkinMode, TargetControls or SkinCommonDialogs override them, and these
		/// fields are what gets restored when an override is lifted.
		/// </summary>
		private bool _hookSysDrawing;
		private bool _hookSysColors;
		private bool _hookSysMetrics;
		private bool _hookVisualStyles;
		private bool _shadowVisible;
		private bool _textShadowVisible;
		private bool _showMDIMenu;
		private bool _showFocusCues;
		private bool _enableAeroOptz;
		private bool _enableAeroTrans;
		private bool _disposed;
		/// <summary>
		/// Nesting depth of BeginUpdate. Refresh runs only at exactly zero. There is no lower
		/// bound, so an unmatched EndUpdate makes it negative, and Refresh stays blocked until a
		/// BeginUpdate brings it back to zero.
		/// </summary>
		private int _updateCount;
		private string _includeTag;
		private string _excludeTag;
		private SkinMode _skinMode;
		private SkinStyle _skinStyle;
		private ShadowStyle _shadowStyle;
		private ToolStripRenderStyle _toolStripStyle;
		private TargetControls _targetControls;
		/// <summary>
		/// Refresh flags raised by setters since the last effective Refresh. Suppressed Refresh
		/// calls leave it untouched, so flags from a batch of changes accumulate and are delivered
		/// together.
		/// </summary>
		private SkinContext.RefreshFlags _refreshState;

		/// <summary>
		/// Per-thread marker set when this component creates a context, so a second OSSkin on the
		/// same thread does not create another. Because it is ThreadStatic, a component used from a
		/// different thread sees false.
		/// </summary>
		[ThreadStatic]
		private static bool _threadSkinned;

		/// <summary>
		/// Must be non-null before Refresh will try to create a context. HasValidLicense replaces
		/// it with a new object built from the validated key.
		/// </summary>
		[DebuggerBrowsable(DebuggerBrowsableState.Never)]
		private OSSkinLicense _license;
		#endregion

		#region Constructors and Destructors

		/// <summary>
		/// Sets defaults that match each property's DefaultValue attribute, so the designer
		/// serializes only values that were changed. Nothing is skinned yet, because no Refresh
		/// runs here.
		/// </summary>
		[DebuggerHidden]
		public OSSkin()
		{
			InitializeComponent();

			_targetControls = TargetControls.FormsAndControls;
			_toolStripStyle = ToolStripRenderStyle.Mixed;
			_skinMode = SkinMode.Automatic;
			_customBkrdPaint = true;
			_skinWin32Dialogs = true;
			_skinToggleButtons = true;
			_skinFlatStyles = true;
			_shadowStyle = ShadowStyle.Bold;
			_skinStyle = SkinStyle.AeroBlue;
			_textShadowVisible = true;
			_shadowVisible = true;
			_hookSysColors = true;
			_hookSysDrawing = true;
			_hookSysMetrics = true;
			_hookVisualStyles = false;
			_useSystemFonts = false;
			_showMDIMenu = true;
			_showFocusCues = true;
			_enableAeroOptz = true;
			_enableAeroTrans = true;
		}

		/// <summary>
		/// Adds the component to the container first so that the container disposes it. A null
		/// container throws before any field is set. The defaults must be kept in step with the
		/// parameterless constructor.
		/// </summary>
		[DebuggerHidden]
		public OSSkin(System.ComponentModel.IContainer container)
		{
			container.Add(this);
			InitializeComponent();

			_targetControls = TargetControls.FormsAndControls;
			_toolStripStyle = ToolStripRenderStyle.Mixed;
			_customBkrdPaint = true;
			_skinMode = SkinMode.Automatic;
			_skinWin32Dialogs = true;
			_skinToggleButtons = true;
			_skinFlatStyles = true;
			_shadowStyle = ShadowStyle.Bold;
			_skinStyle = SkinStyle.AeroBlue;
			_textShadowVisible = true;
			_shadowVisible = true;
			_hookSysColors = true;
			_hookSysDrawing = true;
			_hookSysMetrics = true;
			_hookVisualStyles = false;
			_useSystemFonts = false;
			_showMDIMenu = true;
			_showFocusCues = true;
			_enableAeroOptz = true;
			_enableAeroTrans = true;
		}

		#endregion

		#region Methods and Destructors

		/// <summary>
		/// Drops references and sets _disposed so any later Refresh is a no-op. It does not call
		/// SkinManager.ShutdownContext or clear _threadSkinned; call Shutdown first to tear down
		/// the engine on this thread.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if ( disposing )
			{
				_context = null;
				_license = null;
				_hostForm = null;
				_disposed = true;

				if ( components != null )
				{
					components.Dispose();
				}
			}

			base.Dispose( disposing );
		}

		#endregion

		#region Designer generated code

		private System.ComponentModel.Container components;

		private void InitializeComponent() 
		{
			this.components = new System.ComponentModel.Container();
		}

		#endregion

		#region ISupportInitialize Members

		public void BeginInit()
		{
			_initializing = true;
		}

		/// <summary>
		/// At runtime this performs the single Refresh that the assignments made during
		/// initialization were denied. With designer-generated initialization, this is the first
		/// call that can create the context. The Refresh still checks _updateCount.
		/// </summary>
		public void EndInit()
		{
			if ( _initializing )
			{
				_initializing = false;
			}

			if ( !DesignMode )
			{
				Refresh();
			}
		}

		#endregion

		#region Serialization and Shutdown methods

		/// <summary>
		/// Consulted by designer serialization. At runtime it always returns false. In design mode
		/// it returns the value of a property named GenerateLicense when the type descriptor
		/// exposes one, and the cast assumes that value is a bool.
		/// </summary>
		[EditorBrowsable( EditorBrowsableState.Never )]
		internal bool ShouldSerializeLicense()
		{
			if ( DesignMode )
			{
				PropertyDescriptor descriptor = TypeDescriptor.GetProperties( this )[ "GenerateLicense" ];
				
				if ( descriptor != null )
				{
					return ( bool ) descriptor.GetValue( this );
				}
			}

			return false;
		}

		/// <summary>
		/// Clearing both the thread marker and the context lets a later Refresh on this thread
		/// build a fresh context, as long as the license check passes again. _disposed is not
		/// touched.
		/// </summary>
		[Description( "Shuts down the skin engine and disposes all resources." )]
		public void Shutdown()
		{
			SkinManager.ShutdownContext();
			_threadSkinned = false;
			_context = null;
		}

		#endregion

		#region Application Level skinning methods

		/// <summary>
		/// Like every static below, this forwards to SkinManager.CurrentContext, so it is a no-op
		/// when no context exists rather than an error.
		/// </summary>
		[Description( "Applies the skin to the entire application." )]
		public static void ApplySkin()
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.RestoreApplicationSkin();
			}
		}

		/// <summary>
		/// This overload always includes child controls.
		/// </summary>
		[Description( "Applies the skin to the specified form and all child controls." )]
		public static void ApplySkin( Form form )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.ApplySkin( form, true );
			}
		}

		[Description( "Applies the skin to the specified control and optional child controls." )]
		public static void ApplySkin( Control control, bool childControls )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.ApplySkin( control, childControls );
			}
		}

		[Description( "Removes the skin from the entire application" )]
		public static void RemoveSkin()
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.RemoveApplicationSkin();
			}
		}

		[Description( "Removes the skin from the specified form and all child controls." )]
		public static void RemoveSkin( Form form )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.RemoveSkin( form, true );
			}
		}

		[Description( "Removes the skin from the specified control and optional child controls." )]
		public static void RemoveSkin( Control control, bool childControls )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.RemoveSkin( control, childControls );
			}
		}

		[Description( "Enables or disables native visual style hooks." )]
		[Browsable( false )]
		[EditorBrowsable( EditorBrowsableState.Never )]
		public static void PaintBackground( Control control, Control parent )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.PaintBackground( control, parent );
			}
		}

		[Description( "Enables custom background painting for the specified control." )]
		public static void EnableCustomBackgroundPaint( Control control, bool enabled )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.EnableCustomBackgroundPaint( control, enabled );
			}
		}

		[Description( "Enables custom painting for the specified control." )]
		public static void EnableCustomPaint( Control control, bool enabled )
		{
			if ( SkinManager.CurrentContext != null )
			{
				SkinManager.CurrentContext.EnableCustomPaint( control, enabled );
			}
		}

		/// <summary>
		/// Exclusion is registered by the type's full name. A null type throws before anything is
		/// registered.
		/// </summary>
		[Description( "Excludes the specified control type from all skinning actions." )]
		public static void ExcludeControlType( Type controlType )
		{
			WinFormsExtenderFactory.RegisterExcludedTypeName( controlType.FullName );
		}

		[Description( "Excludes the specified type name from all skinning actions." )]
		public static void ExcludeControlTypeName( string typeName )
		{
			WinFormsExtenderFactory.RegisterExcludedTypeName( typeName );
		}

		/// <summary>
		/// Registers the type so that it is handled with the generic text box extender.
		/// </summary>
		[Description( "Excludes the specified type name from all skinning actions." )]
		public static void RegisterCustomTextBoxType( Type type )
		{
			WinFormsExtenderFactory.RegisterControlType( type, ExtenderType.GenericTextBox );
		}

		/// <summary>
		/// Registers the type so that it is handled with the generic scrollable-control extender.
		/// </summary>
		[Description( "Excludes the specified type name from all skinning actions." )]
		public static void RegisterCustomScrollableControl( Type type )
		{
			WinFormsExtenderFactory.RegisterControlType( type, ExtenderType.GenericScrollableControl );
		}

		#endregion

		#region public void BeginUpdate()
		/// <summary>
		/// Pair each call with EndUpdate. Setters called in between still store values and raise
		/// flags, but their Refresh calls are suppressed.
		/// </summary>
		public void BeginUpdate()
		{
			_updateCount++;
		}
		#endregion

		#region public void EndUpdate()
		/// <summary>
		/// Example: BeginUpdate, BeginUpdate, set Style, EndUpdate leaves the count at 1 and does
		/// nothing. The next EndUpdate brings it to 0 and runs one Refresh carrying the Skin and
		/// SystemColors flags. During initialization the refresh is left to EndInit.
		/// </summary>
		public void EndUpdate()
		{
			_updateCount--;

			if ( _updateCount == 0 && !_initializing )
			{
				Refresh();
			}
		}
		#endregion

		#region public void Refresh()
		[Description( "Refreshes the application skin using the current settings." )]
		public void Refresh()
		{
			if ( !DesignMode && !_initializing && !_disposed && _updateCount == 0 )
			{
				// The context is built only once per thread. Because of short-circuiting, the
				// license validator runs last and only when no context exists, the thread is not
				// already skinned, and a license object is present.
				if ( null == _context && !SkinManager.IsThreadSkinned && !_threadSkinned && null != _license && HasValidLicense( false ) )
				{
					_context = SkinManager.CreateContext( _skinMode );

					if ( null != _context )
					{
						// Marked at creation, before configuration, so no other OSSkin on this
						// thread creates a second context.
						_threadSkinned = true;

						// Every option is copied as requested first, and the overrides below then
						// replace some of the hook values.
						_context.HostForm = _hostForm;
						_context.IncludeTag = _includeTag;
						_context.ExcludeTag = _excludeTag;
						_context.TargetControls = _targetControls;
						_context.ShadowVisible = _shadowVisible;
						_context.ShadowStyle = _shadowStyle;
						_context.UseSystemFonts = _useSystemFonts;
						_context.ToolStripStyle = _toolStripStyle;
						_context.HookSystemColors = _hookSysColors;
						_context.HookSystemDrawing = _hookSysDrawing;
						_context.HookSystemMetrics = _hookSysMetrics;
						_context.HookVisualStyles = _hookVisualStyles;
						_context.SkinNativeDialogs = _skinWin32Dialogs;
						_context.SkinToggleButtons = _skinToggleButtons;
						_context.SkinFlatStyles = _skinFlatStyles;
						_context.CustomBackgroundPaint = _customBkrdPaint;
						_context.TextShadowVisible = _textShadowVisible;
						_context.ShowMDIMenu = _showMDIMenu;
						_context.ShowFocusCues = _showFocusCues;
						_context.EnableAeroOptimizations = _enableAeroOptz;
						_context.EnableAeroTransitions = _enableAeroTrans;

						// InPlace mode turns off all four hooks, whatever the target setting.
						if ( _skinMode == SkinMode.InPlace )
						{
							_context.HookSystemColors = false;
							_context.HookSystemDrawing = false;
							_context.HookVisualStyles = false;
							_context.HookSystemMetrics = false;
						}
						else
						{
							// Example with all hook fields true: None turns all four off, Forms
							// keeps only metrics, Controls turns only metrics off, and
							// FormsAndControls forces metrics on even if HookSystemMetrics was
							// false.
							switch ( _targetControls )
							{
								case TargetControls.None:
									_context.HookSystemColors = false;
									_context.HookSystemDrawing = false;
									_context.HookVisualStyles = false;
									_context.HookSystemMetrics = false;
									break;

								case TargetControls.Forms:
									_context.HookSystemColors = false;
									_context.HookSystemDrawing = false;
									_context.HookVisualStyles = false;
									_context.HookSystemMetrics = true;
									break;

								case TargetControls.Controls:
									_context.HookSystemMetrics = false;
									break;

								default:
									_context.HookSystemMetrics = true;
									break;
							}
						}

						// Runs after the switch, so disabled dialog skinning turns drawing and
						// visual-style hooks off in every mode.
						if ( !_skinWin32Dialogs )
						{
							_context.HookSystemDrawing = false;
							_context.HookVisualStyles = false;
						}

						// The skin loads only after every option and override is in place.
						_context.LoadSkin( _skinStyle );
					}
				}

				// Runs on every effective call, including the one that just created the context.
				if ( null != _context )
				{
					_context.Refresh( _refreshState );
				}

				// Cleared even when no context exists, for example while no license is set, so
				// flags raised before the context existed are discarded.
				_refreshState = SkinContext.RefreshFlags.None;
			}
		}
		#endregion

		#region public void SetLicense( OSSkinLicense license )
		/// <summary>
		/// Replaces the license unconditionally, unlike the License setter.
		/// </summary>
		[EditorBrowsable( EditorBrowsableState.Never )]
		[Browsable( false )]
		public void SetLicense( OSSkinLicense license )
		{
			_license = license;
		}

		[DesignerSerializationVisibility( DesignerSerializationVisibility.Visible )]
		[Browsable( false )]
		[EditorBrowsable( EditorBrowsableState.Never )]
		[DebuggerBrowsable( DebuggerBrowsableState.Never )]
		public OSSkinLicense License
		{
			get
			{
				return _license;
			}
			// Assigns only while no license is held, so once a license is set this setter ignores
			// new values. Use SetLicense to replace it.
			set
			{
				if ( null == _license )
					_license = value;
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public SkinStyle Style
		[Category("Appearance")]
		[DefaultValue( SkinStyle.AeroBlue )]
		[Description("Specifies what OS skin style to use.")]
		public SkinStyle Style 
		{
			get
			{
				return _skinStyle;
			}
			// On a live context the skin is loaded at once. If no context exists yet, the Refresh
			// below may create one, and that creation loads the new style itself.
			set
			{
				_skinStyle = value;
				_refreshState |= SkinContext.RefreshFlags.Skin | SkinContext.RefreshFlags.SystemColors;

				if ( _context != null )
				{
					_context.LoadSkin( value );
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public SkinMode SkinMode
		[Category( "Behavior" )]
		[Description( "Specifies how the application is skinned." )]
		[DefaultValue( SkinMode.Automatic )]
		public SkinMode SkinMode
		{
			get
			{
				return _skinMode;
			}
			// The mode is used only when Refresh creates the context. Once a context exists,
			// changing it does not re-apply the hook overrides, and this setter raises no refresh
			// flags.
			set
			{
				_skinMode = value;
				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public TargetControls TargetControls
		[Category( "Behavior" )]
		[Description( "Specifies which application controls will have the skin applied." )]
		[DefaultValue( TargetControls.FormsAndControls )]
		public TargetControls TargetControls
		{
			get
			{
				return _targetControls;
			}
			// Hooks are re-mapped only for a live context in Automatic mode. The default branch
			// restores colors, drawing and visual styles from the fields without the
			// SkinCommonDialogs gate that Refresh applies. The Controls branch leaves whatever
			// hook values the context already had.
			set
			{
				_targetControls = value;

				if ( _context != null && _skinMode == SkinMode.Automatic )
				{
					switch ( _targetControls )
					{
						case TargetControls.None:
							_context.HookSystemColors = false;
							_context.HookSystemDrawing = false;
							_context.HookSystemMetrics = false;
							_context.HookVisualStyles = false;
							break;

						case TargetControls.Controls:
							_context.HookSystemMetrics = false;
							break;

						case TargetControls.Forms:
							_context.HookSystemColors = false;
							_context.HookSystemDrawing = false;
							_context.HookVisualStyles = false;
							_context.HookSystemMetrics = true;
							break;

						default:
							_context.HookSystemColors = _hookSysColors;
							_context.HookSystemDrawing = _hookSysDrawing;
							_context.HookVisualStyles = _hookVisualStyles;
							_context.HookSystemMetrics = true;
							break;
					}
				}

				// These flags are raised even without a context. If Refresh then cannot build one,
				// it discards them.
				_refreshState |= SkinContext.RefreshFlags.Redraw | SkinContext.RefreshFlags.SystemColors | SkinContext.RefreshFlags.Controls;

				if ( null != _context )
				{
					_context.TargetControls = value;
				}

				Refresh();
			}
		}
		#endregion

		#region private bool HasValidLicense( bool throwEx )
		/// <summary>
		/// Validates against the saved key of the current license, so _license must be non-null,
		/// which Refresh checks first. On success _license becomes a new object wrapping the
		/// returned key, and the result is true only if that key is non-null.
		/// </summary>
		[DebuggerHidden]
		private bool HasValidLicense( bool throwEx )
		{
			License license = LicenseValidator.Validate( typeof( OSSkin ), this, true, _license.SavedKey );
			
			if ( null != license )
			{
				_license = new OSSkinLicense( license.LicenseKey );
				return null != license.LicenseKey;
			}

			return false;
		}
		#endregion

		#region [ Category( "Configuration" ) ] [ Browsable( false ) ] [ DesignerSerializationVisibility( DesignerSerializationVisibility.Visible )] [ Description( "The host form in which OSSkin is initialized on." )] public System.Windows.Forms.Form HostForm
		[Description( "The host form in which OSSkin is initialized on." )]
		[Category( "Configuration" )]
		[Browsable( false )]
		[DesignerSerializationVisibility( DesignerSerializationVisibility.Visible )]
		public Form HostForm
		{
			get
			{
				return _hostForm;
			}
			// Not pushed to a live context. It takes effect only when Refresh creates the context,
			// so it must be set before the first effective Refresh.
			set
			{
				_hostForm = value;
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public string IncludeTag
		[Category( "Behavior" )]
		[DefaultValue( null )]
		[Description( "Specifies which tagged controls will have the skin applied." )]
		public string IncludeTag
		{
			get
			{
				return _includeTag;
			}
			// Pushed to the context without raising refresh flags or calling Refresh, so the
			// change reaches the context only. ExcludeTag behaves the same way.
			set
			{
				_includeTag = value;

				if ( _context != null )
				{
					_context.IncludeTag = value;
				}
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public string ExcludeTag
		[Category( "Behavior" )]
		[DefaultValue( null )]
		[Description( "Specifies which tagged controls will not have the skin applied." )]
		public string ExcludeTag
		{
			get
			{
				return _excludeTag;
			}
			set
			{
				_excludeTag = value;

				if ( _context != null )
				{
					_context.ExcludeTag = value;
				}
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool ShowMdiMenu
		[Category( "Behavior" )]
		[DefaultValue( true )]
		[Description( "Determines whether to display the MDI menu in an MDI application." )]
		public bool ShowMdiMenu
		{
			get
			{
				return _showMDIMenu;
			}
			// Follows the common setter pattern: store the value, raise the Controls flag, push it
			// to the context, then Refresh.
			set
			{
				_showMDIMenu = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.ShowMDIMenu = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool ShowFocusCues
		[Category( "Behavior" )]
		[DefaultValue( true )]
		[Description( "Determines whether to display focus cues on applicable controls." )]
		public bool ShowFocusCues
		{
			get
			{
				return _showFocusCues;
			}
			set
			{
				_showFocusCues = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.ShowFocusCues = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public bool SkinCommonDialogs
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description( "Specifies whether to skin the common dialog components, such as OpenFileDialog, SaveFileDialog etc." )]
		public bool SkinCommonDialogs
		{
			get
			{
				return _skinWin32Dialogs;
			}
			// Re-applies the dialog gate on a live context, restoring the requested drawing and
			// visual-style hooks when re-enabled. It raises no refresh flags, so Refresh carries
			// only what was already pending.
			set
			{
				_skinWin32Dialogs = value;

				if ( _context != null )
				{
					_context.SkinNativeDialogs = value;

					if ( !_skinWin32Dialogs )
					{
						_context.HookSystemDrawing = false;
						_context.HookVisualStyles = false;
					}
					else
					{
						_context.HookSystemDrawing = _hookSysDrawing;
						_context.HookVisualStyles = _hookVisualStyles;
					}
				}

				Refresh();
			}
		}
		#endregion

		#region [ Browsable( false ) ] [ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ] public bool SkinSystemControls
		[Browsable( false )]
		[DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden )]
		public bool SkinSystemControls
		{
			get
			{
				return _skinWin32Controls;
			}
			set
			{
				_skinWin32Controls = value;
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool CustomBackgroundPaint
		[Category( "Behavior" )]
		[DefaultValue( true )]
		[Description( "Specifies whether custom background painting is enabled." )]
		public bool CustomBackgroundPaint
		{
			get
			{
				return _customBkrdPaint;
			}
			set
			{
				_customBkrdPaint = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.CustomBackgroundPaint = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public bool SkinToggleButtons
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description("Specifies whether to skin button style CheckBox and RadioButton controls.")]
		public bool SkinToggleButtons
		{
			get
			{
				return _skinToggleButtons;
			}
			set
			{
				_skinToggleButtons = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.SkinToggleButtons = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public bool SkinFlatStyles
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description("Specifies whether to skin flat styles on controls that support the FlatStyle property")]
		public bool SkinFlatStyles
		{
			get
			{
				return _skinFlatStyles;
			}
			set
			{
				_skinFlatStyles = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.SkinFlatStyles = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public ToolStripRenderStyle ToolStripStyle
		[Category("Appearance")]
		[DefaultValue(ToolStripRenderStyle.Mixed)]
		[Description("Specifies what style to render ToolStrip controls")]
		public ToolStripRenderStyle ToolStripStyle
		{
			get
			{
				return _toolStripStyle;
			}
			// Raises both the ToolStrips and Controls flags.
			set
			{
				_toolStripStyle = value;
				_refreshState |= SkinContext.RefreshFlags.ToolStrips | SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.ToolStripStyle = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public ShadowStyle ShadowStyle
		[Category("Appearance")]
		[DefaultValue(ShadowStyle.Bold)]
		[Description("Specifies the style of shadow")]
		public ShadowStyle ShadowStyle
		{
			get
			{
				return _shadowStyle;
			}
			// Shadow changes raise only the Shadow flag. ShadowVisible does the same.
			set
			{
				_shadowStyle = value;
				_refreshState |= SkinContext.RefreshFlags.Shadow;

				if ( _context != null )
				{
					_context.ShadowStyle = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public bool ShadowVisible
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description("Specifies whether to apply a shadow effect to all forms")]
		public bool ShadowVisible
		{
			get
			{
				return _shadowVisible;
			}
			set
			{
				_shadowVisible = value;
				_refreshState |= SkinContext.RefreshFlags.Shadow;

				if ( _context != null )
				{
					_context.ShadowVisible = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public bool TextShadowVisible
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description("Specifies whether to display any text shadow on controls and captions.")]
		public bool TextShadowVisible
		{
			get
			{
				return _textShadowVisible;
			}
			set
			{
				_textShadowVisible = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.TextShadowVisible = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool EnableAeroOptimizations
		[Category("Behavior")]
		[DefaultValue(true)]
		[Description("Specifies whether to enable drawing optimziations on Aero Platforms.")]
		public bool EnableAeroOptimizations
		{
			get
			{
				return _enableAeroOptz;
			}
			set
			{
				_enableAeroOptz = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.EnableAeroOptimizations = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool EnableAeroTransitions
		[Category("Behavior")]
		[DefaultValue(true)]
		[Description("Specifies whether to enable Aero transition animations during open, close, minimize and restore Form actions.")]
		public bool EnableAeroTransitions
		{
			get
			{
				return _enableAeroTrans;
			}
			set
			{
				_enableAeroTrans = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.EnableAeroTransitions = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool HookSystemDrawing
		[Category( "Behavior" )]
		[DefaultValue( true )]
		[Description( "Specifies whether to skin parts that are directly drawn by the OS platform." )]
		public bool HookSystemDrawing
		{
			get
			{
				return _hookSysDrawing;
			}
			// Pushes the raw value to a live context, bypassing the overrides for SkinMode,
			// TargetControls and SkinCommonDialogs that Refresh applied at creation. For example,
			// in InPlace mode, setting this to true turns the hook on. HookSystemColors and
			// HookVisualStyles behave the same way.
			set
			{
				_hookSysDrawing = value;
				_refreshState |= SkinContext.RefreshFlags.SystemColors | SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.HookSystemDrawing = value;
				}

				Refresh();
			}
		}
		#endregion
		
		#region [ Category( "Behavior" ) ] public bool HookSystemColors
		[Category( "Behavior" )]
		[Description( "Specifies whether to override system colors and replace them with the skin palette." )]
		[DefaultValue( true )]
		public bool HookSystemColors
		{
			get
			{
				return _hookSysColors;
			}
			set
			{
				_hookSysColors = value;
				_refreshState |= SkinContext.RefreshFlags.SystemColors | SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.HookSystemColors = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Behavior" ) ] public bool HookVisualStyles
		[DefaultValue( false )]
		[Description( "Specifies whether to override system visual styles and replace them with skinned styles." )]
		[Category( "Behavior" )]
		public bool HookVisualStyles
		{
			get
			{
				return _hookVisualStyles;
			}
			set
			{
				_hookVisualStyles = value;
				_refreshState |= SkinContext.RefreshFlags.SystemColors | SkinContext.RefreshFlags.Controls;

				if ( _context != null )
				{
					_context.HookVisualStyles = value;
				}

				Refresh();
			}
		}
		#endregion

		#region [ Category( "Appearance" ) ] public bool UseSystemFonts
		[Category("Appearance")]
		[DefaultValue(false)]
		[Description("Specifies whether to use system fonts in place of the skin fonts.")]
		public bool UseSystemFonts
		{
			get
			{
				return _useSystemFonts;
			}
			set
			{
				// Only the Controls flag is raised, so fonts are re-evaluated when the
				// targeted controls refresh.
				_useSystemFonts = value;
				_refreshState |= SkinContext.RefreshFlags.Controls;

				if ( null != _context )
				{
					_context.UseSystemFonts = value;
				}

				Refresh();
			}
		}
		#endregion
	}
}
