namespace WeldeVik.Controls
{
	/// <summary>
	/// Size of the card in PVC or Teslin to be printed
	/// </summary>
	public enum CardType
	{
		/// <summary>
		/// Members take implicit values by position, starting at 0, so inserting or reordering one
		/// renumbers every later member. Add new sizes at the end so that stored numeric values
		/// keep their meaning.
		/// </summary>
		CR79_PVC,  // 2.4 x 3.4
		CR80_PVC,  // 2.4 x 3.4
		CR80_TESLIN,   // 2.4 x 3.4
		CR90_PVC,  // 2.4 x 3.4
		CR100_PVC,  // 2.4 x 3.4
		IBM_TESLIN,    // 3.75 x 4.75 is actually 97.2 x 120.2 according to Cardpal schema printed in inch instead of cm so value are 3.825 x 4.730
		MILITARY_TESLIN,   // 3.75 x 7.125 is actually 95.1 x 180.6 according to Cardpal schema printed in inch instead of cm so values are 3.743 x 7.108
		LUGGAGE_TESLIN,    // 3.412 x 3.875 is actually 86.66 x 98.4 according to Cardpal schema printed in inch instead of cm so value are 3.410 x 3.873
		JUMBO_TESLIN,  // 3.75 x 5.5
		MUGBOOK,   // 2.5 x 2
		CR80_8UP,  // 4.625 x 6.2 (note this value may change also as result of Regional settings (in inches that uses a point)
		CR80_6UP,  // 4 x 5.5
		AVERY8254,
		AVERY8253,
		AVERY8250,
		ROLLLABEL125BY225, // 1.25 x 2.25
		ROLLLABEL2BY3, // 2 x 3.5
		ROLLLABEL3BY4, // 3 x 4.125
		ROLLLABEL4BY3, // 4 x 3
		CR80_8UP2, // 3.5 x 4.375
		WRISTBAND, // 2 x 10
		// Kinds the program names; they use the CR80 template.
		None, Opaque, Badge, DualBadge, Visitor, CustomAddress, HardCard, Teslin, Idatz, ImportCard,
		IXC_X10, FOLDED_TAG, MAP_BACK, MAP_FRONT, ICard, PCard, PCardFace, IDCard, IDCardFace, ID_2_0_CARD,
	};
}
