using System;
using System.Drawing;
using System.Drawing.Printing;

namespace WeldeVik.Controls
{
	/// <summary>
	/// Card and page sizes in inches, page margins, the grid of cards on a sheet and the page
	/// settings of one card type. A new template is a single CR80 card. Saved with the layout;
	/// the page settings are kept as printer name, orientation and margins, because the
	/// PageSettings object itself does not serialize everywhere.
	/// </summary>
	[Serializable]
	public class CardTemplate
	{
		public RectangleF m_cardSize = new RectangleF(0, 0, 3.370F, 2.125F);
		public RectangleF m_pageSize = new RectangleF(0, 0, 2.125F, 3.370F);
		public string m_description = "";
		public float m_marginLeft, m_marginTop, m_marginRight, m_marginBottom;
		public float m_marginShiftLeft, m_marginShiftTop;
		public int m_columnCount = 1, m_rowCount = 1;
		public float m_columnSpacing, m_rowSpacing;
		public bool m_flipOrientation, m_singleSided;

		string m_printerName;
		bool m_landscape;
		int[] m_margins;
		[NonSerialized]
		PageSettings m_ps;

		public SizeF CardSize
		{
			get { return m_cardSize.Size; }
		}

		public SizeF Size { get { return m_cardSize.Size; } }
		public RectangleF Bounds { get { return m_cardSize; } }
		public bool IsEmpty { get { return m_cardSize.IsEmpty; } }
		public float PaperWidth { get { return m_pageSize.Width; } }
		public float PaperHeight { get { return m_pageSize.Height; } }
		public int Columns { get { return m_columnCount; } set { m_columnCount = value; } }
		public int Rows { get { return m_rowCount; } set { m_rowCount = value; } }
		public int CardsAcross { get { return Columns; } set { Columns = value; } }
		public int CardsDown { get { return Rows; } set { Rows = value; } }
		public int BeansWide { get { return Columns; } set { Columns = value; } }
		public int BeansTall { get { return Rows; } set { Rows = value; } }
		/// <summary>One cell of the sheet grid (the card); margins are the page's, crop margins the spacing between cards.</summary>
		public SizeF PaperSize { get { return CardSize; } }
		public Edges PaperMargins { get { return new Edges(m_marginLeft, m_marginTop, m_marginRight, m_marginBottom); } }
		public Edges PaperCropMargins { get { return new Edges(m_columnSpacing, m_rowSpacing, m_columnSpacing, m_rowSpacing); } }

		public struct Edges
		{
			public float Left, Top, Right, Bottom;
			public Edges(float left, float top, float right, float bottom) { Left = left; Top = top; Right = right; Bottom = bottom; }
		}

		public PageSettings PageSettings
		{
			get
			{
				if (m_ps == null)
				{
					m_ps = new PageSettings();
					if (!string.IsNullOrEmpty(m_printerName)) m_ps.PrinterSettings.PrinterName = m_printerName;
					m_ps.Landscape = m_landscape;
					if (m_margins != null) m_ps.Margins = new Margins(m_margins[0], m_margins[1], m_margins[2], m_margins[3]);
				}
				return m_ps;
			}
			set
			{
				m_ps = value;
				if (value == null) return;
				m_printerName = value.PrinterSettings.PrinterName;
				m_landscape = value.Landscape;
				m_margins = new int[] { value.Margins.Left, value.Margins.Right, value.Margins.Top, value.Margins.Bottom };
			}
		}
	}
}
