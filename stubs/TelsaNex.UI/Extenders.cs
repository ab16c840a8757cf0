// Stand-in for the window-extender library's extenders. They skin nothing: they keep the
// renderer and settings they are given and invalidate their window when these change.
using System;
using System.Windows.Forms;
using TelsaNex.UI.Interop;

namespace TelsaNex.UI
{
	public class WinFormsExtenderControl : IExtenderControl, ITransparentControl
	{
		private IntPtr _handle;
		private Control _control;
		private bool _extended;

		/// <summary>
		/// Control stays null for a native window with no managed control.
		/// </summary>
		public WinFormsExtenderControl(IntPtr handle)
		{
			_handle = handle;
			_control = NativeMethods.ControlFromHandle(handle);
			EraseBackground = true;
		}

		public SkinRenderer Renderer { get; set; }
		public bool EraseBackground { get; set; }
		public bool CustomPaint { get; set; }
		public Control BackgroundControl { get; set; }

		public bool IsExtended
		{
			get
			{
				return _extended;
			}
		}

		public bool IsCompositeControl
		{
			get
			{
				return _control != null && _control.Controls.Count > 0;
			}
		}

		public virtual bool IsToolStrip
		{
			get
			{
				return false;
			}
		}

		public Control Control
		{
			get
			{
				return _control;
			}
		}

		public IntPtr Handle
		{
			get
			{
				return _handle;
			}
		}

		public void Extend(bool extend)
		{
			_extended = extend;
			Invalidate();
		}

		public void Refresh()
		{
			if(_control != null)
			{
				_control.Invalidate(true);
			}
		}

		public void Invalidate()
		{
			if(_control != null)
			{
				_control.Invalidate();
			}
		}
	}

	public class FormExtender : WinFormsExtenderControl, IShadowWindow
	{
		private ShadowExtender _shadow = new ShadowExtender();

		public FormExtender(Form form) : base(form.Handle)
		{
		}

		public ShadowExtender Shadow
		{
			get
			{
				return _shadow;
			}
		}
	}

	public class ToolStripExtender : WinFormsExtenderControl
	{
		public ToolStripExtender(ToolStrip toolStrip) : base(toolStrip.Handle)
		{
		}

		public override bool IsToolStrip
		{
			get
			{
				return true;
			}
		}
	}

	public enum ShadowEdges
	{
		DownRight,
		DownRightBottom
	}

	/// <summary>
	/// The shadow window of a form.
	/// </summary>
	public class ShadowExtender : Control
	{
		public ShadowRenderer Renderer { get; set; }
		public ShadowEdges Edges { get; set; }
	}
}
