namespace TelsaNex.OSSkin
{
	/// <summary>
	/// How the application is skinned.
	/// </summary>
	public enum SkinMode
	{
		Automatic,
		Manual,
		InPlace
	}

	/// <summary>
	/// Which application controls have the skin applied.
	/// </summary>
	public enum TargetControls
	{
		None,
		Forms,
		Controls,
		FormsAndControls,
		TaggedControls
	}

	public enum ShadowStyle
	{
		Bold,
		Small
	}

	public enum ToolStripRenderStyle
	{
		System,
		Mixed,
		Professional,
		OfficeBlue,
		OfficeOlive,
		OfficeSilver,
		OfficeRoyale,
		OfficeAuto
	}

	/// <summary>
	/// The values index SkinContext's skin file table, so the order must stay as it is.
	/// </summary>
	public enum SkinStyle
	{
		XPBlue,
		XPSilver,
		XPOlive,
		XPRoyale,
		Office2007Blue,
		Office2007Black,
		Office2007Silver,
		Office2010Blue,
		Office2010Silver,
		VistaBasic,
		VistaBlack,
		VistaSilver,
		AeroBlue,
		Aero,
		AeroBlack,
		AeroSilver,
		MetroBlue,
		MetroWhite,
		OSXPanther,
		OSXTiger,
		OSX,
		OSXLeopard,
		OSXiTunes,
		OSXBrushed,
		Brushed
	}
}
