using System;
using System.Drawing;
using System.Runtime.Serialization;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// A text joining the values of up to three fields. A separator is written only between two
	/// values that are not empty, so "Last", ", ", "First" shows "First" alone when Last is empty.
	/// </summary>
	[Serializable()]
	public class MultiField : TextRect
	{
		protected string[] m_fields = new string[] { "", "", "" };
		protected string[] m_separators = new string[] { "", "" };
		protected string[] m_values = new string[] { "", "", "" };

		protected MultiField(SerializationInfo si, StreamingContext context)
			: base(si, context)
		{
			m_fields = (string[])si.GetValue("Fields", typeof(string[]));
			m_separators = (string[])si.GetValue("Separators", typeof(string[]));
			m_values = (string[])si.GetValue("Values", typeof(string[]));
		}

		public MultiField(RectangleF rect, Font font, string newText)
			: this(rect, font, newText, "", "", "", "")
		{
		}

		public MultiField(RectangleF rect, Font font, string field1, string sep1, string field2)
			: this(rect, font, field1, sep1, field2, "", "")
		{
		}

		public MultiField(RectangleF rect, Font font, string field1, string sep1, string field2, string sep2, string field3)
			: base(rect, "", font, false)
		{
			m_fields = new string[] { field1 ?? "", field2 ?? "", field3 ?? "" };
			m_separators = new string[] { sep1 ?? "", sep2 ?? "" };
			m_values = (string[])m_fields.Clone();
			m_fieldName = m_fields[0];
			m_text = Compose();
		}

		public override void GetObjectData(SerializationInfo si, StreamingContext context)
		{
			base.GetObjectData(si, context);
			si.AddValue("Fields", m_fields, typeof(string[]));
			si.AddValue("Separators", m_separators, typeof(string[]));
			si.AddValue("Values", m_values, typeof(string[]));
		}

		public string[] Fields
		{
			get { return (string[])m_fields.Clone(); }
		}

		public bool HasField(string fieldName)
		{
			return !string.IsNullOrEmpty(fieldName) && Array.IndexOf(m_fields, fieldName) >= 0;
		}

		public void SetFieldText(string fieldName, string newText)
		{
			if (!HasField(fieldName)) return;
			for (int i = 0; i < m_fields.Length; i++)
			{
				if (m_fields[i] == fieldName) m_values[i] = newText ?? "";
			}
			m_text = Compose();
		}

		/// <summary>
		/// Appends a separator and a field in the first free place; an empty field name only sets
		/// the separator after the last field.
		/// </summary>
		public void AddCondition(string separator, string fieldName)
		{
			int i = Array.IndexOf(m_fields, "", 1);
			if (i < 0) return;
			m_separators[i - 1] = separator ?? "";
			m_fields[i] = m_values[i] = fieldName ?? "";
			m_text = Compose();
		}

		string Compose()
		{
			string s = "";
			for (int i = 0; i < m_fields.Length; i++)
			{
				if (m_fields[i] == "" || m_values[i] == "") continue;
				if (s.Length > 0) s += m_separators[i - 1];
				s += m_values[i];
			}
			return s;
		}
	}
}
