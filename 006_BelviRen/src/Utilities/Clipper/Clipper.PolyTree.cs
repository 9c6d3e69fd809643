using System.Collections.Generic;
using BelviRen.GsaGeometry;
using BelviRen.Utilities.BaseGeometry;

//This is a translation of the Delphi Clipper library and the naming style used
//has retained a Delphi flavour.

namespace BelviRen.Utilities.Clipper
{
	/// <summary>
	/// Root node. m_AllPolys holds every node at all depths, so Total counts more than the
	/// top-level children.
	/// </summary>
	public class PolyTree : PolyNode
	{
		internal List<PolyNode> m_AllPolys = new List<PolyNode>();
		
		~PolyTree(){ 
			Clear(); 
		}

		public void Clear()
		{
			for (int i = 0; i < m_AllPolys.Count; i++)
				m_AllPolys[i] = null;
			m_AllPolys.Clear();
			m_Childs.Clear();
		}
		
		/// <summary>
		/// Returns null when the tree has no children.
		/// </summary>
		public PolyNode GetFirst()
		{
			if (m_Childs.Count > 0) return m_Childs[0];
			else return null;
		}

		public int Total
		{
			get 
			{
				return m_AllPolys.Count;
			}
		}
		

	}

} //Clipper
