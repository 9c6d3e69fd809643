namespace BelviRen.SybeTraC3DM
{
	/// <summary>
	/// A corridor point, link or shape made by a subassembly, before the host turns it into the
	/// corridor's own entity: its id within the subassembly, its codes and whether it is hidden.
	/// </summary>
	public abstract class CorridorEntityPlaceholderBase
	{
		protected CorridorEntityPlaceholderBase()
		{
			Codes = new string[] { };
		}

		protected CorridorEntityPlaceholderBase(int id, string[] codes)
		{
			Id = id;
			Codes = codes ?? new string[] { };
		}

		public int Id { get; set; }

		public string[] Codes { get; set; }

		public bool IsHidden { get; set; }
	}
}
