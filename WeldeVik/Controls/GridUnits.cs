namespace WeldeVik.Controls
{
	/// <summary>
	/// Units used by the card size
	/// </summary>
	public enum GridUnits
	{
		/// <summary>
		/// Numbering starts at 1, so a default or zero value matches no named unit.
		/// </summary>
		Inch = 1,
		Millimeter = 2,
	}
}
