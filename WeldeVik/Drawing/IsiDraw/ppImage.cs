using System;
using System.Drawing;
using System.Windows.Forms;
using WeldeVik.Drawing.VelvovoDraw;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Property page of an image: border, crop shape and radius, line width and transparency.
	/// </summary>
	public class ppImage : PropertyPage
	{
		Label m_field = new Label();
		Button m_borderColor = new Button();
		CheckBox m_showBorder = new CheckBox();
		ComboBox m_mode = new ComboBox();
		NumericUpDown m_radius = new NumericUpDown(), m_lineWidth = new NumericUpDown(), m_transparency = new NumericUpDown();

		public ppImage() : base("Image properties")
		{
			Row("Field:", m_field).AutoSize = true;
			Row("Show border:", m_showBorder);
			Row("Border colour:", ColorButton(m_borderColor));
			Row("Line width:", m_lineWidth).Maximum = 100;
			Row("Crop shape:", m_mode).DropDownStyle = ComboBoxStyle.DropDownList;
			foreach (CropMode m in Enum.GetValues(typeof(CropMode))) m_mode.Items.Add(m);
			m_mode.SelectedIndex = 0;
			Row("Corner radius:", m_radius).DecimalPlaces = 4;
			m_radius.Increment = 0.0625m;
			Row("Opacity (0-1):", m_transparency).DecimalPlaces = 2;
			m_transparency.Maximum = 1;
			m_transparency.Increment = 0.05m;
			AddButtons();
		}

		public string FieldName { get { return m_field.Text; } set { m_field.Text = value; } }
		public Color BorderColor { get { return m_borderColor.BackColor; } set { m_borderColor.BackColor = value; } }
		public bool ShowBorder { get { return m_showBorder.Checked; } set { m_showBorder.Checked = value; } }
		public CropMode CroppingMode { get { return (CropMode)m_mode.SelectedItem; } set { m_mode.SelectedItem = value; } }
		public float CropRadius { get { return (float)m_radius.Value; } set { SetValue(m_radius, (decimal)value); } }
		public int LineWidth { get { return (int)m_lineWidth.Value; } set { SetValue(m_lineWidth, value); } }
		public float Transparency { get { return (float)m_transparency.Value; } set { SetValue(m_transparency, (decimal)value); } }
	}
}
