namespace VelveMex.LorraNor.ClientApplication.Controls
{
	/// <summary>
	/// A player's state. Online, Offline, IsPlaying and IsObserving come from the club; the others are
	/// the personal statuses of the main window's "Stato personale" menu (Online is "In linea").
	/// </summary>
	public enum UserStatus
	{
		Online,
		Offline,
		IsPlaying,
		IsObserving,
		Busy,
		BeRightBack,
		Away,
		OnPhone,
		OnLunch
	}

	public enum UserSex
	{
		Undefined,
		Male,
		Female
	}
}
