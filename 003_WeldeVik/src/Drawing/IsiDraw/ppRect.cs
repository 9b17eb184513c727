using System;
using System.Drawing;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// Property page of a shape: colours, fill, line width, rounded corners and opacity.
	/// </summary>
	public class ppRect : Form
	{
		FlowLayoutPanel m_rows = new FlowLayoutPanel();
		Label m_field = new Label();
		Button m_fillColor = new Button(), m_borderColor = new Button();
		CheckBox m_fill = new CheckBox(), m_rounded = new CheckBox();
		NumericUpDown m_lineWidth = new NumericUpDown(), m_radius = new NumericUpDown(), m_alpha = new NumericUpDown();
		public int[] CustomColors = new int[16];

		public ppRect()
		{
			Text = "Properties";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MinimizeBox = MaximizeBox = false;
			StartPosition = FormStartPosition.CenterParent;
			AutoSize = true;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			m_rows.FlowDirection = FlowDirection.TopDown;
			m_rows.AutoSize = true;
			Controls.Add(m_rows);
			Row("Field:", m_field).AutoSize = true;
			Row("Fill colour:", ColorButton(m_fillColor));
			Row("Border colour:", ColorButton(m_borderColor));
			Row("Filled:", m_fill);
			Row("Line width:", m_lineWidth).Maximum = 100;
			Row("Rounded:", m_rounded);
			Row("Corner radius:", m_radius).DecimalPlaces = 4;
			m_radius.Increment = 0.0625m;
			Row("Opacity (0-255):", m_alpha).Maximum = 255;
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

		Button ColorButton(Button b)
		{
			b.Click += delegate
			{
				using (ColorDialog dlg = new ColorDialog())
				{
					dlg.Color = b.BackColor;
					dlg.CustomColors = CustomColors;
					if (dlg.ShowDialog(this) == DialogResult.OK)
					{
						b.BackColor = dlg.Color;
						CustomColors = dlg.CustomColors;
					}
				}
			};
			return b;
		}

		static void SetValue(NumericUpDown n, decimal v)
		{
			n.Value = Math.Max(n.Minimum, Math.Min(n.Maximum, v));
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
