// Stand-in for the maker's licence check. There is no licence server or key here: it refuses
// every key, so OSSkin creates no skinning context until the real validator is present.
using System;
using System.ComponentModel;

namespace TelsaNex.OSSkin.Licensing
{
	public static class LicenseValidator
	{
		/// <summary>
		/// Refuses every key: always null, never throws.
		/// </summary>
		public static License Validate(Type type, object instance, bool allowExceptions, string key)
		{
			return null;
		}
	}
}
