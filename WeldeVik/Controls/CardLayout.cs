namespace WeldeVik.Controls
{
	/// <summary>
	/// Orientation of the ID Card where in a portrait the length is less then the width.
	/// </summary>
	public enum CardLayout
	{
		/// <summary>
		/// Numbering starts at 1, so the default value of 0 is neither orientation.
		/// </summary>
		Landscape = 1,
		Portrait = 2,
		Horizontal = Landscape,
		Vertical = Portrait,
		CardLayoutPortrait = Portrait,
		CenteredCards = 3,
		Primary = 4
	}
}
