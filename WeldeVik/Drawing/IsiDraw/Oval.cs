using System;
using System.Drawing;
using System.Runtime.Serialization;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// An ellipse filling its rectangle, outlined in the border colour and optionally filled.
	/// </summary>
	[Serializable()]
	public class Oval : Rect
	{
		protected Oval(SerializationInfo si, StreamingContext context)
			: base(si, context)
		{
		}

		public Oval(RectangleF rect, Color color, int lineWidth, bool filled)
			: base(rect, color, lineWidth, color, filled)
		{
		}

		public override void Paint(object sender, Graphics g)
		{
			if (!Visible) return;
			RectangleF r = NormalizeRect(m_rect);
			if (Fill)
				using (SolidBrush b = new SolidBrush(Color.FromArgb(_bgAlpha, FillColor)))
					g.FillEllipse(b, r);
			using (Pen p = new Pen(Color.FromArgb(_bgAlpha, BorderColor), BorderWidth * SINGLE_PEN_WIDTH))
				g.DrawEllipse(p, r);
		}

		public override bool Contains(PointF p, Graphics g)
		{
			RectangleF r = NormalizeRect(m_rect);
			if (r.Width <= 0 || r.Height <= 0) return false;
			float x = (p.X - r.X - r.Width / 2) / (r.Width / 2), y = (p.Y - r.Y - r.Height / 2) / (r.Height / 2);
			return x * x + y * y <= 1;
		}
	}
}
