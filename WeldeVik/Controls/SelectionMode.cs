namespace WeldeVik.Controls
{
	/// <summary>
	/// Summary description for Selection Mode.
	/// </summary>
	public enum SelectionMode
	{
		/// <summary>
		/// None is 0, so it is the default value of an uninitialised field.
		/// </summary>
		None,
		Size
	}
}
