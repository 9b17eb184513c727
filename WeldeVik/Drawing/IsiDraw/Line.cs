using System;
using System.Drawing;
using System.Runtime.Serialization;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// A straight line from Location to Location + Size (the size may be negative), in the border
	/// colour and width. It has two handles, one at each end.
	/// </summary>
	[Serializable()]
	public class Line : Rect
	{
		protected Line(SerializationInfo si, StreamingContext context)
			: base(si, context)
		{
			HandleCount = 2;
		}

		public Line(PointF p1, PointF p2, Color color, int lineWidth)
			: this(p1, new SizeF(p2.X - p1.X, p2.Y - p1.Y), color, lineWidth)
		{
		}

		public Line(PointF p1, SizeF size, Color color, int lineWidth)
			: base(new RectangleF(p1, size), color, lineWidth)
		{
			HandleCount = 2;
		}

		public PointF EndPoint
		{
			get { return new PointF(m_rect.Right, m_rect.Bottom); }
		}

		public override void Paint(object sender, Graphics g)
		{
			if (!Visible) return;
			using (Pen p = new Pen(Color.FromArgb(_bgAlpha, BorderColor), BorderWidth * SINGLE_PEN_WIDTH))
				g.DrawLine(p, Location, EndPoint);
		}

		public override PointF GetHandle(int whichHandle)
		{
			return whichHandle == 2 ? EndPoint : Location;
		}

		public override Cursor GetHandleCursor(int whichHandle)
		{
			return Cursors.Cross;
		}

		/// <summary>
		/// Handle 1 moves the start and handle 2 the end; the other end stays where it was at origin.
		/// </summary>
		public override void MoveHandle(int whichHandle, RectangleF origin, PointF p)
		{
			if (whichHandle == 1)
				m_rect = new RectangleF(p, new SizeF(origin.Right - p.X, origin.Bottom - p.Y));
			else if (whichHandle == 2)
				m_rect.Size = new SizeF(p.X - origin.X, p.Y - origin.Y);
		}

		public override void MoveDeltaSize(SizeF deltaMove, SizeF deltaSize)
		{
			m_rect.Width += deltaSize.Width;
			m_rect.Height += deltaSize.Height;
		}

		/// <summary>
		/// Hit when p lies within half the line width (at least 0.05) of the segment.
		/// </summary>
		public override bool Contains(PointF p, Graphics g)
		{
			float dx = m_rect.Width, dy = m_rect.Height;
			float len2 = dx * dx + dy * dy;
			float t = len2 == 0 ? 0 : Math.Max(0, Math.Min(1, ((p.X - m_rect.X) * dx + (p.Y - m_rect.Y) * dy) / len2));
			float ex = m_rect.X + t * dx - p.X, ey = m_rect.Y + t * dy - p.Y;
			float tol = Math.Max(BorderWidth * SINGLE_PEN_WIDTH / 2, 0.05f);
			return ex * ex + ey * ey <= tol * tol;
		}
	}
}
