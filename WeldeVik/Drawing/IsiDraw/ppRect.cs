using System;
using System.Drawing;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Property page of a shape: colours, fill, line width, rounded corners and opacity.
	/// </summary>
	public class ppRect : PropertyPage
	{
		Label m_field = new Label();
		Button m_fillColor = new Button(), m_borderColor = new Button();
		CheckBox m_fill = new CheckBox(), m_rounded = new CheckBox();
		NumericUpDown m_lineWidth = new NumericUpDown(), m_radius = new NumericUpDown(), m_alpha = new NumericUpDown();

		public ppRect() : base("Properties")
		{
			Row("Field:", m_field).AutoSize = true;
			Row("Fill colour:", ColorButton(m_fillColor));
			Row("Border colour:", ColorButton(m_borderColor));
			Row("Filled:", m_fill);
			Row("Line width:", m_lineWidth).Maximum = 100;
			Row("Rounded:", m_rounded);
			Row("Corner radius:", m_radius).DecimalPlaces = 4;
			m_radius.Increment = 0.0625m;
			Row("Opacity (0-255):", m_alpha).Maximum = 255;
			AddButtons();
		}

		public string FieldName { get { return m_field.Text; } set { m_field.Text = value; } }
		public Color FillColor { get { return m_fillColor.BackColor; } set { m_fillColor.BackColor = value; } }
		public Color BorderColor { get { return m_borderColor.BackColor; } set { m_borderColor.BackColor = value; } }
		public bool Fill { get { return m_fill.Checked; } set { m_fill.Checked = value; } }
		public int LineWidth { get { return (int)m_lineWidth.Value; } set { SetValue(m_lineWidth, value); } }
		public bool Rounded { get { return m_rounded.Checked; } set { m_rounded.Checked = value; } }
		public float RoundRadius { get { return (float)m_radius.Value; } set { SetValue(m_radius, (decimal)value); } }
		public int BackgroundAlpha { get { return (int)m_alpha.Value; } set { SetValue(m_alpha, value); } }

		public bool ShowRounded
		{
			get { return m_rounded.Parent.Visible; }
			set { m_rounded.Parent.Visible = m_radius.Parent.Visible = value; }
		}
	}
}
