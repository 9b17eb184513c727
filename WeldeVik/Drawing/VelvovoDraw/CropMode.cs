namespace WeldeVik.Drawing.VelvovoDraw
{
	/// <summary>
	/// Shape of the cropping
	/// </summary>
	public enum CropMode
	{
		/// <summary>
		/// Numbering starts at 1, so a zero value matches no named shape.
		/// </summary>
		Rectangle = 1,
		Ellipse = 2,
		RoundedRectangle = 3,
	}
}
