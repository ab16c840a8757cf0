// Stand-in for the maker's GDI drawing helpers (TelsaNex.Drawing).
using System;
using System.Drawing;

namespace TelsaNex.Drawing
{
	/// <summary>
	/// A Win32 COLORREF (0x00BBGGRR), or none.
	/// </summary>
	public struct GDIColor
	{
		private int _value;
		private bool _set;

		public GDIColor(int colorref)
		{
			_value = colorref;
			_set = true;
		}

		public int Value
		{
			get
			{
				return _value;
			}
		}

		public bool IsEmpty
		{
			get
			{
				return !_set;
			}
		}

		/// <summary>
		/// The opaque ARGB value of a COLORREF.
		/// </summary>
		public static int ToArgbColor(int colorref)
		{
			return Color.FromArgb(colorref & 0xFF, (colorref >> 8) & 0xFF, (colorref >> 16) & 0xFF).ToArgb();
		}
	}

	/// <summary>
	/// An off-screen drawing surface of a fixed size.
	/// </summary>
	public class GDISurface : IDisposable
	{
		private Bitmap _bitmap;

		public GDISurface(Size size)
		{
			_bitmap = new Bitmap(size.Width, size.Height);
		}

		public void Dispose()
		{
			_bitmap.Dispose();
		}
	}
}
