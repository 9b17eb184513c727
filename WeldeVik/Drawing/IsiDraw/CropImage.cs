using System;
using System.Drawing;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Shows the picture of an ImageRect with its crop rectangle. Dragging inside the crop moves
	/// it, dragging a corner handle resizes it (keeping the element's aspect ratio unless
	/// AllowDistortion). Cancel restores the crop the dialog was opened with.
	/// </summary>
	public class CropImage : Form
	{
		public ImageRect isiImageRect;
		public float PageScale = 1;
		public bool AllowDistortion;
		RectangleF m_originalCrop;
		int m_handle;
		bool m_dragging;
		PointF m_last;
		FlowLayoutPanel m_buttons = new FlowLayoutPanel();

		public CropImage()
		{
			Text = "Crop image";
			ClientSize = new Size(480, 420);
			DoubleBuffered = true;
			MinimizeBox = false;
			Button ok = new Button(), cancel = new Button();
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			m_buttons.Dock = DockStyle.Bottom;
			m_buttons.Height = 32;
			m_buttons.Controls.Add(ok);
			m_buttons.Controls.Add(cancel);
			Controls.Add(m_buttons);
			AcceptButton = ok;
			CancelButton = cancel;
		}

		/// <summary>
		/// The largest rectangle with the element's aspect ratio centred in the picture, in pixels.
		/// </summary>
		public RectangleF GetDefaultRect()
		{
			SizeF img = isiImageRect.image.Size;
			SizeF el = IsiObject.NormalizeRect(new RectangleF(PointF.Empty, isiImageRect.Size)).Size;
			float ratio = (el.Width > 0 && el.Height > 0) ? el.Height / el.Width : img.Height / img.Width;
			float w = img.Width, h = w * ratio;
			if (h > img.Height)
			{
				h = img.Height;
				w = h / ratio;
			}
			return new RectangleF((img.Width - w) / 2, (img.Height - h) / 2, w, h);
		}

		float ViewScale
		{
			get
			{
				SizeF img = isiImageRect.image.Size;
				return Math.Min(ClientSize.Width / img.Width, (ClientSize.Height - m_buttons.Height) / img.Height) * PageScale;
			}
		}

		PointF ToImage(Point p)
		{
			return new PointF(p.X / ViewScale, p.Y / ViewScale);
		}

		protected override void OnLoad(EventArgs e)
		{
			m_originalCrop = isiImageRect.CropRect;
			if (isiImageRect.CropRect.IsEmpty) isiImageRect.CropRect = GetDefaultRect();
			base.OnLoad(e);
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			if (DialogResult != DialogResult.OK) isiImageRect.CropRect = m_originalCrop;
			base.OnFormClosed(e);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			if (isiImageRect == null || isiImageRect.image == null) return;
			Graphics g = e.Graphics;
			g.PageUnit = GraphicsUnit.Pixel;
			if (IsiObject.OnMono)
				g.ScaleTransform(ViewScale, ViewScale);
			else
				g.PageScale = ViewScale;
			g.SetClip(new RectangleF(PointF.Empty, isiImageRect.image.Size));
			isiImageRect.PaintImage(this, g);
			using (Pen pen = new Pen(Color.Red, 0))
			using (SolidBrush mask = new SolidBrush(Color.FromArgb(128, Color.Black)))
			{
				isiImageRect.PaintCropMask(this, g, pen, mask);
				isiImageRect.PaintCrop(this, g, pen);
			}
			isiImageRect.CropDrawHandles(this, g);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			PointF p = ToImage(e.Location);
			m_handle = isiImageRect.CropHitTest(p, 4 / ViewScale);
			m_dragging = m_handle != 0 || isiImageRect.CropRect.Contains(p);
			m_last = p;
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			if (!m_dragging) return;
			PointF p = ToImage(e.Location);
			SizeF delta = new SizeF(p.X - m_last.X, p.Y - m_last.Y);
			if (m_handle == 0)
			{
				isiImageRect.CropMoveDelta(delta);
			}
			else
			{
				isiImageRect.CropMoveHandle(m_handle, delta);
				if (!AllowDistortion)
				{
					RectangleF d = GetDefaultRect(), c = isiImageRect.CropRect;
					float h = c.Width * d.Height / d.Width;
					if (m_handle == 1 || m_handle == 3) c.Y = c.Bottom - h;
					c.Height = h;
					isiImageRect.CropRect = c;
				}
			}
			m_last = p;
			Invalidate();
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			m_dragging = false;
		}
	}
}
