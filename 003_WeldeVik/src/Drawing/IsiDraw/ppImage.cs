using System;
using System.Drawing;
using System.Windows.Forms;
using WeldeVik.Drawing.VelvovoDraw;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Property page of an image: border, crop shape and radius, line width and transparency.
	/// </summary>
	public class ppImage : Form
	{
		FlowLayoutPanel m_rows = new FlowLayoutPanel();
		Label m_field = new Label();
		Button m_borderColor = new Button();
		CheckBox m_showBorder = new CheckBox();
		ComboBox m_mode = new ComboBox();
		NumericUpDown m_radius = new NumericUpDown(), m_lineWidth = new NumericUpDown(), m_transparency = new NumericUpDown();
		public int[] CustomColors = new int[16];

		public ppImage()
		{
			Text = "Image properties";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MinimizeBox = MaximizeBox = false;
			StartPosition = FormStartPosition.CenterParent;
			AutoSize = true;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			m_rows.FlowDirection = FlowDirection.TopDown;
			m_rows.AutoSize = true;
			Controls.Add(m_rows);
			Row("Field:", m_field).AutoSize = true;
			Row("Show border:", m_showBorder);
			Row("Border colour:", m_borderColor).Click += delegate
			{
				using (ColorDialog dlg = new ColorDialog())
				{
					dlg.Color = m_borderColor.BackColor;
					dlg.CustomColors = CustomColors;
					if (dlg.ShowDialog(this) == DialogResult.OK)
					{
						m_borderColor.BackColor = dlg.Color;
						CustomColors = dlg.CustomColors;
					}
				}
			};
			Row("Line width:", m_lineWidth).Maximum = 100;
			Row("Crop shape:", m_mode).DropDownStyle = ComboBoxStyle.DropDownList;
			foreach (CropMode m in Enum.GetValues(typeof(CropMode))) m_mode.Items.Add(m);
			m_mode.SelectedIndex = 0;
			Row("Corner radius:", m_radius).DecimalPlaces = 4;
			m_radius.Increment = 0.0625m;
			Row("Opacity (0-1):", m_transparency).DecimalPlaces = 2;
			m_transparency.Maximum = 1;
			m_transparency.Increment = 0.05m;
			Button ok = new Button(), cancel = new Button();
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			Row("", ok).Parent.Controls.Add(cancel);
			AcceptButton = ok;
			CancelButton = cancel;
		}

		T Row<T>(string label, T c) where T : Control
		{
			FlowLayoutPanel row = new FlowLayoutPanel();
			row.AutoSize = true;
			Label l = new Label();
			l.Text = label;
			l.Width = 110;
			row.Controls.Add(l);
			row.Controls.Add(c);
			m_rows.Controls.Add(row);
			return c;
		}

		static void SetValue(NumericUpDown n, decimal v)
		{
			n.Value = Math.Max(n.Minimum, Math.Min(n.Maximum, v));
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
