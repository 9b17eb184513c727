using System;
using System.Collections;
using System.Drawing;

namespace WeldeVik.Drawing.IsiDraw
{
	/// <summary>
	/// The card's elements in z-order: index 0 is on top (painted last, hit first).
	/// </summary>
	[Serializable()]
	public class IsiObjectCollection : CollectionBase
	{
		public IsiObject this[int index]
		{
			get { return (IsiObject)List[index]; }
			set { List[index] = value; }
		}

		/// <summary>
		/// Adds the object on top of the others.
		/// </summary>
		public void Add(IsiObject obj)
		{
			List.Insert(0, obj);
		}

		public void RemoveObject(IsiObject obj)
		{
			List.Remove(obj);
		}

		public int IndexOf(IsiObject obj)
		{
			return List.IndexOf(obj);
		}

		void MoveTo(IsiObject obj, int index)
		{
			if (!List.Contains(obj) || index < 0 || index >= Count) return;
			List.Remove(obj);
			List.Insert(index, obj);
		}

		public void MoveObjectToTop(IsiObject obj) { MoveTo(obj, 0); }
		public void MoveObjectToBottom(IsiObject obj) { MoveTo(obj, Count - 1); }
		public void MoveObjectUp(IsiObject obj) { MoveTo(obj, IndexOf(obj) - 1); }
		public void MoveObjectDown(IsiObject obj) { MoveTo(obj, IndexOf(obj) + 1); }

		/// <summary>
		/// The topmost visible object containing p, or null.
		/// </summary>
		public IsiObject ObjectAt(PointF p, Graphics g)
		{
			foreach (IsiObject o in List)
			{
				if (o != null && o.Visible && o.Contains(p, g)) return o;
			}
			return null;
		}
	}
}
