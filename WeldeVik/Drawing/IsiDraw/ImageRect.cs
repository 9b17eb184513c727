/*
 * Implements a drawing object that shows an image file from the card data folder inside its
 * rectangle, with an optional border, a crop region, a crop shape (rectangle, ellipse or rounded
 * rectangle) and a transparency level. Assigning a file name loads the file's bytes into a
 * MemoryStream that backs m_im, and DisposeImage releases both together. Paint fits either the
 * whole image or the m_crop region into m_rect while keeping its aspect ratio, clips to the crop
 * shape, and draws through mIa, an ImageAttributes that GetParallelogram builds lazily from
 * m_transparency. The crop methods (handles, hit tests, moves, mask) and the
 * SaveCroppedImageToFile overloads all work on m_crop, which is used as the source rectangle in
 * image pixels. Format packs the settings into ImageRectFormat, and one static saved copy lets
 * formatting taken from one ImageRect be applied to another.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.Serialization;
using System.IO;
using System.Windows.Forms;
using WeldeVik.Drawing.VelvovoDraw;

namespace WeldeVik.Drawing.IsiDraw
{
	[Serializable()]
	public class ImageRect : Rect
	{
		/// <summary>
		/// Device DPI recorded by the last DrawHandles call; HitTest divides by these to size its
		/// hit boxes to match the drawn handles.
		/// </summary>
		private float dpix, dpiy;
		/// <summary>
		/// Handles are numbered 1 to 8 clockwise from the top-left corner, with the even numbers on
		/// edge midpoints (see GetCropHandle); while an image is loaded the even ones are skipped,
		/// so only the four corners are drawn and hit.
		/// </summary>
		private int m_handleCount;
		private const int SerializeVersion = 0;
		
		/// <summary>
		/// Corner radius for the rounded-rectangle shape; Paint uses it as it stands in page units,
		/// while PaintCropMask scales it by the crop-to-object width ratio.
		/// </summary>
		internal float	m_croppingRoundedRadius = 0.25f;

		// member variables
		internal float[][] colorMatrixElements = { new float[] {1, 0, 0, 0, 0},
					                               new float[] {0, 1, 0, 0, 0},
					                               new float[] {0, 0, 1, 0, 0},
					                               new float[] {0, 0, 0, 1, 0},
					                               new float[] {0, 0, 0, 0, 1}};
		/// <summary>
		/// Transparency last baked into mIa. The starting value of 2 differs from the default
		/// transparency of 1, so the first GetParallelogram call builds the matrix.
		/// </summary>
		internal float mCurrentTransparency = 2;
		/// <summary>
		/// Null until GetParallelogram first builds it; Paint and both save methods skip drawing
		/// the image while it is null.
		/// </summary>
		internal ImageAttributes mIa;
		internal CropMode m_croppingMode = CropMode.Rectangle;
		internal string m_strFilename = "";
		internal Image m_im = null;
		/// <summary>
		/// Static, so one saved format is shared by every ImageRect; null until SaveFormat runs.
		/// </summary>
		internal static ImageRectFormat? mSavedImgFormat = null;
		/// <summary>
		/// Holds the file bytes behind m_im; GDI+ requires the source stream to stay open for as
		/// long as an Image created from it is used, so it lives and dies with m_im.
		/// </summary>
		internal MemoryStream memstream = null;
		/// <summary>
		/// An empty rectangle means no cropping, and the whole image is shown and saved.
		/// </summary>
		internal RectangleF m_crop = new RectangleF(0, 0, 0 ,0);
		internal bool mShowBorder = false;
		/// <summary>
		/// Alpha multiplier placed in the colour matrix: 1 draws fully opaque, 0.5 half
		/// transparent, 0 invisible.
		/// </summary>
		internal float m_transparency = 1.0f;

		#region Construction, Initialisation, Destruction

		/// <summary>
		/// Deserialization does not run the other constructors, so the handle count is set here by
		/// hand. SerializationInfo getters throw when a name is absent, which is why each optional
		/// entry sits in its own try block with a default in the catch; data without those entries
		/// still loads, while Filename and ShowBorder are required.
		/// </summary>
		protected ImageRect(SerializationInfo si, StreamingContext context) : 
			base(si, context)
		{
			m_handleCount = 8;
			int itmp;
			itmp = si.GetInt32("Version");
			//Load the members
			m_strFilename = si.GetString("Filename");
			try 
			{
				if(m_strFilename != "")
					this.ImageFilename = m_strFilename;
			}
			catch(Exception ex)
			{
				// The name is cleared so later painting does not keep trying the same failing
				// file.
				IsiObject.HandleException(ex,"The image file " + m_strFilename + " could not be loaded.");
				m_strFilename = "";
			}

			try 
			{
				// GetValue with an explicit type returns a boxed RectangleF that must be unboxed
				// with a cast.
				m_crop = (RectangleF)si.GetValue("CropRectangle",typeof(RectangleF));
			} 
			catch(Exception)
			{
				m_crop = new RectangleF(0, 0, 0, 0);
			}

			mShowBorder = si.GetBoolean("ShowBorder");
			try 
			{
				m_croppingMode = (CropMode)si.GetInt32("CroppingMode");
			}
			catch(Exception)
			{
				m_croppingMode = CropMode.Rectangle;
			}

			try 
			{
				m_croppingRoundedRadius = si.GetSingle("CropRadius");
			}
			catch(Exception)
			{
				m_croppingMode = CropMode.Rectangle;
			}

			try 
			{
				m_transparency = si.GetSingle("Transparency");
			}
			catch(Exception)
			{
				m_transparency = 1f;
			}
		}

		/// <summary>
		/// Resets the same defaults as the field initialisers. The colour matrix becomes five null
		/// rows, which GetParallelogram fills on its first call because mCurrentTransparency (2)
		/// differs from m_transparency (1).
		/// </summary>
		public ImageRect() 
		{
			m_strFilename = "";
			m_transparency = 1f;
			m_crop = new RectangleF(0, 0, 0 ,0);
			m_croppingMode = CropMode.Rectangle;
			m_croppingRoundedRadius = 0.25f;
			m_handleCount = 8;
			mCurrentTransparency = 2;
			colorMatrixElements = new float[5][]; 
		}

		/// <summary>
		/// m_rect is set before ImageFilename, whose setter loads the file or, when it is missing,
		/// clears the name and shows a message box.
		/// </summary>
		public ImageRect(RectangleF rect, string filename)
		{
			m_strFilename = "";
			m_transparency = 1f;
			m_crop = new RectangleF(0, 0, 0 ,0);
			m_croppingMode = CropMode.Rectangle;
			m_croppingRoundedRadius = 0.25f;
			m_handleCount = 8;
			mCurrentTransparency = 2;
			colorMatrixElements = new float[5][]; 
			m_rect = rect;
			ImageFilename = filename;
		}

		public ImageRect(RectangleF rect, string filename, bool showBorder)
		{
			m_strFilename = "";
			m_transparency = 1f;
			m_crop = new RectangleF(0, 0, 0 ,0);
			m_croppingMode = CropMode.Rectangle;
			m_croppingRoundedRadius = 0.25f;
			m_handleCount = 8;
			mCurrentTransparency = 2;
			colorMatrixElements = new float[5][]; 
			m_rect = rect;
			ImageFilename = filename;
			mShowBorder = showBorder;
		}

		/// <summary>
		/// Each key written here is read back by the serialization constructor. Only the file name
		/// is stored, not the image bytes, so the file must still exist in the data folder when the
		/// object is loaded again.
		/// </summary>
		public override void GetObjectData(SerializationInfo si, StreamingContext context)
		{
			// Serialize the parent's data.
			base.GetObjectData(si, context);

			//Add the member items.
			si.AddValue("ImageVersion", SerializeVersion);
			si.AddValue("Filename", m_strFilename);
			si.AddValue("ShowBorder", mShowBorder);
			si.AddValue("CropRectangle", m_crop, typeof(RectangleF));
			si.AddValue("CroppingMode", (int)m_croppingMode);
			si.AddValue("CropRadius", m_croppingRoundedRadius);
			si.AddValue("Transparency", m_transparency);
		}
		
		protected override void Dispose( bool disposing )
		{
			// Managed cleanup releases the image and its backing stream before the base class
			// cleans up.
			if ( disposing )
			{
				DisposeImage();
			}
			base.Dispose (disposing);
		}

		~ImageRect()
		{
			DisposeImage();
		}

		#endregion

		#region Formatting
		public ImageRectFormat Format
		{
			get
			{
				// Builds a snapshot of the base format plus this class's settings; BorderWidth
				// comes from the base class.
				ImageRectFormat format = new ImageRectFormat();
				format.BaseFormat =  base.Format;
				format.ShowBorder = mShowBorder;
				format.CroppingMode = m_croppingMode;
				format.CropRadius = m_croppingRoundedRadius;
				format.BorderWidth = BorderWidth;
				format.Transparency = m_transparency;
				return format;
			}
			set
			{
				// Values are applied through the property setters, so any checks they add also run
				// here.
				base.Format = value.BaseFormat;
				this.ShowBorder = value.ShowBorder;
				this.CroppingMode = value.CroppingMode;
				this.CropRadius = value.CropRadius;
				this.BorderWidth = value.BorderWidth;
				this.Transparency = value.Transparency;
			}
		}

		public override void SaveFormat()
		{
			// Stored in the static field, so ApplySavedFormat on any ImageRect can later apply it.
			mSavedImgFormat = IsiObject.Clone(this.Format);
		}

		public bool HasSavedFormat
		{
			get
			{
				return mSavedImgFormat != null;
			}
		}

		public override void ApplySavedFormat()
		{
			// Does nothing when no format has been saved yet.
			if (mSavedImgFormat != null)
				this.Format = IsiObject.Clone((ImageRectFormat)mSavedImgFormat);
		}

		[Serializable()]
		public struct ImageRectFormat
		{
			public Rect.RectFormat BaseFormat;
			public bool ShowBorder;
			public CropMode CroppingMode;
			public float CropRadius;
			public int BorderWidth;
			public float Transparency;
		}
		#endregion

		#region Image
		public Image image
		{
			get
			{
				return m_im;
			}
		}
		/// <summary>
		/// The image is disposed before the stream it reads from, and both fields are nulled so a
		/// second call does nothing. It then forces a full collection and waits for pending
		/// finalizers, so every call blocks for that time.
		/// </summary>
		public void DisposeImage()
		{
			if (m_im != null) 
			{
				m_im.Dispose();
			}
			m_im = null;
			if (memstream != null) 
			{
				memstream.Dispose();
			}
			memstream = null;
			System.GC.Collect();
			System.GC.WaitForPendingFinalizers();
		}

		public string ImageFilename
		{
			set
			{
				try {
					// The prefix check ignores case. The first six characters are dropped, and
					// the rest is treated as a file name relative to the data folder.
					if (value.ToLower().StartsWith ("wmf://")) {
						value = value.Substring (6);
					}
					// Assigning the name already held does nothing, so the same name never
					// triggers a reload.
					if (m_strFilename != value) 
					{
						m_strFilename = value;
						// An empty name means no image, so the current image and stream are
						// released.
						if (m_strFilename != "") 
						{	
							// Names are relative to CardCtl.DataDirectory. When the file is
							// missing, the name is cleared, the image is released and the user
							// sees the full combined path.
							if(System.IO.File.Exists(System.IO.Path.Combine(WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename)))
							{
								m_im = GetImageFromFile(System.IO.Path.Combine(WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename));
							}
							else
							{
								m_strFilename = "";
								DisposeImage();
								MessageBox.Show("The image file \n" + System.IO.Path.Combine(WeldeVik.Controls.CardCtl.DataDirectory, value) + "\ncould not be found.","Image Error");
							}
						}
						else
						{
							DisposeImage();
						}
					}
				} 
				catch (Exception ex) 
				{
					// Any load failure ends here. GetImageFromFile releases the old image before
					// reading, so a failed load leaves m_im null with the name cleared.
					IsiObject.HandleException(ex, "The image file " + value + " could not be loaded.");
					m_strFilename = "";
				}
			}
			get
			{
				return m_strFilename;
			}
		}

		public string FileName
		{
			get { return ImageFilename; }
			set { ImageFilename = value; }
		}

		public string ImgSrc
		{
			get { return ImageFilename; }
			set { ImageFilename = value; }
		}

		/// <summary>
		/// Reading the whole file into memory means the file itself is not held open, which
		/// Image.FromFile would do. The new stream is kept in memstream because the returned image
		/// depends on it, and the caller stores the image in m_im. The two true arguments turn on
		/// embedded colour management and image data validation. Any failure is rethrown as an
		/// ApplicationException that carries the path and the inner exception.
		/// </summary>
		public Image GetImageFromFile(string Filename) 
		{
			try
			{
				if (m_im != null)
					DisposeImage();
				
				memstream = new MemoryStream(File.ReadAllBytes (Filename));
				return Image.FromStream(memstream, true, true);
			}
			catch(Exception ex)
			{
				throw(new ApplicationException("The image " + Filename +" could not be loaded: " + System.Environment.NewLine +System.Environment.NewLine + ex.Message, ex));
			}
		}
		#endregion

		#region Properties

		/// <summary>
		/// These setters only store the value; they check no range and request no repaint.
		/// </summary>
		public float Transparency
		{
			get{return m_transparency;}
			set
			{
				if (m_transparency != value)
				{
					m_transparency = value;
				}
			}
		}

		public bool ShowBorder
		{
			get{return mShowBorder;}
			set
			{
				if (mShowBorder != value)
				{
					mShowBorder = value;
				}
			}
		}

		public RectangleF CropRect
		{
			get{return m_crop;}
			set
			{
				if (m_crop != value)
				{
					m_crop = value;
				}
			}
		}

		public CropMode CroppingMode
		{
			get{return m_croppingMode;}
			set
			{
				if (m_croppingMode != value)
				{
					m_croppingMode = value;
				}
			}
		}

		public float CropRadius
		{
			get{return m_croppingRoundedRadius;}
			set
			{
				if (m_croppingRoundedRadius != value)
				{
					m_croppingRoundedRadius = value;
				}
			}
		}
		#endregion

		#region Dialogs
		/// <summary>
		/// Copies the settings into the ppImage dialog and, on OK, writes them back and returns
		/// true. The radius shows as 0 unless the mode is rounded rectangle, and is stored as 0 for
		/// every other mode. Custom colours are passed in and out through the shared
		/// IsiObject.CustomColors.
		/// </summary>
		public override bool ShowPropertyForm()
		{
			ppImage frm = new ppImage();
			frm.FieldName = m_fieldName;
			frm.BorderColor = this.BorderColor;
			frm.ShowBorder = this.ShowBorder;
			frm.CroppingMode = this.CroppingMode;
			if (this.CroppingMode == CropMode.RoundedRectangle)
				frm.CropRadius = this.CropRadius;
			else
				frm.CropRadius = 0f;
			frm.LineWidth = this.BorderWidth;
			frm.Transparency = this.Transparency;
			frm.CustomColors = IsiObject.CustomColors;
			if (frm.ShowDialog() == DialogResult.OK)
			{
				ShowBorder = frm.ShowBorder;
				BorderColor = frm.BorderColor;
				CroppingMode = frm.CroppingMode;
				if (CroppingMode == CropMode.RoundedRectangle)
					CropRadius = frm.CropRadius;
				else
					CropRadius = 0f;
				BorderWidth = frm.LineWidth;
				Transparency = frm.Transparency;
				IsiObject.CustomColors = frm.CustomColors;
				return true;
			}
			else
			{
				return false;
			}
		}
		#endregion

		#region Size

		/// <summary>
		/// Each handle point is converted from page to device coordinates and drawn as an 8 by 8
		/// pixel square in Display units, so handles keep the same screen size at any zoom. The
		/// brush and pen are created on first use and kept in base fields.
		/// </summary>
		public override void DrawHandles(System.Object sender, Graphics g)
		{
			// Draw the handles
			for (int i = 1; i <= m_handleCount; i++)
			{
				//Image is 8,4,2,6
				if (m_im != null) 
				{
					switch (i) 
					{
						case 2: 
						case 4: 
						case 6: 
						case 8:
							continue;
					}
				}
				PointF p = GetHandle(i);
				PointF[] points = new PointF[]{p};
				TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.Page, points);
				RectangleF rect = new RectangleF(points[0], new System.Drawing.Size(0,0));
				rect.Inflate(4, 4);
				if (m_Brush == null) 
				{
					m_Brush = new SolidBrush(Color.White);
				}
				object gc = BeginPixels(g);
				g.PageUnit = GraphicsUnit.Display;
				g.FillRectangle(m_Brush, rect);
				if (m_HandlePen == null) 
				{
					m_HandlePen = new Pen(Color.Black, SINGLE_PEN_WIDTH);
				}
				g.DrawRectangle(m_HandlePen, rect.X, rect.Y, rect.Width, rect.Height);
				EndPixels(g, gc);
			}
			// Recorded for HitTest, which needs the same pixel size expressed in page units.
			dpix = g.DpiX;
			dpiy = g.DpiY;
		}

		/// <summary>
		/// Returns the number of the first handle, checked in order 1 to 8, whose box contains p,
		/// or 0 when none does. With an image loaded only corners 1, 3, 5 and 7 can be returned.
		/// </summary>
		public override int HitTest(PointF p)
		{
			for (int i = 1; i <= m_handleCount; i++)
			{
				if (m_im != null) 
				{
					//image is 8,4,2,6
					switch (i) 
					{
						case 2: 
						case 4: 
						case 6: 
						case 8:
							continue;
					}
				}
				PointF handle = GetHandle(i);
				RectangleF rect = new RectangleF(handle, new System.Drawing.Size(0,0));

				// The 4-pixel half-size of a drawn handle is divided by the DPI from the last
				// DrawHandles call, turning it into page units.
				rect.Inflate(4/dpix, 4/dpiy);

				if (rect.Contains(p))
					return i;
			}
			return 0;
		}

		/// <summary>
		/// Works like DrawHandles but places the handles on the crop rectangle, and does not record
		/// DPI.
		/// </summary>
		public void CropDrawHandles(System.Object sender, Graphics g)
		{
			// Draw the handles
			for (int i = 1; i <= m_handleCount; i++)
			{
				//Image is 8,4,2,6
				if (m_im != null) 
				{
					switch (i) 
					{
						case 2: 
						case 4: 
						case 6: 
						case 8:
							continue;
					}
				}
				PointF p = GetCropHandle(i);
				PointF[] points = new PointF[]{p};
				TransformPoints(g, CoordinateSpace.Device, CoordinateSpace.Page, points);
				RectangleF rect = new RectangleF(points[0], new System.Drawing.Size(0,0));
				rect.Inflate(4, 4);
				if (m_Brush == null) 
				{
					m_Brush = new SolidBrush(Color.White);
				}
				object gc = BeginPixels(g);
				g.PageUnit = GraphicsUnit.Display;
				g.FillRectangle(m_Brush, rect);
				if (m_HandlePen == null) 
				{
					m_HandlePen = new Pen(Color.Black, SINGLE_PEN_WIDTH);
				}
				g.DrawRectangle(m_HandlePen, rect.X, rect.Y, rect.Width, rect.Height);
				EndPixels(g, gc);
			}
		}


		/// <summary>
		/// Corners are odd and edge midpoints even, clockwise from the top-left. For example, with
		/// m_crop at (10, 20) and size 100 by 50, handle 4 is (110, 45) and handle 7 is (10, 70).
		/// Unknown numbers give the origin.
		/// </summary>
		public PointF GetCropHandle(int whichHandle)
		{
			switch (whichHandle)
			{
				case 1:
					return new PointF(m_crop.Location.X, this.m_crop.Location.Y);
				case 2:
					return new PointF(m_crop.Location.X + m_crop.Size.Width / 2, this.m_crop.Location.Y);
				case 3:
					return new PointF(m_crop.Location.X + m_crop.Size.Width, this.m_crop.Location.Y);
				case 4:
					return new PointF(m_crop.Location.X + m_crop.Size.Width, this.m_crop.Location.Y + m_crop.Size.Height / 2);
				case 5:
					return new PointF(m_crop.Location.X + m_crop.Size.Width, this.m_crop.Location.Y + m_crop.Size.Height);
				case 6:
					return new PointF(m_crop.Location.X + m_crop.Size.Width / 2, this.m_crop.Location.Y + m_crop.Size.Height);
				case 7:
					return new PointF(m_crop.Location.X, this.m_crop.Location.Y + m_crop.Size.Height);
				case 8:
					return new PointF(m_crop.Location.X, this.m_crop.Location.Y + m_crop.Size.Height / 2);
				default:
					return new PointF(0F, 0F);
			}
		}

		/// <summary>
		/// Moves only the edges that the chosen handle touches, with delta in the same units as
		/// m_crop. Each case checks every affected side first and returns before changing anything
		/// if a width or height would become zero or negative, so a move is applied whole or not at
		/// all. For example, handle 1 on a crop 100 wide with delta.Width 30 moves X by 30 and
		/// leaves width 70, while delta.Width 100 is refused.
		/// </summary>
		public void CropMoveHandle(int whichHandle, SizeF delta)
		{
			switch (whichHandle)
			{
				case 1:
					if (delta.Width >= m_crop.Width)
						return;
					if (delta.Height >= m_crop.Height)
						return;
					m_crop.X += delta.Width;
					m_crop.Width -= delta.Width;
					m_crop.Y += delta.Height;
					m_crop.Height -= delta.Height;
					break;
				case 2:
					if (delta.Height >= m_crop.Height)
						return;
					m_crop.Y += delta.Height;
					m_crop.Height -= delta.Height;
					break;
				case 3:
					if ((delta.Width + m_crop.Width) <= 0)
						return;
					if (delta.Height >= m_crop.Height)
						return;
					m_crop.Width += delta.Width;
					m_crop.Y += delta.Height;
					m_crop.Height -= delta.Height;
					break;
				case 4:
					if ((delta.Width + m_crop.Width) <= 0)
						return;
					m_crop.Width += delta.Width;
					break;
				case 5: 
					if ((delta.Width + m_crop.Width) <= 0)
						return;
					if ((delta.Height + m_crop.Height) <= 0)
						return;
					m_crop.Width += delta.Width;
					m_crop.Height += delta.Height;
					break;
				case 6:
					if ((delta.Height + m_crop.Height) <= 0)
						return;
					m_crop.Height += delta.Height;
					break;
				case 7:
					if (delta.Width >= m_crop.Width)
						return;
					if ((delta.Height + m_crop.Height) <= 0)
						return;
					m_crop.X += delta.Width;
					m_crop.Width -= delta.Width;
					m_crop.Height += delta.Height;
					break;
				case 8:
					if (delta.Width >= m_crop.Width)
						return;
					m_crop.X += delta.Width;
					m_crop.Width -= delta.Width;
					break;
			}
		}
    
		/// <summary>
		/// Like HitTest but for the crop handles; handleSize is the half-size of the hit box in the
		/// caller's units, and 0 means no handle was hit.
		/// </summary>
		public int CropHitTest(PointF p, float handleSize)
		{
			for (int i = 1; i <= m_handleCount; i++)
			{
				//Image is 8,4,2,6
				if (m_im != null) 
				{
					switch (i) 
					{
						case 2: 
						case 4: 
						case 6: 
						case 8:
							continue;
					}
				}
				PointF handle = GetCropHandle(i);
				RectangleF rect = new RectangleF(handle, new System.Drawing.Size(0,0));

				rect.Inflate(handleSize, handleSize);

				if (rect.Contains(p))
					return i;
			}
			return 0;
		}

		/// <summary>
		/// Shrinks m_rect to the image's aspect ratio inside its current bounds, keeping the
		/// top-left corner. For example, a 200 by 200 rectangle with a 400 by 100 image gives
		/// ratios 0.5 and 2; the smaller one wins, giving 200 by 50.
		/// </summary>
		public void SnapSizeToImage()
		{
			if (m_im != null)
			{
				SizeF s = m_im.PhysicalDimension;
				float l_fRatio1 = m_rect.Width / s.Width;
				float l_fRatio2 = m_rect.Height / s.Height;
				RectangleF r = new RectangleF(m_rect.Location, m_rect.Size);
				if (l_fRatio2 > l_fRatio1)
				{
					r.Width = m_im.Width * l_fRatio1;
					r.Height = m_im.Height * l_fRatio1;
				}
				else
				{
					r.Width = m_im.Width * l_fRatio2;
					r.Height = m_im.Height * l_fRatio2;
				}
				m_rect.Width = r.Width;
				m_rect.Height = r.Height;
			} 
		}

		#endregion

		#region Paint and Crop

		/// <summary>
		/// Draws the whole image at the origin at its physical size, the layout that the crop mask
		/// and crop handles are drawn over. Bilinear filtering is used when either dimension is
		/// over 1280, and high-quality bicubic otherwise.
		/// </summary>
		public void PaintImage(System.Object sender, Graphics g)
		{
			if (m_im != null)
			{
				if ((m_im.PhysicalDimension.Width > 1280) || (image.PhysicalDimension.Height > 1280))
				{
					g.InterpolationMode = InterpolationMode.Bilinear;
				}
				else
				{
					g.InterpolationMode = InterpolationMode.HighQualityBicubic;

				}
				g.DrawImage(m_im, 0, 0, image.PhysicalDimension.Width, image.PhysicalDimension.Height);
			}
		}

		public void PaintCrop(System.Object sender, Graphics g, Pen pen)
		{
			RectangleF r = m_crop;
			g.DrawRectangle(pen, r.X, r.Y, r.Width ,r.Height);
		}

		/// <summary>
		/// Shades everything outside the crop shape, with g.ClipBounds taken as the extent from the
		/// origin. For rectangles, four bands are filled: the full-height strip to the left, the
		/// strip above, the strip below, and the piece to the right between top and bottom, so the
		/// bands never overlap.
		/// </summary>
		public void PaintCropMask(System.Object sender, Graphics g, Pen pen, Brush mask)
		{
			RectangleF r = m_crop;
			if ((m_croppingMode == CropMode.Rectangle) |
				((m_croppingMode == CropMode.RoundedRectangle) & (m_croppingRoundedRadius <= 0)))
			{
				g.FillRectangle(mask, new RectangleF(0, 0, r.Left, g.ClipBounds.Height));
				g.FillRectangle(mask, new RectangleF(r.Left, 0, g.ClipBounds.Width - r.Left, r.Top));
				g.FillRectangle(mask, new RectangleF(r.Left, r.Bottom, g.ClipBounds.Width - r.Left, g.ClipBounds.Height - r.Bottom));
				g.FillRectangle(mask, new RectangleF(r.Right, r.Top, g.ClipBounds.Width - r.Right, r.Height));

			}
			else if (m_croppingMode == CropMode.Ellipse)
			{
				Region tmpReg = g.Clip;
				using (GraphicsPath gp = new GraphicsPath())
				{
					// The path holds both the ellipse and the whole area. A GraphicsPath fills in
					// alternate mode by default, so the inside of the ellipse counts as a hole and
					// only the outside is shaded.
					gp.AddEllipse(r.X, r.Y, r.Width, r.Height);
					gp.AddRectangle(new RectangleF(0, 0, g.ClipBounds.Width, g.ClipBounds.Height));
					using (Region region = new Region(gp))
					{
						g.Clip = region;
						g.FillPath(mask, gp);
						g.Clip = tmpReg;
					}
				}
			}
			else if ((m_croppingMode == CropMode.RoundedRectangle) & (m_croppingRoundedRadius > 0))
			{
				float radius = m_croppingRoundedRadius;
				// The radius is scaled by the ratio of the crop width to the object's Size width,
				// then limited to half the crop width and height so the corners cannot overlap.
				radius *= r.Width / Size.Width;
				if (radius > r.Width / 2)
					radius = r.Width / 2;
				if (radius > r.Height / 2)
					radius = r.Height / 2;

				using (GraphicsPath gp = GetRoundedRectangle(r, radius))
				{
					Region tmpReg = g.Clip;
					gp.AddRectangle(new RectangleF(0, 0, g.ClipBounds.Width, g.ClipBounds.Height));
					using (Region region = new Region(gp))
					{
						g.Clip = region;
						g.FillPath(mask, gp);
						g.Clip = tmpReg;
					}
				}
			}
		}

		/// <summary>
		/// Inflate grows each side by deltaSize, so the width changes by twice deltaSize.Width. For
		/// example, a width of 10 with deltaSize.Width of -5 would reach 0 and is refused, as is
		/// any change that makes the width or height zero or negative.
		/// </summary>
		public void CropMoveDeltaSize(SizeF deltaMove, SizeF deltaSize)
		{
			if (((deltaSize.Width * 2) + m_crop.Width) <= 0)
				return;
			if (((deltaSize.Height * 2) + m_crop.Height) <= 0)
				return;
			m_crop.X += deltaMove.Width;
			m_crop.Y += deltaMove.Height;
			m_crop.Inflate(deltaSize);
		}

		/// <summary>
		/// Moves the crop without resizing it and without any bounds check.
		/// </summary>
		public void CropMoveDelta(SizeF delta)
		{
			m_crop.X += delta.Width;
			m_crop.Y += delta.Height;
		}

		//Helper to create a Transparency Image attributes
		private PointF[] GetParallelogram(RectangleF rect)
		{
			// Make the parallelogram correspond to 
			// the corners of the bitmap.
			PointF pointTL = new PointF(rect.Left, rect.Top);
			// With three points, DrawImage maps the source to the top-left, top-right and
			// bottom-left corners, and the fourth corner follows from them.
			PointF pointTR = new PointF(rect.Right, rect.Top);
			PointF pointBL = new PointF(rect.Left, rect.Bottom);
			PointF[] ptsDest = new PointF[] {pointTL, pointTR, pointBL};

			// The matrix is rebuilt only when the transparency has changed since the last build;
			// element [3][3] scales alpha, so 0.5 draws at half opacity. mIa is created once and
			// then reused.
			if (mCurrentTransparency != m_transparency)
			{
				mCurrentTransparency = m_transparency;
				// Make the ColorMatrix.
				colorMatrixElements[0] = new float[]{1, 0, 0, 0, 0};
				colorMatrixElements[1] = new float[]{0, 1, 0, 0, 0};
				colorMatrixElements[2] = new float[]{0, 0, 1, 0, 0};
				colorMatrixElements[3] = new float[]{0, 0, 0, m_transparency, 0};
				colorMatrixElements[4] = new float[]{0, 0, 0, 0, 1};
				if (mIa == null)
					mIa = new System.Drawing.Imaging.ImageAttributes();
				mIa.SetColorMatrix(new ColorMatrix(colorMatrixElements), ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
			}
			return ptsDest;
		}

		/// <summary>
		/// This object takes over the given image and disposes it at the next DisposeImage; no
		/// backing stream remains afterwards.
		/// </summary>
		public void ReplaceImage(Image image)
		{	
			DisposeImage();	
			m_im = image;
		}

		public void SaveImage(Image image)
		{	
			// Writes back over the current file name in the data folder.
			string file = System.IO.Path.Combine (WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename);
			image.Save (file);
		}

		public void SaveImage()
		{	
			string file = System.IO.Path.Combine (WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename);
			image.Save(file);
		}

		public bool SaveImage(string filename, System.Drawing.Imaging.ImageFormat iFormat, float HeightWidthRatio)
		{
			return SaveCroppedImageToFile(filename, iFormat, HeightWidthRatio);
		}

		/// <summary>
		/// With a positive HeightWidthRatio, the largest centred region of that ratio is cut from
		/// the crop, or from the whole image when there is no crop. For example, a 400 by 300 image
		/// with ratio 1 gives 300/400 = 0.75 &lt; 1, so the region is 300 by 300 at (50, 0). With
		/// no positive ratio, the crop or the whole image is used as it stands.
		/// </summary>
		public bool SaveCroppedImageToFile(string filename, System.Drawing.Imaging.ImageFormat iFormat, float HeightWidthRatio)
		{	
			bool saved = false;
			Bitmap bm = null;
			Graphics gr = null;
			RectangleF rSource = new RectangleF(0, 0, 0, 0);
			if (m_im == null)
			{
				return saved;
			}
			try 
			{
				if (HeightWidthRatio > 0) //Maintain Specific Image Ratio
				{
					if (m_crop.IsEmpty)
					{
						if ((float)m_im.Height/m_im.Width >= HeightWidthRatio) 
						{
							rSource.Size = new System.Drawing.Size(m_im.Width, (int)(m_im.Width * HeightWidthRatio));
						} 
						else 
						{
							rSource.Size = new System.Drawing.Size((int)(m_im.Height / HeightWidthRatio), m_im.Height);
						}
						rSource.Location = new PointF((m_im.Width - rSource.Width)/2, (m_im.Height - rSource.Height)/2);
					}
					else
					{
						if (m_crop.Height/m_crop.Width >= HeightWidthRatio) 
						{
							rSource.Size = new System.Drawing.Size((int)m_crop.Width, (int)(m_crop.Width * HeightWidthRatio));
						} 
						else 
						{
							rSource.Size = new System.Drawing.Size((int)(m_crop.Height / HeightWidthRatio), (int)m_crop.Height);
						}
						rSource.Location = new PointF(m_crop.Location.X + (m_crop.Width - rSource.Width)/2, 
							m_crop.Location.Y + (m_crop.Height - rSource.Height)/2);
					}
				}	
				else //Maintain Crop Ratio
				{
					if (m_crop.IsEmpty)
					{
						rSource.Size = new System.Drawing.Size(m_im.Width, m_im.Height);
						rSource.Location = new PointF(0, 0);
					}
					else
					{
						rSource.Size = new System.Drawing.Size((int)m_crop.Width, (int)m_crop.Height);
						rSource.Location = new PointF(m_crop.Location.X, m_crop.Location.Y);
					}
				}
				// The output bitmap has the region's pixel size and the source image's pixel
				// format.
				bm = new Bitmap((int)rSource.Width, (int)rSource.Height, m_im.PixelFormat);
				gr = Graphics.FromImage(bm);
				RectangleF rDest = new RectangleF(new System.Drawing.PointF(0,0), bm.PhysicalDimension);
				// Also makes sure mIa exists with the current transparency before the draw below.
				PointF[] ptsDest = GetParallelogram(rDest);
				if (mIa != null) 
				{
					gr.InterpolationMode = InterpolationMode.HighQualityBicubic;
					gr.DrawImage(m_im, ptsDest , rSource, GraphicsUnit.Pixel, mIa); 
				}
				bm.Save (filename, iFormat);
				saved = true;	
				return saved;
			}
			catch (System.UnauthorizedAccessException) 
			{
				return false;
			}
			finally 
			{
				if (gr != null) 
				{
					gr.Dispose();
				}
				if (bm != null) 
				{
					bm.Dispose();
				}
			}
		}

		/// <summary>
		/// Like the ratio overload, but the ratio comes from width and height, and the result is
		/// scaled to exactly width by height. For example, a 400 by 300 image saved at 200 by 100
		/// gives ratio 0.5; 0.75 is at least 0.5, so a 400 by 200 region at (0, 50) is drawn into a
		/// 200 by 100 bitmap.
		/// </summary>
		public bool SaveCroppedImageToFile(string filename, System.Drawing.Imaging.ImageFormat iFormat, int width, int height)
		{	
			bool saved = false;
			Bitmap bm = null;
			Graphics gr = null;
			RectangleF rSource = new RectangleF(0, 0, 0, 0);
			if (m_im == null)
			{
				return saved;
			}
			try 
			{
				if ((width > 0) && (height > 0)) //Maintain Specific Image Ratio
				{
					float HeightWidthRatio = (float)height / (float)width;
					if (m_crop.IsEmpty)
					{
						if ((float)m_im.Height/m_im.Width >= HeightWidthRatio) 
						{
							rSource.Size = new System.Drawing.Size(m_im.Width, (int)(m_im.Width * HeightWidthRatio));
						} 
						else 
						{
							rSource.Size = new System.Drawing.Size((int)(m_im.Height / HeightWidthRatio), m_im.Height);
						}
						rSource.Location = new PointF((m_im.Width - rSource.Width)/2, (m_im.Height - rSource.Height)/2);
					}
					else
					{
						if (m_crop.Height/m_crop.Width >= HeightWidthRatio) 
						{
							rSource.Size = new System.Drawing.Size((int)m_crop.Width, (int)(m_crop.Width * HeightWidthRatio));
						} 
						else 
						{
							rSource.Size = new System.Drawing.Size((int)(m_crop.Height / HeightWidthRatio), (int)m_crop.Height);
						}
						rSource.Location = new PointF(m_crop.Location.X + (m_crop.Width - rSource.Width)/2, 
							m_crop.Location.Y + (m_crop.Height - rSource.Height)/2);

						// In the crop case the centred region is pushed back inside the image.
						// Right and bottom are checked before left and top, so a region larger
						// than the image ends up starting at 0.
						if ((rSource.Location.X + rSource.Size.Width) > m_im.Width) 
						{
							rSource.Location = new PointF(m_im.Width - rSource.Size.Width, rSource.Location.Y);
						}
						if (rSource.Location.X < 0)
						{
							rSource.Location = new PointF(0, rSource.Location.Y);
						}
						if ((rSource.Location.Y + rSource.Size.Height) > m_im.Height) 
						{
							rSource.Location = new PointF(rSource.Location.X, m_im.Height - rSource.Size.Height);
						}
						if (rSource.Location.Y < 0)
						{
							rSource.Location = new PointF(rSource.Location.X, 0);
						}
					}
				}	
				else //Maintain Crop Ratio
				{
					if (m_crop.IsEmpty)
					{
						rSource.Size = new System.Drawing.Size(m_im.Width, m_im.Height);
						rSource.Location = new PointF(0, 0);
					}
					else
					{
						rSource.Size = new System.Drawing.Size((int)m_crop.Width, (int)m_crop.Height);
						rSource.Location = new PointF(m_crop.Location.X, m_crop.Location.Y);
					}
				}
				// width and height are used when both are positive; otherwise the source size is
				// kept, the case that took the crop-ratio branch above.
				bool useGivenSize = (width > 0) && (height > 0);
				bm = new Bitmap(useGivenSize ? width : (int)rSource.Width, useGivenSize ? height : (int)rSource.Height, m_im.PixelFormat);
				gr = Graphics.FromImage(bm);
				RectangleF rDest = new RectangleF(new System.Drawing.PointF(0,0), bm.PhysicalDimension);
				PointF[] ptsDest = GetParallelogram(rDest);
				if (mIa != null) 
				{
					gr.InterpolationMode = InterpolationMode.HighQualityBicubic;

					gr.DrawImage(m_im, ptsDest , rSource, GraphicsUnit.Pixel, mIa); 

				}
				bm.Save (filename, iFormat);
				saved = true;	
				return saved;
			}
			catch (System.UnauthorizedAccessException) 
			{
				return false;
			}
			finally 
			{
				if (gr != null) 
				{
					gr.Dispose();
				}
				if (bm != null) 
				{
					bm.Dispose();
				}
			}
		}
		#endregion
		#region Paint

		//This function handles the graphical representation of the class when it is selected
		//for editing. Even when the class is not selected and not being edited this function
		//is called. Rendering performance is a prime concern when modifying this code.
		public override void Paint(System.Object sender, Graphics g)
		{
			// Hidden objects draw nothing, not even the placeholder.
			if (!this.Visible)
				return;

			SizeF mPhysSize;
			if (m_im != null) 
			{
				try 
				{
					mPhysSize = m_im.PhysicalDimension;		//This function fails after the underlying image has been disposed
				} 
				catch (Exception) 
				{
					m_im = null;
				}
			}

			// When a name is set but no image is held, the file is loaded here on first paint. A
			// failed load leaves m_im null, and this is tried again on the next paint.
			if ((m_strFilename != "") && m_im == null) 
			{
				//Try again as the image may have maintained a lock on the image file
				if(System.IO.File.Exists(System.IO.Path.Combine(WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename)))
				{
					try
					{
						m_im = GetImageFromFile(System.IO.Path.Combine(WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename));
					}
					catch(Exception)
					{
						m_im = null;
					}
				}
				else
				{
					// The name is cleared after the message, so a missing file is reported only
					// once rather than on every repaint.
					MessageBox.Show("The image file \n" + System.IO.Path.Combine (WeldeVik.Controls.CardCtl.DataDirectory, m_strFilename) + "\ncould not be found.","Image Error");
					if (m_im != null) 
					{
						DisposeImage();
					}
					m_strFilename = "";
				}
			}
			if (m_im != null) 
			{
				mPhysSize = m_im.PhysicalDimension;
				RectangleF l_recF = new RectangleF(this.m_rect.Location, this.m_rect.Size);
				 
				float l_fRatio1;
				float l_fRatio2;
				// Fits the crop region's aspect ratio into m_rect, anchored at its top-left, using
				// the smaller of the two scale factors. For example, m_rect 200 by 100 with a 50
				// by 50 crop gives ratios 4 and 2, so the image fills 100 by 100.
				if(!m_crop.IsEmpty)
				{
					l_fRatio1 = m_rect.Width / m_crop.Width;
					l_fRatio2 = m_rect.Height / m_crop.Height;
					if (l_fRatio2 > l_fRatio1)
					{
						l_recF.Width = m_crop.Width * l_fRatio1;
						l_recF.Height = m_crop.Height * l_fRatio1;
					}
					else
					{
						l_recF.Width = m_crop.Width * l_fRatio2;
						l_recF.Height = m_crop.Height * l_fRatio2;
					}
					//Save clip so we can apply image based shapes
					using (Region existingClip = new Region(g.Clip.GetRegionData()))
					{
						// Plain rectangles, and rounded rectangles with no radius, draw without
						// any clip; the border traces all of m_rect, not the fitted area.
						if ((this.m_croppingMode == CropMode.Rectangle) |
							((this.m_croppingMode == CropMode.RoundedRectangle) & (this.m_croppingRoundedRadius <= 0)))
						{
							PointF[] ptsDest = GetParallelogram(l_recF);
							if (mIa != null) 
							{
								g.InterpolationMode = InterpolationMode.HighQualityBicubic;
								DrawImage(g, m_im, ptsDest , m_crop, mIa);
							}
							if (mShowBorder)
							{
								using (Pen pen = new Pen(this.BorderColor, this.BorderWidth * SINGLE_PEN_WIDTH))
								{
									g.DrawRectangle(pen, m_rect.X, m_rect.Y, m_rect.Width, m_rect.Height);
								}
							}
						}
						else if (this.m_croppingMode == CropMode.Ellipse)
						{
							// The clip is replaced by the ellipse for the image draw, then
							// restored from the saved copy so later drawing is not clipped.
							using (GraphicsPath gp = new GraphicsPath())
							{
								gp.AddEllipse(l_recF.X, l_recF.Y, l_recF.Width, l_recF.Height);
								using (Region region = new Region(gp))
								{
									g.Clip = region;
								}
							}
							PointF[] ptsDest = GetParallelogram(l_recF);
							if (mIa != null) 
							{
								g.InterpolationMode = InterpolationMode.HighQualityBicubic;
								DrawImage(g, m_im, ptsDest , m_crop, mIa);
							}
							g.Clip = existingClip;
							if (mShowBorder)
							{
								using (Pen pen = new Pen(this.BorderColor, this.BorderWidth * SINGLE_PEN_WIDTH))
								{
									g.DrawEllipse(pen, l_recF.X, l_recF.Y, l_recF.Width, l_recF.Height);
								}
							}
						}
						else if (this.m_croppingMode == CropMode.RoundedRectangle)
						{
							// The radius is used in page units without scaling and is limited to
							// half the fitted width and height.
							float radius = m_croppingRoundedRadius;
							if (radius > l_recF.Width / 2)
								radius = l_recF.Width / 2;
							if (radius > l_recF.Height / 2)
								radius = l_recF.Height / 2;

							PointF[] ptsDest = GetParallelogram(l_recF);

							using (GraphicsPath gp = GetRoundedRectangle(l_recF, radius))
							{
								using (Region region = new Region(gp))
								{
									g.Clip = region;
								}
								if (mIa != null) 
								{
									g.InterpolationMode = InterpolationMode.HighQualityBicubic;
									DrawImage(g, m_im, ptsDest , m_crop, mIa);
								}
								g.Clip = existingClip;
								if (mShowBorder)
								{
									using (Pen pen = new Pen(this.BorderColor, this.BorderWidth * SINGLE_PEN_WIDTH))
									{
										g.DrawPath(pen, gp);
									}
								}
							}
						}
					}
				}
				else
				{
					// With no crop, the whole image is fitted the same way: the ratios come from
					// PhysicalDimension and the fitted size from the pixel dimensions.
					l_fRatio1 = m_rect.Width / mPhysSize.Width;
					l_fRatio2 = m_rect.Height / mPhysSize.Height;
					if (l_fRatio2 > l_fRatio1)
					{
						l_recF.Width = m_im.Width * l_fRatio1;
						l_recF.Height = m_im.Height * l_fRatio1;
					}
					else
					{
						l_recF.Width = m_im.Width * l_fRatio2;
						l_recF.Height = m_im.Height * l_fRatio2;
					}
					//Save clip so we can apply image based shapes
					using (Region existingClip = new Region(g.Clip.GetRegionData()))
					{
						if ((this.m_croppingMode == CropMode.Rectangle) |
							((this.m_croppingMode == CropMode.RoundedRectangle) & (this.m_croppingRoundedRadius <= 0)))
						{
							PointF[] ptsDest = GetParallelogram(l_recF);
							if (mIa != null) 
							{
								g.InterpolationMode = InterpolationMode.HighQualityBicubic;
								g.CompositingMode = CompositingMode.SourceOver;
								DrawImage(g, m_im, ptsDest , new RectangleF(0, 0, m_im.Width, m_im.Height), mIa);
							}
							if (mShowBorder)
							{
								using (Pen pen = new Pen(this.BorderColor, this.BorderWidth * SINGLE_PEN_WIDTH))
								{
									g.DrawRectangle(pen, m_rect.X, m_rect.Y, m_rect.Width, m_rect.Height);
								}
							}
						}
						else if (this.m_croppingMode == CropMode.Ellipse)
						{
							using (GraphicsPath gp = new GraphicsPath())
							{
								gp.AddEllipse(l_recF.X, l_recF.Y, l_recF.Width, l_recF.Height);
								using (Region region = new Region(gp))
								{
									g.Clip = region;
								}
							}
							PointF[] ptsDest = GetParallelogram(l_recF);
							if (mIa != null) 
							{
								g.InterpolationMode = InterpolationMode.HighQualityBicubic;
								DrawImage(g, m_im, ptsDest , new RectangleF(0, 0, m_im.Width, m_im.Height), mIa);
							}
							g.Clip = existingClip;
							if (mShowBorder)
							{
								using (Pen pen = new Pen(this.BorderColor, this.BorderWidth * SINGLE_PEN_WIDTH))
								{
									g.DrawEllipse(pen, l_recF.X, l_recF.Y, l_recF.Width, l_recF.Height);
								}
							}
						}
						else if (this.m_croppingMode == CropMode.RoundedRectangle)
						{
							float radius = m_croppingRoundedRadius;
							if (radius > l_recF.Width / 2)
								radius = l_recF.Width / 2;
							if (radius > l_recF.Height / 2)
								radius = l_recF.Height / 2;
							using (GraphicsPath gp = GetRoundedRectangle(l_recF, radius))
							{
								using (Region region = new Region(gp))
								{
									g.Clip = region;
								}
								PointF[] ptsDest = GetParallelogram(l_recF);
								if (mIa != null) 
								{
									g.InterpolationMode = InterpolationMode.HighQualityBicubic;
									DrawImage(g, m_im, ptsDest , new RectangleF(0, 0, m_im.Width, m_im.Height), mIa);
								}
								g.Clip = existingClip;
								if (mShowBorder)
								{
									using (Pen pen = new Pen(this.BorderColor, this.BorderWidth * SINGLE_PEN_WIDTH))
									{
										g.DrawPath(pen, gp);
									}
								}
							}
						}
					}
				}
			}
			else
			{
				// With no image, a placeholder is drawn on screen but skipped when printing;
				// sender must be a CardCtl for this cast.
				if (((WeldeVik.Controls.CardCtl)sender).IsPrinting())
					return;
				// The placeholder uses a thin red pen unless the border is on, in which case it
				// uses the border colour and width.
				Color col = Color.Red;
				float sz = SINGLE_PEN_WIDTH;
				if (mShowBorder)
				{
					col = BorderColor;
					sz = BorderWidth * SINGLE_PEN_WIDTH;
				}
				using (Pen pen = new Pen(col, sz))
				{
					if ((this.m_croppingMode == CropMode.Rectangle) |
						((this.m_croppingMode == CropMode.RoundedRectangle) & (this.m_croppingRoundedRadius <= 0)))
					{
						g.DrawRectangle(pen, m_rect.X, m_rect.Y, m_rect.Width, m_rect.Height);
						g.DrawLine(pen, m_rect.X, m_rect.Y, m_rect.X + m_rect.Width, m_rect.Y + m_rect.Height);
						g.DrawLine(pen, m_rect.X + m_rect.Width, m_rect.Y, m_rect.X, m_rect.Y + m_rect.Height);

					}
					else if (this.m_croppingMode == CropMode.Ellipse)
					{
						g.DrawEllipse(pen, m_rect);
						// The diagonals are inset by a third of the smaller half-size, so they
						// stay inside the ellipse.
						float radius = m_rect.Width / 2;
						if (radius > m_rect.Height / 2)
							radius = m_rect.Height / 2;
						float l_fRadius = radius / 3.0f;
						g.DrawLine(pen, m_rect.X + l_fRadius, m_rect.Y + l_fRadius, m_rect.X + m_rect.Width - l_fRadius, m_rect.Y + m_rect.Height - l_fRadius);
						g.DrawLine(pen, m_rect.X + m_rect.Width - l_fRadius, m_rect.Y + l_fRadius, m_rect.X + l_fRadius, m_rect.Y + m_rect.Height - l_fRadius);
					}
					else if (this.m_croppingMode == CropMode.RoundedRectangle)
					{
						float radius = m_croppingRoundedRadius;
						if (radius > m_rect.Width / 2)
							radius = m_rect.Width / 2;
						if (radius > m_rect.Height / 2)
							radius = m_rect.Height / 2;

						using (GraphicsPath gp = GetRoundedRectangle(m_rect, radius))
						{
							g.DrawPath(pen, gp);
						}
						// As for the ellipse, the diagonals are inset by a third of the clamped
						// radius.
						float l_fRadius = radius / 3.0f;
						g.DrawLine(pen, m_rect.X + l_fRadius, m_rect.Y + l_fRadius, m_rect.X + m_rect.Width - l_fRadius, m_rect.Y + m_rect.Height - l_fRadius);
						g.DrawLine(pen, m_rect.X + m_rect.Width - l_fRadius, m_rect.Y + l_fRadius, m_rect.X + l_fRadius, m_rect.Y + m_rect.Height - l_fRadius);
					}
					// The field name label is drawn only when the rectangle has a positive size.
					if (m_rect.Width > 0 && m_rect.Height > 0)
					{
						float fontSize = 7.8f * g.PageScale;
						if (fontSize < 1)
							fontSize = 1;

						SizeF fm;
						string fn = "Tahoma";
								
						StringFormat f = new StringFormat();
						f.Alignment = StringAlignment.Center;
						f.LineAlignment = StringAlignment.Center;
						
						using (Font fnt = new Font(fn, fontSize))
						{
							fm = g.MeasureString(m_fieldName, fnt, Location, f);
						}
						// The font is rescaled so the label fills 95% of the limiting dimension.
						// For example, a 100 by 40 rectangle with text measuring 50 by 10 gives
						// rf1 2 and rf2 4; width limits, so the size becomes 7.8 × 2 × PageScale ×
						// 0.95.
						float rf1 = m_rect.Width / fm.Width;
						float rf2 = m_rect.Height / fm.Height;
						if (rf2 > rf1)
						{
							fontSize = 7.8f * rf1 * g.PageScale * 0.95f;
							if (fontSize < 1)
								fontSize = 1;
						}
						else
						{
							fontSize = 7.8f * rf2 * g.PageScale * 0.95f;
							if (fontSize < 1)
								fontSize = 1;
						}
						
						// Text alpha follows the transparency; 0.5 gives (int)127.5 = 127.
						using (SolidBrush textBrush = new SolidBrush(Color.FromArgb((int)(m_transparency * 255), Color.Black)))
						{
							using (Font fnt = new Font(fn, fontSize))
							{
								g.DrawString(m_fieldName, fnt, textBrush, m_rect, f);
								fm = g.MeasureString(m_fieldName, fnt, Location, f);
								fontSize = fnt.Size;
							}
							// The divisor is 4 minus the larger fit ratio capped at 3. A ratio of
							// 3 or more divides by 1, and a ratio of 1 divides by 3; the result is
							// then clamped to between 4 and 8.
							fontSize =  fontSize / (4f - Math.Min(Math.Max(m_rect.Height / fm.Height, m_rect.Width / fm.Width), 3f));

							fontSize = Math.Min(fontSize, 8f);
							fontSize = Math.Max(fontSize, 4f);
							if (fontSize < 1)

								fontSize = 1;

							using (Font fnt = new Font(fn, fontSize))
							{
								SizeF fm2 = g.MeasureString("Test 123", fnt, new PointF(0,0), f);
								if (fm2.Height > 0)
								{

									// The ratio and size lines are drawn only when the space left
									// around the measured label is less than three times the small
									// text's height or width.
									if ((m_rect.Height - fm.Height < fm2.Height * 3) || (m_rect.Width - fm.Width < fm2.Width *3))
									{
										f.Alignment = StringAlignment.Far;
										f.LineAlignment = StringAlignment.Far;
										if (rf2 > rf1)
										{
											// The "##" format rounds to a whole number with no
											// leading zero, so a value below 0.5 prints as an
											// empty string. For example, 100 by 300 prints "1 :
											// 3".
											g.DrawString("1 : " + (m_rect.Height / m_rect.Width).ToString("##"), fnt, textBrush, m_rect, f);
										}
										else
										{
											g.DrawString((m_rect.Width / m_rect.Height).ToString("##") + " : 1", fnt, textBrush, m_rect, f);
										}
										f.Alignment = StringAlignment.Near;
										f.LineAlignment = StringAlignment.Near;
										// Top-left corner text gives the rectangle's width and
										// height, each rounded the same way.
										g.DrawString(m_rect.Width.ToString("##") + " x " + m_rect.Height.ToString("##") + "Pixels", fnt, textBrush, m_rect, f);
									}
								}
							}
						}
					}
				}
			}
		}

		#endregion
	}
}
