using System;
using WeldeVik.Drawing.IsiDraw; 

namespace WeldeVik.Controls
{
	/// <summary>
	/// Provides data for a <see cref="IDCardDataSource"/> event.
	/// </summary>
	public class IDCardEventArgs : EventArgs 
	{	
		/// <summary>
		/// Set only in the constructor, so every handler of one event sees the same object;
		/// handlers change its contents rather than swapping it.
		/// </summary>
		internal readonly IsiObject	m_IsiObj;

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="obj">the object of a ID card data source</param>
		public IDCardEventArgs(IsiObject obj) 
		{
			// A null argument is stored as is.
			m_IsiObj = obj;
		}

		/// <summary>
		/// Gets an IsiObject that is either being prepared for the ID card if a 
		/// PrepareDataSource event, or one is being drawn from a data source
		/// if the GetDataSource event.  
		/// </summary>
		/// <value>
		/// IsiObject
		/// </value>
		public IsiObject IsiObj
		{
			get{return m_IsiObj;}
		}

		public IsiObject Node
		{
			get{return m_IsiObj;}
		}
		
	}
}
