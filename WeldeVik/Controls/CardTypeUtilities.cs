namespace WeldeVik.Controls
{
	/// <summary>
	/// Display names of the card types.
	/// </summary>
	public static class CardTypeUtilities
	{
		public static string GetCardNameFromType(CardType cardType)
		{
			switch (cardType)
			{
				case CardType.CR79_PVC: return "CR79 PVC card";
				case CardType.CR80_PVC: return "CR80 PVC card";
				case CardType.CR80_TESLIN: return "CR80 Teslin card";
				case CardType.CR90_PVC: return "CR90 PVC card";
				case CardType.CR100_PVC: return "CR100 PVC card";
				case CardType.IBM_TESLIN: return "IBM Teslin card";
				case CardType.MILITARY_TESLIN: return "Military Teslin card";
				case CardType.LUGGAGE_TESLIN: return "Luggage tag Teslin card";
				case CardType.JUMBO_TESLIN: return "Jumbo Teslin card";
				case CardType.MUGBOOK: return "Mug book";
				case CardType.CR80_8UP: return "CR80 8-up sheet";
				case CardType.CR80_8UP2: return "CR80 8-up sheet (2)";
				case CardType.CR80_6UP: return "CR80 6-up sheet";
				case CardType.ROLLLABEL125BY225: return "Roll label 1.25 x 2.25";
				case CardType.ROLLLABEL2BY3: return "Roll label 2 x 3";
				case CardType.ROLLLABEL3BY4: return "Roll label 3 x 4";
				case CardType.ROLLLABEL4BY3: return "Roll label 4 x 3";
				case CardType.WRISTBAND: return "Wristband";
				default: return cardType.ToString().Replace('_', ' ');
			}
		}
	}
}
