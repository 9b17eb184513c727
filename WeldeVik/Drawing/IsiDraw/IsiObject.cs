using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Base of every card element: its rectangle in card units, the field it is bound to and its
	/// visibility. Saved with the layout; subclasses add their keys after these.
	/// </summary>
	[Serializable()]
	public abstract class IsiObject : ISerializable, IDisposable
	{
		[Serializable()]
		public struct IsiFormat
		{
			public bool Visible;
		}

		/// <summary>
		/// One unit of border width in card units (inches).
		/// </summary>
		public const float SINGLE_PEN_WIDTH = 0.01f;
		public static int[] CustomColors = new int[16];
		public static bool TraceVerbose;
		internal static IsiFormat? SavedFormat;

		protected RectangleF m_rect;
		protected string m_fieldName = "";
		protected bool m_visible = true;

		protected IsiObject()
		{
		}

		protected IsiObject(SerializationInfo si, StreamingContext context)
		{
			m_rect = (RectangleF)si.GetValue("Rect", typeof(RectangleF));
			m_fieldName = si.GetString("FieldName");
			m_visible = si.GetBoolean("Visible");
		}

		public virtual void GetObjectData(SerializationInfo si, StreamingContext context)
		{
			si.AddValue("Rect", m_rect, typeof(RectangleF));
			si.AddValue("FieldName", m_fieldName);
			si.AddValue("Visible", m_visible);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
		}

		public PointF Location
		{
			get { return m_rect.Location; }
			set { m_rect.Location = value; }
		}

		public SizeF Size
		{
			get { return m_rect.Size; }
			set { m_rect.Size = value; }
		}

		public string FieldName
		{
			get { return m_fieldName; }
			set { m_fieldName = value ?? ""; }
		}

		public string ElementName
		{
			get { return FieldName; }
			set { FieldName = value; }
		}

		public string ColumnName
		{
			get { return FieldName; }
			set { FieldName = value; }
		}

		public string Name { get { return FieldName; } set { FieldName = value; } }
		public string ObjectName { get { return FieldName; } set { FieldName = value; } }

		public void BindField(string fieldName)
		{
			FieldName = fieldName;
		}

		public bool Visible
		{
			get { return m_visible; }
			set { m_visible = value; }
		}

		public IsiFormat Format
		{
			get { IsiFormat f = new IsiFormat(); f.Visible = m_visible; return f; }
			set { m_visible = value.Visible; }
		}

		public virtual void SaveFormat()
		{
			SavedFormat = Format;
		}

		public bool HasSavedFormat
		{
			get { return SavedFormat.HasValue; }
		}

		public virtual void ApplySavedFormat()
		{
			if (SavedFormat.HasValue) Format = SavedFormat.Value;
		}

		public abstract void Paint(object sender, Graphics g);
		public abstract void DrawHandles(object sender, Graphics g);
		public abstract PointF GetHandle(int whichHandle);
		public abstract Cursor GetHandleCursor(int whichHandle);
		public abstract int HitTest(PointF p);
		public abstract void MoveHandle(int whichHandle, RectangleF origin, PointF p);
		public abstract bool ShowPropertyForm();

		/// <summary>
		/// True when p (card units) lies inside the element's rectangle.
		/// </summary>
		public virtual bool Contains(PointF p, Graphics g)
		{
			return NormalizeRect(m_rect).Contains(p);
		}

		public virtual void MoveDelta(SizeF delta)
		{
			m_rect.X += delta.Width;
			m_rect.Y += delta.Height;
		}

		/// <summary>
		/// Moves by deltaMove and grows each side by deltaSize; a change that would leave no width
		/// or height is ignored.
		/// </summary>
		public virtual void MoveDeltaSize(SizeF deltaMove, SizeF deltaSize)
		{
			if ((deltaSize.Width * 2 + m_rect.Width) <= 0 || (deltaSize.Height * 2 + m_rect.Height) <= 0)
				return;
			m_rect.X += deltaMove.Width;
			m_rect.Y += deltaMove.Height;
			m_rect.Inflate(deltaSize);
		}

		public virtual void BeginMove() { }
		public virtual void EndMove() { }
		public virtual void BeginResize() { }
		public virtual void EndResize() { }

		/// <summary>
		/// The element's rectangle in device pixels.
		/// </summary>
		protected Rectangle GetPixelRect(Graphics g)
		{
			PointF[] pf = new PointF[] { m_rect.Location, new PointF(m_rect.Right, m_rect.Bottom) };
			TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.World, pf);
			return Rectangle.Round(NormalizeRect(RectangleF.FromLTRB(pf[0].X, pf[0].Y, pf[1].X, pf[1].Y)));
		}

		protected int GetPixelLength(Graphics g, float length)
		{
			PointF[] pf = new PointF[] { new PointF(0, 0), new PointF(length, 0) };
			TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.World, pf);
			return (int)Math.Round(Math.Abs(pf[1].X - pf[0].X));
		}

		internal static readonly bool OnMono = Type.GetType("Mono.Runtime") != null;

		/// <summary>
		/// Graphics.TransformPoints. Under Mono, whose libgdiplus leaves the points unchanged, it is
		/// worked out the way libgdiplus draws: page unit and world transform, no page scale (but for
		/// pixel units, where the card's hit tests set it), and a
		/// page point placed from its world point (its containers do not carry the parent transform).
		/// </summary>
		public static void TransformPoints(Graphics g, CoordinateSpace dest, CoordinateSpace src, PointF[] pts)
		{
			if (!OnMono)
			{
				g.TransformPoints(dest, src, pts);
				return;
			}
			using (Matrix m = ToDevice(g, src), d = ToDevice(g, dest))
			{
				d.Invert();
				m.Multiply(d, MatrixOrder.Append);
				m.TransformPoints(pts);
			}
		}

		static Matrix ToDevice(Graphics g, CoordinateSpace space)
		{
			Matrix m = space == CoordinateSpace.Device ? new Matrix() : g.Transform;
			float u = 0;
			switch (g.PageUnit)
			{
				case GraphicsUnit.Inch: u = 1; break;
				case GraphicsUnit.Millimeter: u = 1 / 25.4f; break;
				case GraphicsUnit.Point: u = 1 / 72f; break;
				case GraphicsUnit.Document: u = 1 / 300f; break;
			}
			if (space != CoordinateSpace.Device && u != 0) m.Scale(u * g.DpiX, u * g.DpiY, MatrixOrder.Append);
			else if (space != CoordinateSpace.Device && g.PageUnit == GraphicsUnit.Pixel) m.Scale(g.PageScale, g.PageScale, MatrixOrder.Append);
			return m;
		}

		/// <summary>
		/// Graphics.BeginContainer, for drawing in device units. Under Mono a container keeps the
		/// card's scale (even through ResetTransform), so the state is saved and the transform reset
		/// instead; the clip stays where it was on the device.
		/// </summary>
		protected static object BeginPixels(Graphics g)
		{
			if (!OnMono) return g.BeginContainer();
			GraphicsState s = g.Save();
			g.ResetTransform();
			return s;
		}

		protected static void EndPixels(Graphics g, object state)
		{
			if (OnMono) g.Restore((GraphicsState)state);
			else g.EndContainer((GraphicsContainer)state);
		}

		/// <summary>
		/// Runs draw in device pixels.
		/// </summary>
		static void InPixels(Graphics g, Action draw)
		{
			object c = BeginPixels(g);
			g.PageUnit = GraphicsUnit.Pixel;
			g.PageScale = 1;
			try { draw(); }
			finally { EndPixels(g, c); }
		}

		/// <summary>
		/// Graphics.DrawString; under Mono drawn in device pixels, as libgdiplus misplaces text laid
		/// out in page units.
		/// </summary>
		public static void DrawString(Graphics g, string s, Font f, Brush b, RectangleF r, StringFormat sf)
		{
			if (!OnMono)
			{
				g.DrawString(s, f, b, r, sf);
				return;
			}
			PointF[] p = new PointF[] { r.Location, new PointF(r.Right, r.Bottom) };
			TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.World, p);
			float px;
			using (Matrix m = g.Transform) px = f.SizeInPoints / 72f * g.DpiY * Math.Abs(m.Elements[3]);
			InPixels(g, delegate
			{
				using (Font pf = new Font(f.FontFamily, Math.Max(1, px), f.Style, GraphicsUnit.Pixel))
					g.DrawString(s, pf, b, RectangleF.FromLTRB(p[0].X, p[0].Y, p[1].X, p[1].Y), sf);
			});
		}

		/// <summary>
		/// Graphics.DrawImage onto a parallelogram; under Mono drawn onto the device rectangle, as
		/// libgdiplus ignores the page unit there.
		/// </summary>
		public static void DrawImage(Graphics g, Image im, PointF[] dest, RectangleF src, ImageAttributes ia)
		{
			if (!OnMono)
			{
				g.DrawImage(im, dest, src, GraphicsUnit.Pixel, ia);
				return;
			}
			PointF[] p = (PointF[])dest.Clone();
			TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.World, p);
			InPixels(g, delegate
			{
				g.DrawImage(im, Rectangle.Round(RectangleF.FromLTRB(p[0].X, p[0].Y, p[1].X, p[2].Y)), src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel, ia);
			});
		}

		public static GraphicsPath GetRoundedRectangle(RectangleF r, float radius)
		{
			GraphicsPath gp = new GraphicsPath();
			float d = radius * 2;
			if (d <= 0 || r.Width <= 0 || r.Height <= 0)
			{
				gp.AddRectangle(r);
				return gp;
			}
			gp.AddArc(r.X, r.Y, d, d, 180, 90);
			gp.AddArc(r.Right - d, r.Y, d, d, 270, 90);
			gp.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90);
			gp.AddArc(r.X, r.Bottom - d, d, d, 90, 90);
			gp.CloseFigure();
			return gp;
		}

		/// <summary>
		/// Turns a rectangle with a negative width or height into the same area with positive ones.
		/// </summary>
		public static RectangleF NormalizeRect(RectangleF r)
		{
			if (r.Width < 0) { r.X += r.Width; r.Width = -r.Width; }
			if (r.Height < 0) { r.Y += r.Height; r.Height = -r.Height; }
			return r;
		}

		public static void HandleException(Exception ex, string title)
		{
			WeldeVik.Controls.CardCtl.HandleException(ex, title);
		}

		/// <summary>
		/// Deep copy through the binary formatter.
		/// </summary>
		public static T Clone<T>(T obj)
		{
			using (MemoryStream ms = new MemoryStream())
			{
				BinaryFormatter bf = new BinaryFormatter();
				bf.Serialize(ms, obj);
				ms.Position = 0;
				return (T)bf.Deserialize(ms);
			}
		}
	}
}
