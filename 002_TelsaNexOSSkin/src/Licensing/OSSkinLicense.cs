using System;

namespace TelsaNex.OSSkin.Licensing
{
	/// <summary>
	/// The licence key an OSSkin component was given.
	/// </summary>
	public class OSSkinLicense
	{
		private string _savedKey;

		public OSSkinLicense(string key)
		{
			_savedKey = key;
		}

		public string SavedKey
		{
			get
			{
				return _savedKey;
			}
		}
	}
}
