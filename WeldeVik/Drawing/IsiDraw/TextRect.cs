using System;
using System.Drawing;
using System.Runtime.Serialization;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Text in a font and colour, optionally framed by the border. A text with a mag stripe track
	/// (1..3) is also sent to the printer's encoder by PrintMagStripe. Enums and the font are saved
	/// as numbers and strings, which both formatters read back on every runtime.
	/// </summary>
	[Serializable()]
	public class TextRect : Rect
	{
		[Serializable()]
		public struct TextRectFormat
		{
			public Rect.RectFormat BaseFormat;
			public Font Font;
			public Color TextColor;
			public bool ShowBorder;
			public StringAlignment Alignment;
		}

		internal static TextRectFormat? SavedTextFormat;

		protected string m_text = "";
		protected Font m_font;
		protected Color m_textColor = Color.Black;
		protected bool m_showBorder;
		protected StringAlignment m_alignment = StringAlignment.Near;
		protected int m_magStripe;

		protected TextRect(SerializationInfo si, StreamingContext context)
			: base(si, context)
		{
			m_text = si.GetString("Text");
			m_font = new Font(si.GetString("FontName"), si.GetSingle("FontSize"), (FontStyle)si.GetInt32("FontStyle"), (GraphicsUnit)si.GetInt32("FontUnit"));
			m_textColor = (Color)si.GetValue("TextColor", typeof(Color));
			m_showBorder = si.GetBoolean("ShowBorder");
			m_alignment = (StringAlignment)si.GetInt32("Alignment");
			m_magStripe = si.GetInt32("MagStripe");
		}

		public TextRect(RectangleF rect, string text, Font font, bool showBorder)
			: base(rect, Color.Black, 1)
		{
			m_text = text ?? "";
			m_font = font ?? new Font("Arial", 10);
			m_showBorder = showBorder;
		}

		public override void GetObjectData(SerializationInfo si, StreamingContext context)
		{
			base.GetObjectData(si, context);
			si.AddValue("Text", m_text);
			si.AddValue("FontName", m_font.Name);
			si.AddValue("FontSize", m_font.Size);
			si.AddValue("FontStyle", (int)m_font.Style);
			si.AddValue("FontUnit", (int)m_font.Unit);
			si.AddValue("TextColor", m_textColor, typeof(Color));
			si.AddValue("ShowBorder", m_showBorder);
			si.AddValue("Alignment", (int)m_alignment);
			si.AddValue("MagStripe", m_magStripe);
		}

		public string Text
		{
			get { return m_text; }
			set { m_text = value ?? ""; }
		}

		public Font Font
		{
			get { return m_font; }
			set { if (value != null) m_font = value; }
		}

		public Color TextColor
		{
			get { return m_textColor; }
			set { m_textColor = value; }
		}

		public bool ShowBorder
		{
			get { return m_showBorder; }
			set { m_showBorder = value; }
		}

		public StringAlignment Alignment
		{
			get { return m_alignment; }
			set { m_alignment = value; }
		}

		/// <summary>
		/// Mag stripe track 1..3, or 0 for none.
		/// </summary>
		public int MagStripe
		{
			get { return m_magStripe; }
			set { m_magStripe = (value < 0 || value > 3) ? 0 : value; }
		}

		public new TextRectFormat Format
		{
			get
			{
				TextRectFormat f = new TextRectFormat();
				f.BaseFormat = base.Format;
				f.Font = m_font;
				f.TextColor = m_textColor;
				f.ShowBorder = m_showBorder;
				f.Alignment = m_alignment;
				return f;
			}
			set
			{
				base.Format = value.BaseFormat;
				Font = value.Font;
				m_textColor = value.TextColor;
				m_showBorder = value.ShowBorder;
				m_alignment = value.Alignment;
			}
		}

		public override void SaveFormat()
		{
			SavedTextFormat = IsiObject.Clone(Format);
		}

		public new bool HasSavedFormat
		{
			get { return SavedTextFormat.HasValue; }
		}

		public override void ApplySavedFormat()
		{
			if (SavedTextFormat.HasValue) Format = IsiObject.Clone(SavedTextFormat.Value);
		}

		public override bool ShowPropertyForm()
		{
			using (FontDialog dlg = new FontDialog())
			{
				dlg.Font = m_font;
				dlg.Color = m_textColor;
				dlg.ShowColor = true;
				if (dlg.ShowDialog() != DialogResult.OK) return false;
				m_font = dlg.Font;
				m_textColor = dlg.Color;
				return true;
			}
		}

		public override void Paint(object sender, Graphics g)
		{
			if (!Visible) return;
			try
			{
				RectangleF r = NormalizeRect(m_rect);
				if (Fill)
					using (SolidBrush b = new SolidBrush(Color.FromArgb(_bgAlpha, FillColor)))
						g.FillRectangle(b, r);
				PaintText(g, m_text, r);
				if (m_showBorder)
					using (Pen p = new Pen(BorderColor, BorderWidth * SINGLE_PEN_WIDTH))
						g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height);
			}
			catch (Exception ex)
			{
				HandleException(ex, "Error in Text format");
			}
		}

		protected void PaintText(Graphics g, string text, RectangleF r)
		{
			using (StringFormat sf = new StringFormat())
			using (SolidBrush b = new SolidBrush(m_textColor))
			{
				sf.Alignment = m_alignment;
				sf.LineAlignment = StringAlignment.Center;
				DrawString(g, text, m_font, b, r, sf);
			}
		}

		/// <summary>
		/// Prints the track data as "~" + track + text, the form a card printer's encoder takes from
		/// the print stream.
		/// </summary>
		public void SendMagInfoToPrinter(object sender, Graphics g)
		{
			if (m_magStripe <= 0) return;
			using (Font f = new Font("Arial", 6))
				DrawString(g, "~" + m_magStripe + m_text, f, Brushes.Black, new RectangleF(m_rect.Location, new SizeF(10, 1)), StringFormat.GenericDefault);
		}
	}
}
