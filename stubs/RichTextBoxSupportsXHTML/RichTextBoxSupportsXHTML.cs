// Stands in for RichTextBoxSupportsXHTML: the help panel's read-only text viewer, a Windows Forms RichTextBox.
namespace RichTextBoxSupportsXHTML
{
    public class RichTextBoxSupportsXHTML : System.Windows.Forms.RichTextBox { }
}
