// Stand-in for the maker's skin file reader (TelsaNex.VisualStyles). It reads the stand-in's own
// plain format: UTF-8 text, one key=value a line; colours are #RRGGBB, or empty for none.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using TelsaNex.Drawing;

namespace TelsaNex.VisualStyles
{
	public class VisualStyleSkin : IDisposable
	{
		private Dictionary<string, string> _values = new Dictionary<string, string>();

		public VisualStyleSkin(Stream stream)
		{
			StreamReader reader = new StreamReader(stream, Encoding.UTF8);
			string line;
			while((line = reader.ReadLine()) != null)
			{
				int split = line.IndexOf('=');
				if(split > 0)
				{
					_values[line.Substring(0, split).Trim()] = line.Substring(split + 1).Trim();
				}
			}
			Information = new SkinInformation { DisplayName = Text("DisplayName"), ColorScheme = Text("ColorScheme") };
			Metrics = new SkinMetrics
			{
				CaptionHeightAdjust = Number("CaptionHeight"),
				SMCaptionHeightAdjust = Number("SMCaptionHeight"),
				SizingFrameWidth = Number("SizingFrame"),
				FixedFrameWidth = Number("FixedFrame"),
				ScrollBarWidth = Number("ScrollBarWidth"),
				ScrollBarHeight = Number("ScrollBarHeight"),
				BtnText = ToColor(Text("BtnText"))
			};
			Header = new SkinPart(ToColor(Text("HeaderText")));
			Button = new SkinPart(ToColor(Text("ButtonText")));
		}

		public string Version
		{
			get
			{
				return Text("Version");
			}
		}

		public string Name
		{
			get
			{
				return Text("Name");
			}
		}

		public SkinInformation Information { get; private set; }
		public SkinMetrics Metrics { get; private set; }
		public SkinPart Header { get; private set; }
		public SkinPart Button { get; private set; }

		/// <summary>
		/// The COLORREFs of the SysColors line, in SystemColorIndex order.
		/// </summary>
		public int[] GetSystemColors()
		{
			return Array.ConvertAll(Text("SysColors").Split(','), c => ToColor(c).Value);
		}

		public void Dispose()
		{
			_values.Clear();
		}

		private string Text(string key)
		{
			string value;
			return _values.TryGetValue(key, out value) ? value : null;
		}

		private int Number(string key)
		{
			return int.Parse(Text(key), CultureInfo.InvariantCulture);
		}

		private static GDIColor ToColor(string text)
		{
			if(string.IsNullOrEmpty(text))
			{
				return new GDIColor();
			}
			int rgb = int.Parse(text.Trim().TrimStart('#'), NumberStyles.HexNumber);
			return new GDIColor(((rgb >> 16) & 0xFF) | (rgb & 0xFF00) | ((rgb & 0xFF) << 16));
		}
	}

	public class SkinInformation
	{
		public string DisplayName { get; set; }
		public string ColorScheme { get; set; }
	}

	public class SkinMetrics
	{
		public int CaptionHeightAdjust { get; set; }
		public int SMCaptionHeightAdjust { get; set; }
		public int SizingFrameWidth { get; set; }
		public int FixedFrameWidth { get; set; }
		public int ScrollBarWidth { get; set; }
		public int ScrollBarHeight { get; set; }
		public GDIColor BtnText { get; set; }
	}

	/// <summary>
	/// A skinned part (header, button) and its element's text colour.
	/// </summary>
	public class SkinPart
	{
		public SkinPart(GDIColor textColor)
		{
			Element = new SkinElement { TextColor = textColor };
		}

		public SkinElement Element { get; private set; }
	}

	public class SkinElement
	{
		public GDIColor TextColor { get; set; }
	}
}
