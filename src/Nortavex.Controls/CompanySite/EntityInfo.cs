namespace Nortavex.Controls.CompanySite
{
	/// <summary>
	/// The entity.
	/// </summary>
	public class EntityInfo
	{
		/// <summary>
		/// ID.
		/// </summary>
		public int Id { get; set; }

		/// <summary>
		/// Entity name.
		/// </summary>
		public string Name { get; set; }

		/// <inheritdoc />
		public override string ToString()
		{
			return Name;
		}

		/// <inheritdoc />
		public override bool Equals(object obj)
		{
			// Equality is by Id alone and names are ignored. A null or non-EntityInfo argument
			// gives a null Id and compares false.
			return this.Id.Equals((obj as EntityInfo)?.Id);
		}

		/// <inheritdoc />
		public override int GetHashCode() => Id.GetHashCode();
	}
}
