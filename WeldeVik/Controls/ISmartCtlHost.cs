namespace WeldeVik.Controls
{
	/// <summary>
	/// A window that sets itself up for a card type.
	/// </summary>
	public interface ISmartCtlHost
	{
		void SmartInitialize(CardType cardType);
	}
}
