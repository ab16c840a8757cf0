using System;

namespace TelsaNex.OSSkin
{
	/// <summary>
	/// Keeps one skinning context per thread.
	/// </summary>
	internal static class SkinManager
	{
		[ThreadStatic]
		private static SkinContext _currentContext;

		/// <summary>
		/// This thread's context, or null when it has none.
		/// </summary>
		internal static SkinContext CurrentContext
		{
			get
			{
				return _currentContext;
			}
		}

		internal static bool IsThreadSkinned
		{
			get
			{
				return _currentContext != null;
			}
		}

		internal static SkinContext CreateContext(SkinMode mode)
		{
			_currentContext = new SkinContext(mode);
			return _currentContext;
		}

		internal static void ShutdownContext()
		{
			if(_currentContext != null)
			{
				_currentContext.Dispose();
				_currentContext = null;
			}
		}
	}
}
