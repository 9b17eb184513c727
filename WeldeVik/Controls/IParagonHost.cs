namespace WeldeVik.Controls
{
	/// <summary>
	/// Holds the query that selects the records a card is printed for.
	/// </summary>
	public interface IParagonHost
	{
		string Paragon { get; set; }
	}
}
