// Stand-in for the window-extender library's factories, with its rules for which windows get an
// extender.
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace TelsaNex.UI
{
	public enum ExtenderType
	{
		GenericTextBox,
		GenericScrollableControl
	}

	public static class WinFormsExtenderFactory
	{
		private static List<string> _excludedTypeNames = new List<string>();
		private static Dictionary<Type, ExtenderType> _controlTypes = new Dictionary<Type, ExtenderType>();

		public static void RegisterExcludedTypeName(string typeName)
		{
			_excludedTypeNames.Add(typeName);
		}

		public static void RegisterControlType(Type type, ExtenderType extenderType)
		{
			_controlTypes[type] = extenderType;
		}

		public static FormExtender CreateFormExtender(Form form, WindowStyles styles)
		{
			return new FormExtender(form);
		}

		/// <summary>
		/// Null for an excluded type and for a custom control whose type, or a base of it, was
		/// not registered.
		/// </summary>
		public static IExtenderControl CreateControlExtender(Control control)
		{
			Type type = control.GetType();
			if(_excludedTypeNames.Contains(type.FullName))
			{
				return null;
			}
			if(control is ToolStrip)
			{
				return new ToolStripExtender((ToolStrip)control);
			}
			for(Type t = type; t != null; t = t.BaseType)
			{
				if(_controlTypes.ContainsKey(t))
				{
					return new WinFormsExtenderControl(control.Handle);
				}
			}
			return type.Assembly == typeof(Control).Assembly ? new WinFormsExtenderControl(control.Handle) : null;
		}
	}

	public static class Win32ExtenderFactory
	{
		public static IExtenderControl CreateDialogExtender(IntPtr hWnd, WindowStyles styles)
		{
			return new WinFormsExtenderControl(hWnd);
		}

		public static IExtenderControl CreateControlExtender(IntPtr hWnd, string className, WindowStyles styles)
		{
			return new WinFormsExtenderControl(hWnd);
		}
	}
}
