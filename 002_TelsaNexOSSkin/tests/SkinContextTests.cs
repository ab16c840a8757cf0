/*
 * Checks SkinContext, SkinManager and the OSSkin component against a real shown form by reading
 * the hook provider's window table and HookManager's static state after each call. xUnit builds a
 * new instance of the class for every test, so each test gets fresh controls. The window table is
 * a private field reached through reflection, and the extenders in it are found by window handle.
 * The context is thread-static and HookManager's state is static, so the assembly attribute keeps
 * tests from running in parallel.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using TelsaNex.OSSkin.Licensing;
using TelsaNex.UI;
using TelsaNex.UI.Interop;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TelsaNex.OSSkin.Tests
{
	/// <summary>
	/// Each test starts with a shown form (a button, a panel holding a text box, a tool strip and
	/// a tab control) and shuts this thread's context down after it.
	/// </summary>
	public class SkinContextTests : IDisposable
	{
		private Form _form = new Form();
		private Button _button = new Button();
		private Panel _panel = new Panel();
		private TextBox _text = new TextBox();
		private ToolStrip _toolStrip = new ToolStrip();
		private TabControl _tabs = new TabControl();
		private TabPage _page = new TabPage();

		public SkinContextTests()
		{
			_panel.Controls.Add(_text);
			_tabs.TabPages.Add(_page);
			_form.Controls.AddRange(new Control[] { _button, _panel, _toolStrip, _tabs });
			// Showing the form creates the window handles that the extender lookups key on;
			// reading Handle on a control that has none would create one instead.
			_form.Show();
		}

		public void Dispose()
		{
			// This is what lets the next test start with CurrentContext null, which the licence
			// test asserts directly.
			SkinManager.ShutdownContext();
			_form.Dispose();
		}

		private static SkinContext Create(SkinMode mode)
		{
			SkinContext context = SkinManager.CreateContext(mode);
			// A skin must be loaded before drawing reaches a renderer: the hooked-call test
			// expects DrawEdge to throw until LoadSkin has run.
			context.LoadSkin(SkinStyle.AeroBlue);
			return context;
		}

		private static Hashtable Windows(SkinContext context)
		{
			// If the _hookProvider field is renamed, GetField returns null and the next line
			// throws NullReferenceException instead of failing an assertion; if it is retyped, the
			// cast throws.
			FieldInfo provider = typeof(SkinContext).GetField("_hookProvider", BindingFlags.NonPublic | BindingFlags.Instance);
			return ((WindowHookProvider)provider.GetValue(context)).Windows;
		}

		private static WinFormsExtenderControl Extender(SkinContext context, Control control)
		{
			// The Hashtable indexer gives null for a handle with no entry rather than throwing, so
			// callers can test for absence.
			return (WinFormsExtenderControl)Windows(context)[control.Handle];
		}

		private static bool Extended(SkinContext context, Control control)
		{
			return Extender(context, control) != null && Extender(context, control).IsExtended;
		}

		[Fact]
		public void Component_CreatesNoContextWhileTheLicenceIsRefused()
		{
			using(Container components = new Container())
			{
				OSSkin skin = new OSSkin(components);
				skin.BeginInit();
				skin.License = new OSSkinLicense("first");
				skin.License = new OSSkinLicense("second");
				skin.HostForm = _form;
				skin.EndInit();
				skin.SetLicense(new OSSkinLicense("any key"));
				skin.Refresh();

				// None of these keys is accepted, so neither EndInit, SetLicense nor Refresh is
				// expected to create a context or install the hook handler.
				Assert.Null(SkinManager.CurrentContext);
				Assert.Null(HookManager.Handler);
				// SetLicense is expected to replace the stored key even though the key is refused,
				// and the licence is not to be serialised.
				Assert.Equal("any key", skin.License.SavedKey);
				Assert.False(skin.ShouldSerializeLicense());

				// Outside BeginInit and EndInit, a second License assignment is expected to leave
				// the first key in place.
				OSSkin second = new OSSkin();
				second.License = new OSSkinLicense("first");
				second.License = new OSSkinLicense("second");
				Assert.Equal("first", second.License.SavedKey);
			}
		}

		[Fact]
		public void CreateContext_KeepsOneContextPerThreadUntilShutdown()
		{
			SkinContext context = SkinManager.CreateContext(SkinMode.Automatic);
			// It starts as true so that the assertion fails if the other thread never writes it;
			// Join makes that write visible here.
			bool otherThreadSkinned = true;
			Thread other = new Thread(() => otherThreadSkinned = SkinManager.IsThreadSkinned);
			other.Start();
			other.Join();

			Assert.Same(context, SkinManager.CurrentContext);
			Assert.True(SkinManager.IsThreadSkinned);
			Assert.False(otherThreadSkinned);
			Assert.NotNull(HookManager.Handler);

			// A fresh component with no context of its own is still expected to shut down this
			// thread's context and remove the handler.
			new OSSkin().Shutdown();
			Assert.Null(SkinManager.CurrentContext);
			Assert.Null(HookManager.Handler);
			Assert.NotSame(context, SkinManager.CreateContext(SkinMode.Manual));
		}

		[Fact]
		public void LoadSkin_LoadsEachStylesResourceIntoTheHooksAndRenderer()
		{
			SkinContext context = SkinManager.CreateContext(SkinMode.Automatic);
			context.ToolStripStyle = ToolStripRenderStyle.OfficeAuto;
			// There is one caption height per SkinStyle value, indexed by (int)style, so the array
			// must follow the enum's order: Office2010Blue (7) expects 30, MetroBlue (16) expects
			// 32, and OSXPanther (18) and later expect 22.
			int[] captions = { 26, 26, 26, 26, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 32, 32, 22, 22, 22, 22, 22, 22, 22 };
			// Under OfficeAuto, only the four XP styles map to an Office colour. XPSilver (1)
			// expects OfficeSilver and XPOlive (2) expects OfficeOlive, which is not the order of
			// ToolStripRenderStyle.
			ProfessionalToolStripStyle[] xpStyles = { ProfessionalToolStripStyle.OfficeBlue, ProfessionalToolStripStyle.OfficeSilver,
													   ProfessionalToolStripStyle.OfficeOlive, ProfessionalToolStripStyle.OfficeRoyale };

			foreach(SkinStyle style in Enum.GetValues(typeof(SkinStyle)))
			{
				context.LoadSkin(style);
				ProfessionalToolstripRenderer toolStrips = (ProfessionalToolstripRenderer)context.Renderer.ToolStripRenderer;

				// Index 4 is the Win32 SM_CYCAPTION metric, the caption height.
				Assert.Equal(captions[(int)style], HookManager.SystemMetrics[4]);
				Assert.Equal(31, HookManager.SystemColors.Length);
				Assert.Equal(style <= SkinStyle.XPRoyale ? xpStyles[(int)style] : ProfessionalToolStripStyle.System, toolStrips.Style);
				// Rounded edges are expected for every style before OSXPanther, that is values 0
				// to 17.
				Assert.Equal(style < SkinStyle.OSXPanther, toolStrips.RoundedEdges);
			}
			Assert.Equal(0, HookManager.SystemMetrics[92]);
			Assert.Equal(SystemInformation.MenuHeight, HookManager.SystemMetrics[15]);

			// An explicit tool-strip style is expected to override the per-skin choice: MetroBlue
			// under OfficeAuto gives System.
			context.ToolStripStyle = ToolStripRenderStyle.OfficeOlive;
			context.LoadSkin(SkinStyle.MetroBlue);
			Assert.Equal(ProfessionalToolStripStyle.OfficeOlive, ((ProfessionalToolstripRenderer)context.Renderer.ToolStripRenderer).Style);
		}

		[Fact]
		public void Refresh_HooksOnFirstCallThenRunsTheFlaggedSteps()
		{
			SkinContext context = Create(SkinMode.Automatic);
			context.HostForm = _form;
			// Even with no flags, this first Refresh is expected to extend the form and its
			// controls, including the text box nested in the panel.
			context.Refresh(SkinContext.RefreshFlags.None);

			Assert.True(Extended(context, _form));
			Assert.True(Extended(context, _button));
			Assert.True(Extended(context, _text));

			// LoadSkin makes a new renderer, but existing extenders keep the old one until a
			// Refresh with the Skin flag.
			context.LoadSkin(SkinStyle.XPBlue);
			Assert.NotSame(context.Renderer, Extender(context, _button).Renderer);
			context.Refresh(SkinContext.RefreshFlags.Skin);
			Assert.Same(context.Renderer, Extender(context, _button).Renderer);
			Assert.Same(context.Renderer, Extender(context, _toolStrip).Renderer);

			ToolStripRenderer toolStrips = context.Renderer.ToolStripRenderer;
			context.Refresh(SkinContext.RefreshFlags.ToolStrips);
			Assert.NotSame(toolStrips, context.Renderer.ToolStripRenderer);

			// A new target setting changes no extender until a Refresh with the Controls flag; the
			// form stays extended because Forms still covers it.
			context.TargetControls = TargetControls.Forms;
			Assert.True(Extended(context, _button));
			context.Refresh(SkinContext.RefreshFlags.Controls);
			Assert.False(Extended(context, _button));
			Assert.True(Extended(context, _form));

			SkinManager.ShutdownContext();
			// In Manual mode even a Refresh with All extends nothing; only an explicit ApplySkin
			// does, and it reaches the form's children too.
			context = Create(SkinMode.Manual);
			context.Refresh(SkinContext.RefreshFlags.All);
			Assert.Empty(Windows(context));
			context.ApplySkin(_form);
			Assert.True(Extended(context, _button));
		}

		[Fact]
		public void TargetsAndTags_DecideWhatIsExtended()
		{
			_panel.Tag = "noskin";
			_page.Tag = "skin";
			SkinContext context = Create(SkinMode.Automatic);
			context.Refresh(SkinContext.RefreshFlags.None);
			Control[] controls = { _form, _button, _panel, _text, _tabs, _page };
			// It sets the targets, refreshes and returns one digit per control in array order, 1
			// for extended, so "100000" means only the form.
			Func<TargetControls, string> extendedFor = targets =>
			{
				context.TargetControls = targets;
				context.Refresh(SkinContext.RefreshFlags.Controls);
				return string.Concat(Array.ConvertAll(controls, c => Extended(context, c) ? "1" : "0"));
			};

			Assert.Equal("000000", extendedFor(TargetControls.None));
			Assert.Equal("100000", extendedFor(TargetControls.Forms));
			Assert.Equal("011111", extendedFor(TargetControls.Controls));
			// Without an exclude tag, the panel's "noskin" tag changes nothing, even under
			// FormsAndControls.
			Assert.Equal("111111", extendedFor(TargetControls.FormsAndControls));
			// The text box was never tagged here, so the test expects the panel's tag to have been
			// passed down to its child.
			Assert.Equal("noskin", _text.Tag);

			// The surrounding spaces are expected to be ignored: the panel and the text box are
			// the two zeros in "110011".
			context.ExcludeTag = " noskin ";
			Assert.Equal("110011", extendedFor(TargetControls.TaggedControls));
			// Once an include tag is set, only the button is expected to be extended. The form and
			// the tab page, which carries "skin", are not.
			_button.Tag = "skin";
			context.IncludeTag = "skin";
			Assert.Equal("010000", extendedFor(TargetControls.TaggedControls));
		}

		[Fact]
		public void RemoveAndApplySkin_UnhookAndRestoreTheApplication()
		{
			SkinContext context = Create(SkinMode.Automatic);
			context.Refresh(SkinContext.RefreshFlags.None);
			WinFormsExtenderControl formExtender = Extender(context, _form);

			// Each call runs twice to show that repeating it leaves the same state.
			for(int i = 0; i < 2; i++)
			{
				OSSkin.RemoveSkin();
				Assert.Null(HookManager.Handler);
				Assert.Empty(Windows(context));
				Assert.False(formExtender.IsExtended);
				Assert.Equal((HookApiFlags)0, HookManager.EnabledHooks);
			}

			for(int i = 0; i < 2; i++)
			{
				OSSkin.ApplySkin();
				Assert.NotNull(HookManager.Handler);
				Assert.True(Extended(context, _form));
				Assert.True(Extended(context, _text));
				Assert.True(((FormExtender)Extender(context, _form)).Shadow.IsHandleCreated);
				Assert.NotEqual((HookApiFlags)0, HookManager.EnabledHooks & HookApiFlags.ALLSYSDRAWING);
			}
			// There are seven entries, one each for the form and its six controls, so applying the
			// skin twice adds no duplicates.
			Assert.Equal(7, Windows(context).Count);
		}

		[Fact]
		public void ApplySkin_ExtendsOneFormOrControlWhateverTheTargets()
		{
			SkinContext context = Create(SkinMode.Manual);
			// With no targets, Refresh extends nothing, so everything that is extended below comes
			// from the explicit calls.
			context.TargetControls = TargetControls.None;
			context.Refresh(SkinContext.RefreshFlags.None);

			OSSkin.ApplySkin(_form);
			Assert.True(Extended(context, _form));
			Assert.True(Extended(context, _text));
			Assert.True(((FormExtender)Extender(context, _form)).Shadow.IsHandleCreated);
			OSSkin.RemoveSkin(_form);
			Assert.Empty(Windows(context));

			// Passing false is expected to extend only the panel: its child text box gets no
			// extender at all.
			OSSkin.ApplySkin(_panel, false);
			Assert.True(Extended(context, _panel));
			Assert.Null(Extender(context, _text));
			OSSkin.RemoveSkin(_panel, false);
			Assert.Empty(Windows(context));
		}

		[Fact]
		public void CustomPainting_ReachesTheControlsExtender()
		{
			SkinContext context = Create(SkinMode.Automatic);
			context.Refresh(SkinContext.RefreshFlags.None);
			Button loose = new Button();

			OSSkin.EnableCustomBackgroundPaint(_button, true);
			OSSkin.EnableCustomPaint(_button, true);
			OSSkin.PaintBackground(_button, _panel);
			OSSkin.EnableCustomPaint(loose, true);
			OSSkin.PaintBackground(loose, _panel);

			// Enabling custom background paint is expected to turn EraseBackground off.
			Assert.False(Extender(context, _button).EraseBackground);
			Assert.True(Extender(context, _button).CustomPaint);
			Assert.Same(_panel, Extender(context, _button).BackgroundControl);
			// The calls for a button with no handle are expected neither to throw nor to create
			// its handle.
			Assert.False(loose.IsHandleCreated);
		}

		/// <summary>
		/// This type lives outside the Windows Forms assembly, so it is expected to get no extender
		/// until its type is registered.
		/// </summary>
		private class CustomBox : TextBox
		{
		}

		private class CustomScroller : ScrollableControl
		{
		}

		/// <summary>
		/// Registering its base, CustomScroller, is expected to cover this subclass as well.
		/// </summary>
		private class DerivedScroller : CustomScroller
		{
		}

		[Fact]
		public void ControlTypes_AreExcludedOrRegisteredForExtenders()
		{
			// SkinContext is used through IWindowHook to call the creation callback directly, as
			// the window hook would.
			IWindowHook hook = Create(SkinMode.Automatic);
			Assert.NotNull(hook.OnCreateControl(new CheckBox()));
			Assert.Null(hook.OnCreateControl(new CustomBox()));
			Assert.Null(hook.OnCreateControl(new DerivedScroller()));

			OSSkin.ExcludeControlType(typeof(CheckBox));
			OSSkin.ExcludeControlTypeName(typeof(RadioButton).FullName);
			OSSkin.RegisterCustomTextBoxType(typeof(CustomBox));
			OSSkin.RegisterCustomScrollableControl(typeof(CustomScroller));

			Assert.Null(hook.OnCreateControl(new CheckBox()));
			Assert.Null(hook.OnCreateControl(new RadioButton()));
			Assert.NotNull(hook.OnCreateControl(new CustomBox()));
			Assert.NotNull(hook.OnCreateControl(new DerivedScroller()));
		}

		[Fact]
		public void ComponentSettings_ReachTheContextAndWaitForTheLastEndUpdate()
		{
			SkinContext context = Create(SkinMode.Automatic);
			context.Refresh(SkinContext.RefreshFlags.None);
			OSSkin skin = new OSSkin();
			// This puts the context into the private _context field of a component made outside
			// any container, so the component's setters act on this context.
			typeof(OSSkin).GetField("_context", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(skin, context);

			skin.Style = SkinStyle.XPOlive;
			// XPOlive is index 2 of the caption table, hence 26; the setter is expected to load
			// the skin without a separate Refresh.
			Assert.Equal(26, HookManager.SystemMetrics[4]);

			skin.TargetControls = TargetControls.None;
			// With no targets, only the scroll-bar and menu-bar hooks stay on, and the button
			// loses its extension at once.
			Assert.Equal(HookApiFlags.ALLSCROLLBAR | HookApiFlags.DRAWMENUBAR, HookManager.EnabledHooks);
			Assert.False(Extended(context, _button));
			skin.TargetControls = TargetControls.FormsAndControls;
			Assert.True(Extended(context, _button));
			Assert.NotEqual((HookApiFlags)0, HookManager.EnabledHooks & HookApiFlags.ALLSYSDRAWING);

			FormExtender formExtender = (FormExtender)Extender(context, _form);
			// Updates nest: the shadow change waits for the second EndUpdate, which matches the
			// second BeginUpdate.
			skin.BeginUpdate();
			skin.BeginUpdate();
			skin.ShadowStyle = ShadowStyle.Small;
			skin.EndUpdate();
			Assert.Equal(ShadowEdges.DownRightBottom, formExtender.Shadow.Edges);
			skin.EndUpdate();
			Assert.Equal(ShadowEdges.DownRight, formExtender.Shadow.Edges);

			skin.HookVisualStyles = true;
			skin.SkinCommonDialogs = false;
			Assert.Equal((HookApiFlags)0, HookManager.EnabledHooks & (HookApiFlags.ALLSYSDRAWING | HookApiFlags.ALLUXTHEME | HookApiFlags.ALLSYSCOLOR));
		}

		[Fact]
		public void SystemHooks_FollowTheModeAndSettings()
		{
			SkinContext context = Create(SkinMode.Automatic);
			context.HookVisualStyles = true;
			context.Refresh(SkinContext.RefreshFlags.None);

			// Automatic mode with visual-style hooking is expected to enable every hook flag, the
			// menu-bar hook and AeroBlue's header and button text colours.
			Assert.Equal(HookApiFlags.ENABLEDHOOKS, HookManager.EnabledHooks);
			Assert.True(HookManager.DrawMenuBar);
			Assert.Equal(0x5B391E, HookManager.HeaderTextColor);
			Assert.Equal(0x1B1B1B, HookManager.ButtonTextColor);

			// These two settings are expected to remove exactly the system-colour and
			// system-metric hooks; AeroBlack also changes the button text colour.
			context.SkinNativeDialogs = false;
			context.HookSystemMetrics = false;
			context.LoadSkin(SkinStyle.AeroBlack);
			context.Refresh(SkinContext.RefreshFlags.None);
			Assert.Equal(HookApiFlags.ENABLEDHOOKS & ~(HookApiFlags.ALLSYSCOLOR | HookApiFlags.ALLSYSMETRICS), HookManager.EnabledHooks);
			Assert.Equal(0xFFFFFF, HookManager.ButtonTextColor);

			SkinManager.ShutdownContext();
			// A Manual context is expected to enable only the scroll-bar hooks.
			Create(SkinMode.Manual).Refresh(SkinContext.RefreshFlags.None);
			Assert.Equal(HookApiFlags.ALLSCROLLBAR, HookManager.EnabledHooks);
		}

		[Fact]
		public void Shadows_FollowStyleAndVisibility()
		{
			SkinContext context = Create(SkinMode.Automatic);
			context.Refresh(SkinContext.RefreshFlags.None);
			ShadowExtender shadow = ((FormExtender)Extender(context, _form)).Shadow;

			Assert.Equal(ShadowEdges.DownRightBottom, shadow.Edges);
			context.ShadowStyle = ShadowStyle.Small;
			context.ShadowVisible = false;
			// Shadow settings reach the form's shadow only through a Refresh with the Shadow flag;
			// Small turns the default DownRightBottom into DownRight.
			context.Refresh(SkinContext.RefreshFlags.Shadow);
			Assert.Equal(ShadowEdges.DownRight, shadow.Edges);
			Assert.Equal((int)ShadowStyle.Small, shadow.Renderer.ShadowStyle);
			Assert.False(shadow.Enabled);
		}

		[Fact]
		public void HookedApiCalls_AnswerDefaultsOrReachTheRenderer()
		{
			// No skin is loaded here, unlike Create, so that the answers can be checked before
			// LoadSkin runs.
			SkinContext context = SkinManager.CreateContext(SkinMode.Automatic);
			// Handler.Value throws InvalidOperationException if creating the context installed no
			// handler.
			APIHOOKHANDLER handler = HookManager.Handler.Value;
			NativeMethods.RECT rect = new NativeMethods.RECT();
			SCROLLINFO info = new SCROLLINFO();
			IntPtr hWnd = _button.Handle;

			// Before any skin is loaded, the scroll-bar procedures are expected to give plain
			// answers: true, or 0 for the two Set calls.
			Assert.True(handler._showScrollBarEvent(hWnd, 0, true));
			Assert.True(handler._enableScrollBarEvent(hWnd, 0, 0));
			Assert.Equal(0, handler._setScrollPosEvent(hWnd, 0, 5, true));
			Assert.True(handler._getScrollInfoEvent(hWnd, 0, ref info));
			Assert.Equal(0, handler._setScrollInfoEvent(hWnd, 0, ref info, true));
			Assert.Throws<NullReferenceException>(() => handler._drawEdgeEvent(IntPtr.Zero, ref rect, 0, 0));

			// After LoadSkin, the drawing procedures are expected to answer true, or 0 for
			// DrawThemeBackground.
			context.LoadSkin(SkinStyle.VistaBasic);
			Assert.True(handler._drawEdgeEvent(IntPtr.Zero, ref rect, 0, 0));
			Assert.True(handler._drawFrameControlEvent(IntPtr.Zero, ref rect, 0, 0));
			Assert.Equal(0, handler._drawThemeBackgroundEvent(IntPtr.Zero, IntPtr.Zero, 1, 1, ref rect, IntPtr.Zero));
		}

		[Fact]
		public void WindowCreation_DecidesEachKindOfWindow()
		{
			SkinContext context = Create(SkinMode.Automatic);
			IWindowHook hook = context;
			context.Refresh(SkinContext.RefreshFlags.None);
			NativeWindow native = new NativeWindow();
			native.CreateHandle(new CreateParams { Caption = "" });

			// A borderless, half-transparent form is expected to stay unextended. Once it has a
			// border and its styles are read again, it is expected to be extended.
			using(Form layered = new Form { FormBorderStyle = FormBorderStyle.None, Opacity = 0.5 })
			{
				layered.Show();
				Assert.False(hook.OnCreateForm(layered, new WindowStyles(layered)).IsExtended);
				layered.FormBorderStyle = FormBorderStyle.Sizable;
				Assert.True(hook.OnCreateForm(layered, new WindowStyles(layered)).IsExtended);
			}
			context.TargetControls = TargetControls.Forms;
			Assert.False(((FormExtender)hook.OnCreateForm(_form, new WindowStyles(_form))).EraseBackground);

			// Native dialogs are extended unless SkinNativeDialogs is off, in which case no
			// extender is made.
			Assert.True(hook.OnCreateDialog(native.Handle, new WindowStyles()).IsExtended);
			context.SkinNativeDialogs = false;
			Assert.Null(hook.OnCreateDialog(native.Handle, new WindowStyles()));

			// A native Edit window is expected to get an extender that has no Control and is not
			// extended.
			IExtenderControl window = hook.OnCreateWindow(native.Handle, "Edit", new WindowStyles());
			Assert.Null(window.Control);
			Assert.False(window.IsExtended);
		}

		[Fact]
		public void Refresh_CallsTheTrademarkSwitchForEverySkin()
		{
			SkinContext context = Create(SkinMode.Manual);
			// Loading a skin alone leaves the flags unset; the first Refresh is expected to set
			// them to 0, even in Manual mode.
			Assert.Null(HookManager.TrademarkFlags);

			context.Refresh(SkinContext.RefreshFlags.None);
			Assert.Equal(0u, HookManager.TrademarkFlags);
		}
	}
}
