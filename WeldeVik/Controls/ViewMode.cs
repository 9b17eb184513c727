namespace WeldeVik.Controls
{
	/// <summary>
	/// How a card control or its page shows the card.
	/// </summary>
	public enum ViewMode
	{
		CardView, CardView_Composer, CardView_LayoutOnly, DataGridView, ImageView, ListView, PreviewPane,
		Front, FrontOfCard, FrontSideOnly, BackOfCard, BackSideOnly, ActualSize, FitPage, FitWidth,
		Small, Medium, Large, PrintCutterInterface, ViewModeCells, ViewModeLabels, ViewModeIDCard,
		ViewModeCardExpress, ViewModeCardModify, ViewModeMap
	}
}
