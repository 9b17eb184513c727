using System;
using System.Windows.Forms;
using System.Drawing.Design;

namespace WeldeVik.Controls
{
	/// <summary>
	/// Delegate to handle the ID Card Events
	/// </summary>
	public delegate void IDCardEventHandler (object sender, IDCardEventArgs e);
}
