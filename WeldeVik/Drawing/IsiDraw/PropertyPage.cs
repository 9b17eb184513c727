using System;
using System.Drawing;
using System.Windows.Forms;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// The frame the property pages share: labelled rows of controls, colour buttons and OK/Cancel.
	/// </summary>
	public class PropertyPage : Form
	{
		FlowLayoutPanel m_rows = new FlowLayoutPanel();
		public int[] CustomColors = new int[16];

		protected PropertyPage(string title)
		{
			Text = title;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MinimizeBox = MaximizeBox = false;
			StartPosition = FormStartPosition.CenterParent;
			AutoSize = true;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			m_rows.FlowDirection = FlowDirection.TopDown;
			m_rows.AutoSize = true;
			m_rows.WrapContents = false;
			Controls.Add(m_rows);
		}

		/// <summary>Adds the OK and Cancel row; called last by each page.</summary>
		protected void AddButtons()
		{
			Button ok = new Button(), cancel = new Button();
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			Row("", ok).Parent.Controls.Add(cancel);
			AcceptButton = ok;
			CancelButton = cancel;
		}

		protected T Row<T>(string label, T c) where T : Control
		{
			FlowLayoutPanel row = new FlowLayoutPanel();
			row.AutoSize = true;
			row.WrapContents = false;
			Label l = new Label();
			l.Text = label;
			l.Width = 110;
			row.Controls.Add(l);
			row.Controls.Add(c);
			m_rows.Controls.Add(row);
			return c;
		}

		protected Button ColorButton(Button b)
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

		protected static void SetValue(NumericUpDown n, decimal v)
		{
			n.Value = Math.Max(n.Minimum, Math.Min(n.Maximum, v));
		}
	}
}
