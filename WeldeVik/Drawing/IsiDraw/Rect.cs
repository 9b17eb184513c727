/*
 * Implements a rectangle drawing object on top of IsiObject: it holds border, fill, rounding and
 * opacity settings and serializes them after the base class's values. It paints either a plain
 * rectangle in the current page units or a rounded path in pixels. It exposes eight resize handles
 * numbered 1 to 8. DrawHandles records the resolution that HitTest later uses to size each
 * handle's hit box, so handles are expected to be drawn before hits are tested. MoveHandle
 * rebuilds m_rect from the rectangle captured when a drag started. Format, SaveFormat and
 * ApplySavedFormat pass all style settings through one static slot shared by every Rect.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Runtime.Serialization;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	[Serializable()]
	public class Rect : IsiObject
	{
		/// <summary>
		/// Snapshot of every style setting of a Rect, including the base object's format, so Format
		/// can read or replace all of them as one value.
		/// </summary>
		[Serializable()]
		public struct RectFormat
		{
			public IsiObject.IsiFormat BaseFormat;
			public Color  BorderColor;
			public int BorderWidth;
			public Color FillColor;
			public bool Fill;
			public bool Rounded;
			public float RoundRadius;
			/// <summary>
			/// Alpha from 0 to 255 that Paint applies to both the border color and the fill color.
			/// </summary>
			public int BackgroundAlpha;

		}
		/// <summary>
		/// Static, so one slot serves all Rect instances and subclasses; it stays null until
		/// SaveFormat is first called.
		/// </summary>
		internal static RectFormat? SavedRectFormat;

		/// <summary>
		/// Written as "Version"; the deserializing constructor reads the rounding and opacity
		/// entries only when the stored version is at least 1, so any entries added later need a
		/// higher version and a matching guard.
		/// </summary>
		private const int SerializeVersion = 1;

		protected int _bgAlpha = 255;  // for opacity

		/// <summary>
		/// Loop bound for DrawHandles and HitTest; GetHandle only answers 1 through 8 and returns
		/// (0,0) for anything else.
		/// </summary>
		protected int HandleCount = 8;
		protected Pen m_Pen;
		protected Pen m_HandlePen;
		protected SolidBrush m_Brush;	// fill for handles - remains
		
		protected bool _rounded;
		protected float _roundRadius = 0.0625f;   // fraction expressed, 6.25 = .0625

		internal bool _fill;
		internal int _borderwidth;
		internal Color _bordercolor;
		internal Color _fillcolor;

		// Serialize in this order. Should be derived in consistent way
		protected Rect(
			SerializationInfo si, StreamingContext context)
			: base(si, context)
		{
			// Defaults are set before anything is read, so a version 0 stream, which has no
			// rounding or opacity entries, ends up not rounded, with radius 0.0625 and fully
			// opaque; m_Pen is left null and Paint creates it.
			m_Brush = new SolidBrush(Color.White);
			_roundRadius = 0.0625f;
			_bgAlpha = 255;
			HandleCount = 8;
			// The stored version decides whether the three later entries exist in the stream.
			int ver = si.GetInt32("Version");
			_borderwidth = si.GetInt32("BorderWidth");
			_bordercolor = (Color) si.GetValue("BorderColor", typeof(Color));
			_fillcolor = (Color) si.GetValue("FillColor", typeof(Color));
			_fill = si.GetBoolean("Fill");
			if (ver >= 1)
			{
				_rounded = si.GetBoolean("Rounded");
				_roundRadius = si.GetSingle("RoundRadius");
				_bgAlpha = si.GetInt32("opacity");
			}
		}

		/// <summary>
		/// Sets a black pen and width 1; no fill is set, so the fill color stays Color.Empty.
		/// </summary>
		public Rect()
		{
			m_Brush = new SolidBrush(Color.White);
			_roundRadius = 0.0625f;
			_bgAlpha = 255;
			HandleCount = 8;

			m_Pen = new Pen(Color.Black);
			_borderwidth = 1;
		}

		/// <summary>
		/// Leaves m_Pen null and the border color empty; Paint builds the pen on first use from
		/// _bordercolor.
		/// </summary>
		public Rect(RectangleF rect) 
		{
			m_Brush = new SolidBrush(Color.White);
			_roundRadius = 0.0625f;
			_bgAlpha = 255;
			HandleCount = 8;

			m_rect = rect;
			_borderwidth = 1;
		}

		public Rect(RectangleF rect, Color color, int borderWidth) 
		{
			m_Brush = new SolidBrush(Color.White);
			_roundRadius = 0.0625f;
			_bgAlpha = 255;
			HandleCount = 8;

			m_rect = rect;
			BorderColor = color;
			BorderWidth = borderWidth;
		}

		public Rect(RectangleF rect, Color color, 
			int borderWidth, Color FillColor,
			bool Fill) 
		{
			m_Brush = new SolidBrush(Color.White);
			_roundRadius = 0.0625f;
			_bgAlpha = 255;
			HandleCount = 8;

			m_rect = rect;
			BorderColor = color;
			BorderWidth = borderWidth;
			this.FillColor = FillColor;
			this.Fill = Fill;
		}

		
		// Handles serialization for this object type
		// Then serializes base class objects
		public override void GetObjectData(
			SerializationInfo si, StreamingContext context)
		{
			// Base values go first, then the version, then this class's entries; the last three
			// written are the ones a reader takes only when the version is 1 or more.
			base.GetObjectData(si, context);
			si.AddValue("Version", Rect.SerializeVersion);
			si.AddValue("BorderWidth", _borderwidth);
			si.AddValue("BorderColor", _bordercolor, typeof(Color));
			si.AddValue("FillColor", _fillcolor, typeof(Color));
			si.AddValue("Fill", _fill);
			m_Pen = new Pen(_bordercolor);
			// stuff that has been added - retain in order added
			si.AddValue("Rounded", _rounded);
			si.AddValue("RoundRadius", _roundRadius);
			si.AddValue("opacity", _bgAlpha);

		}


		/// <summary>
		/// The getter builds a new struct on each call; the setter passes BaseFormat to the base
		/// class, sets border and fill through the properties and sets rounding and alpha directly.
		/// </summary>
		public RectFormat Format
		{
			get 
			{
				RectFormat rf = new RectFormat();
				rf.BaseFormat = base.Format;
				rf.BorderColor = _bordercolor;
				rf.BorderWidth = _borderwidth;
				rf.Fill = _fill;
				rf.FillColor = _fillcolor;
				rf.Rounded = _rounded;
				rf.RoundRadius = _roundRadius;
				rf.BackgroundAlpha = _bgAlpha;

				return rf;
			}
			set 
			{
				base.Format = value.BaseFormat;
				BorderColor = value.BorderColor;
				BorderWidth = value.BorderWidth;
				Fill = value.Fill;
				FillColor = value.FillColor;
				_rounded = value.Rounded;
				_roundRadius = value.RoundRadius;
				_bgAlpha = value.BackgroundAlpha;
			}
		}

		public override void SaveFormat()
		{
			// Overwrites the shared slot, so the last Rect to save its format is the source for
			// every later ApplySavedFormat.
			Rect.SavedRectFormat = IsiObject.Clone<RectFormat>(this.Format);
		}

		/// <summary>
		/// True if object has saved its current format attributes
		/// </summary>
		public bool HasSavedFormat
		{
			get
			{
				// True once any Rect has saved a format, not necessarily this one.
				return Rect.SavedRectFormat.HasValue;
			}
		}

		public override void ApplySavedFormat()
		{
			// Does nothing until some Rect has called SaveFormat.
			if (Rect.SavedRectFormat.HasValue)
			{
				this.Format = IsiObject.Clone<RectFormat>(Rect.SavedRectFormat.Value);
			}
		}

		public override bool Contains(PointF p, Graphics g)
		{
			// Subclasses and filled rectangles use the base hit test; only an unfilled plain Rect
			// is hit near its outline, so a click in its empty interior misses.
			if (GetType() != typeof(Rect) || Fill)
			{
				return base.Contains(p, g);
			}
			RectangleF rf = new RectangleF(this.Location, this.Size);
			rf = NormalizeRect(rf);

			// Corner, size (carried as a point) and the click point are transformed together so
			// all three end up in the same space.
			PointF [] pf = new PointF[] {
				new PointF(rf.X, rf.Y),
				new PointF(rf.Width, rf.Height),
				p};
			TransformPoints(g, CoordinateSpace.Device,
				CoordinateSpace.World, pf);

			using (GraphicsPath gp = new GraphicsPath())
			{
				// The hit band is at least 10 wide even for thin borders, so a 1-wide border is
				// still easy to click.
				float bw = Math.Max(_borderwidth, 10);
				// When both transformed size values are zero the shape is a point, and the hit
				// area becomes a bw by bw ellipse whose top-left is that point.
				if (pf[1].X != 0.0f || pf[1].Y != 0.0f)
				{
					// A zero side is raised to 1 so the path is not empty; width 0 and height 50
					// gives a 1 by 50 rectangle that is then widened into a band.
					if (pf[1].X == 0.0f) pf[1].X = 1.0f;
					if (pf[1].Y == 0.0f) pf[1].Y = 1.0f;
					gp.AddRectangle(new Rectangle((int)pf[0].X, (int)pf[0].Y, (int)pf[1].X, (int)pf[1].Y)); 
					using (Pen p2 = new Pen(Color.Black, bw))
					{
						// Widen turns the path into the outline of a stroke with this pen, so the
						// hit area is a band around the border and the interior is left out.
						gp.Widen(p2);
					}
				}
				else
				{
					gp.AddEllipse(new RectangleF(pf[0], new SizeF(bw, bw)));
					
				}
				if (gp.IsVisible(pf[2])) return true;
				return false;
			}
		}
		

		/// <summary>
		/// Like the other style properties, the setter only stores the value when it changes and
		/// raises nothing.
		/// </summary>
		public int BorderWidth
        {
			get
			{
				return _borderwidth;
			}
			set
			{
				if (_borderwidth != value)
				{
					_borderwidth = value;
				}
			}
		}

		public Color BorderColor
        {
			get
			{
				return _bordercolor;
			}
			set
			{
				if (_bordercolor != value)
				{
					_bordercolor = value;
				}
			}
		}

		public Color FillColor
        {
			get
			{
				return _fillcolor;
			}
			set
			{
				if (_fillcolor != value)
				{
					_fillcolor = value;
				}
			}
		}

		public bool Fill
		{
			get
			{
				return _fill;
			}
			set
			{
				if (_fill != value)
				{
					_fill = value;
				}
			}
		}


       	public override bool ShowPropertyForm()
		{
			// The dialog is filled from the current settings; values are copied back only on OK,
			// and any other result leaves the object unchanged and returns false.
			ppRect ppRectDlg = new ppRect();
			ppRectDlg.FieldName = m_fieldName;

			ppRectDlg.FillColor = FillColor;
			ppRectDlg.BorderColor = BorderColor;
			ppRectDlg.Fill = Fill;
			ppRectDlg.LineWidth = BorderWidth;
			ppRectDlg.CustomColors = IsiObject.CustomColors;

			ppRectDlg.Rounded = _rounded;
			ppRectDlg.RoundRadius = _roundRadius;
			ppRectDlg.BackgroundAlpha = _bgAlpha;
			// The rounding option is hidden when the object is exactly an Oval.
			ppRectDlg.ShowRounded = !(this.GetType() == typeof(WeldeVik.Drawing.IsiDraw.Oval));

			if (DialogResult.OK == ppRectDlg.ShowDialog())
			{
				FillColor = ppRectDlg.FillColor;
				BorderColor = ppRectDlg.BorderColor;
				Fill = ppRectDlg.Fill;
				BorderWidth = ppRectDlg.LineWidth;
				IsiObject.CustomColors = ppRectDlg.CustomColors;
				_rounded = ppRectDlg.Rounded;
				_roundRadius = ppRectDlg.RoundRadius;
				_bgAlpha = ppRectDlg.BackgroundAlpha;
				return true;
			}
			else
				return false;
		}


		public override void Paint(object sender, Graphics g)
		{
			if (!Visible) return;
			try
			{
				// Only the default constructor creates the pen, so other construction paths rely
				// on this.
				if (null == m_Pen)
				{
					m_Pen = new Pen(_bordercolor);
				}

				// The pen color is set on every paint so opacity and border color changes show;
				// alpha 128 with a red border draws half-transparent red.
				m_Pen.Color = Color.FromArgb(this._bgAlpha, BorderColor);

				using (SolidBrush brFill = new SolidBrush(Color.FromArgb(this._bgAlpha, FillColor)))
				{
					// draw rounded rectangle
					if (_rounded)
					{
						// The rounded branch works in pixel coordinates, unlike the plain branch,
						// which draws m_rect directly.
						Rectangle r = GetPixelRect(g);

						// use roundradius to compute corner radius
						int radius = GetPixelLength(g, _roundRadius);

						// The radius is capped at half of each side; a 40 by 20 pixel rectangle
						// with a computed radius of 15 gets radius 10.
						if (radius > r.Width / 2) radius = r.Width / 2;
						if (radius > r.Height / 2) radius = r.Height / 2;

						// Try to speed up printing
						object gs = BeginPixels(g);
						using (GraphicsPath gp = GetRoundedRectangle(r, radius))
						{
							g.PageUnit = GraphicsUnit.Pixel;
							if (Fill)
								g.FillPath(brFill, gp);

							// In pixel units the border width is used as is, while the plain
							// branch scales it by SINGLE_PEN_WIDTH.
							m_Pen.Width = _borderwidth;
							g.DrawPath(m_Pen, gp);	
						}
						EndPixels(g, gs);
						// end print speed-up
					}
					else // now original rectangles
					{
						// Fill comes first so the border is drawn over the fill's edge.
						if (Fill)
							g.FillRectangle(brFill,
								m_rect.X,
								m_rect.Y,
								m_rect.Width,
								m_rect.Height
								);

						m_Pen.Width = _borderwidth*SINGLE_PEN_WIDTH;
						g.DrawRectangle(
							m_Pen,
							m_rect.X,
							m_rect.Y,
							m_rect.Width,
							m_rect.Height
							);
					}
				}
			}
			catch (Exception ex)
			{
				// Exceptions raised while painting are passed to HandleException instead of
				// leaving Paint.
				HandleException(ex, "Error in Rectangle format");
			}

		}
		// Return one of the 8 handles

		public override PointF GetHandle(int whichHandle)
		{
			// Handles go clockwise from the upper left, with the corners odd and the edge
			// midpoints even; with Location (10,20) and Size (40,30), handle 4 is at (50,35).
			switch (whichHandle)
			{
				case 1:		// UL
					return new PointF(Location.X, Location.Y);
				case 2:		// U-
					return new PointF(Location.X + Size.Width/2, Location.Y);
				case 3:		// UR
					return new PointF(Location.X + Size.Width, Location.Y);
				case 4:		// R-
					return new PointF(Location.X + Size.Width, Location.Y + Size.Height/2);
				case 5:		// LR
					return new PointF(Location.X + Size.Width, Location.Y + Size.Height);
				case 6:		// L-
					return new PointF(Location.X + Size.Width/2, Location.Y + Size.Height);
				case 7:		// LL
					return new PointF(Location.X, Location.Y + Size.Height);
				case 8:		// -L
					return new PointF(Location.X, Location.Y + Size.Height/2);
			}
			// maintain above, this should never be reached
			return new PointF(0,0);
		}

		/// <summary>
		/// Handles on opposite sides share a cursor, for example 1 and 5 both use the NW-SE arrow.
		/// </summary>
		public override Cursor GetHandleCursor(int whichHandle)
		{
			switch (whichHandle)
			{
				case 1:
				case 5:
					return Cursors.SizeNWSE;
				case 2:
				case 6:
					return Cursors.SizeNS;
				case 3:
				case 7:
					return Cursors.SizeNESW;
				case 4:
				case 8:
					return Cursors.SizeWE;
				default:
					return Cursors.Default;
			}
		}
		
		#region
		// expand to take care of round rect selection
		public override void DrawHandles(object sender, Graphics g)
		{
			// Handle numbers run 1..HandleCount, which must stay equal to the 8 cases in GetHandle.
			for (int i = 1; i <= HandleCount; i++)
			{
				// Each handle point is transformed and given a 4-unit margin on each side, so the
				// box is 8 by 8, filled white and outlined after PageUnit is switched to Display.
				PointF p = GetHandle(i);
				// Monitor resolution
				PointF [] pf = new PointF[]
				{p};
				TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.Page, pf);
				RectangleF rc = new RectangleF(pf[0], new Size(0,0));
				// Move Rect by half
				rc.Inflate(4,4);
				if (null == m_Brush)
				{
					m_Brush = new SolidBrush(Color.White);
				}

				object gs = BeginPixels(g);
				g.PageUnit = GraphicsUnit.Display;
				g.FillRectangle(m_Brush, rc);
				if (null == m_HandlePen)
				{
					m_HandlePen = new Pen(Color.Black, SINGLE_PEN_WIDTH);
				}
				g.DrawRectangle(m_HandlePen, rc.X, rc.Y, rc.Width, rc.Height);
				// back to defaults
				EndPixels(g, gs);
			}
		
			// for calculating hit region
			dpiX = g.DpiX;
			dpiY = g.DpiY;
		}
		#endregion
		

		/// <summary>
		/// Set only by DrawHandles; HitTest divides by them to size its hit boxes.
		/// </summary>
		protected float dpiX, dpiY;	// resolution the handles were last drawn at
		
		/// <summary>
		/// Returns the first handle whose box holds p, or 0 for none; at 96 dpi each box reaches
		/// 4/96, about 0.042, on each side, and on a very small rectangle the lower-numbered handle
		/// wins where boxes overlap.
		/// </summary>
		public override int HitTest(PointF p)
        {
		
			// adjust hit test for resolution
			
			for (int i = 1; i <= HandleCount; i++)
			{
				PointF p1 = GetHandle(i);
				RectangleF r = new RectangleF(p1, new Size(0,0));
				// GetResolutionCapabilities adjustment;
				r.Inflate(4.0f/dpiX, 4.0f/dpiY);
				if (r.Contains(p))
				{
					return i;
				}
			}
			return 0;
		}
	
		
		/// <summary>
		/// Moves the specified handle (starts at 1) to point p
		/// </summary>
		public override void  MoveHandle(int whichHandle, RectangleF origin, PointF p)
        {

			// origin is the rectangle when the drag began; the edge facing the dragged handle
			// stays at its origin position, and dragging past it collapses that size to zero
			// instead of flipping the rectangle.
			switch (whichHandle)
			{
                case 1:   // UL
                    // With origin X 10 and width 40 (right edge 50), p.X 20 gives X 20 and width
                    // 30, while p.X 60 gives X 50 and width 0.
                    if (p.X < origin.X + origin.Width)
                    {
                        m_rect.X = p.X;
                        m_rect.Width = origin.Width + origin.Left - p.X;
                    }
                    else
                    {
                        m_rect.X = origin.X + origin.Width;
                        m_rect.Width = 0;
                    }

				
                    if (p.Y < origin.Y + origin.Height)
                    {
                        m_rect.Y = p.Y;
                        m_rect.Height = origin.Height + origin.Top - p.Y;
                    }
                    else
                    {
                        m_rect.Y = origin.Y + origin.Height;
                        m_rect.Height = 0;
                    }
				
                    break;
                    
                    
                case 2:	// UP
                    if (p.Y < origin.Y + origin.Height)
                    {
                        m_rect.Y = p.Y;
                        m_rect.Height = origin.Height + origin.Top - p.Y;
                    }
                    else
                    {
                        m_rect.Y = origin.Y + origin.Height;
                        m_rect.Height = 0;
                    }
                    break;
                    
                case 3:	// UR
			
                    // Right-side handles leave m_rect.X alone and measure width from origin.X;
                    // origin X 10 and p.X 35 gives width 25, and p.X 5 gives width 0.
                    if (p.X > origin.X)
                    {
                        m_rect.Width = p.X - origin.X;
                    }
                    else
                    {
                        m_rect.Width = 0;
                    }
				
                    if (p.Y < origin.Y + origin.Height)
                    {
                        m_rect.Y = p.Y;
                        m_rect.Height = origin.Height + origin.Top - p.Y;
                    }
                    else
                    {
                        m_rect.Y = origin.Y + origin.Height;
                        m_rect.Height = 0;
                    }
				
                    break;

                case 4: // RT
                    if (p.X > origin.X)
                    {
                        m_rect.Width = p.X - origin.X;
                    }
                    else
                    {
                        m_rect.Width = 0;
                    }
				
                    break;
                    
                case 5:	// LR
                    if (p.X > origin.X)
                    {
                        m_rect.Width = p.X - origin.X;
                    }
                    else
                    {
                        m_rect.Width = 0;
                    }
				
                    // The bottom edge follows the point while the top stays at origin.Y; origin Y
                    // 20 and p.Y 70 gives height 50.
                    if (p.Y > origin.Y)
                    {
                        m_rect.Height = p.Y - origin.Y;
                    }
                    else
                    {
                        m_rect.Height = 0;
                    }
				
                    break;
                    
                case 6: // BT
                    if (p.Y > origin.Y)
                    {
                        m_rect.Height = p.Y - origin.Y;
                    }
                    else
                    {
                        m_rect.Height = 0;
                    }
				
                    break;
                    
                case 7: // BL
                    if (p.X < origin.X + origin.Width)
                    {
                        m_rect.X = p.X;
                        m_rect.Width = origin.Width + origin.Left - p.X;
                    }
                    else
                    {
                        m_rect.X = origin.X + origin.Width;
                        m_rect.Width = 0;
                    }
					
                    if (p.Y > origin.Y)
                    {
                        m_rect.Height = p.Y - origin.Y;
                    }
                    else
                    {
                        m_rect.Height = 0;
                    }
				
                    break;
                    
                case 8: // LT
                    // Only the left edge moves; the top and height are left as they are.
                    if (p.X < origin.X + origin.Width)
                    {
                        m_rect.X = p.X;
                        m_rect.Width = origin.Width + origin.Left - p.X;
                    }
                    else
                    {
                        m_rect.X = origin.X + origin.Width;
                        m_rect.Width = 0;
                    }
				
                    break;

			}
		}
	}
}
