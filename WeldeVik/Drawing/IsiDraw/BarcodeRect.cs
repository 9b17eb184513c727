using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.Serialization;
using ZXing;
using ZXing.Common;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Draws its text as a Code 39 barcode (bars from ZXing.Net), with the text as a caption below
	/// the bars, or as the text alone.
	/// </summary>
	[Serializable()]
	public class BarcodeRect : TextRect
	{
		protected bool m_showCaption;
		protected bool m_showTextOnly;

		protected BarcodeRect(SerializationInfo si, StreamingContext context)
			: base(si, context)
		{
			m_showCaption = si.GetBoolean("ShowCaption");
			m_showTextOnly = si.GetBoolean("ShowTextOnly");
		}

		public BarcodeRect(RectangleF rect, string text)
			: base(rect, text, new Font("Arial", 8), false)
		{
			m_alignment = StringAlignment.Center;
		}

		public override void GetObjectData(SerializationInfo si, StreamingContext context)
		{
			base.GetObjectData(si, context);
			si.AddValue("ShowCaption", m_showCaption);
			si.AddValue("ShowTextOnly", m_showTextOnly);
		}

		public bool ShowCaption
		{
			get { return m_showCaption; }
			set { m_showCaption = value; }
		}

		public bool ShowTextOnly
		{
			get { return m_showTextOnly; }
			set { m_showTextOnly = value; }
		}

		/// <summary>
		/// The bar pattern of the text, one entry per module (true = black); null if the text
		/// cannot be encoded.
		/// </summary>
		public bool[] GetModules()
		{
			try
			{
				Dictionary<EncodeHintType, object> hints = new Dictionary<EncodeHintType, object>();
				hints[EncodeHintType.MARGIN] = 0;
				BitMatrix m = new MultiFormatWriter().encode(m_text.ToUpperInvariant(), BarcodeFormat.CODE_39, 0, 1, hints);
				bool[] bars = new bool[m.Width];
				for (int x = 0; x < m.Width; x++) bars[x] = m[x, 0];
				return bars;
			}
			catch (Exception)
			{
				return null;
			}
		}

		public override void Paint(object sender, Graphics g)
		{
			if (!Visible) return;
			bool[] bars = m_showTextOnly ? null : GetModules();
			if (bars == null)
			{
				base.Paint(sender, g);
				return;
			}
			RectangleF r = NormalizeRect(m_rect);
			RectangleF barArea = r;
			if (m_showCaption)
			{
				barArea.Height = r.Height * 0.7f;
				PaintText(g, m_text, new RectangleF(r.X, barArea.Bottom, r.Width, r.Height - barArea.Height));
			}
			float w = barArea.Width / bars.Length;
			using (SolidBrush b = new SolidBrush(m_textColor))
			{
				for (int x = 0; x < bars.Length; x++)
				{
					if (bars[x]) g.FillRectangle(b, barArea.X + x * w, barArea.Y, w, barArea.Height);
				}
			}
		}
	}
}
