namespace Nortavex.Business.CRM.Documents
{
    /// <summary>
    /// Those numbers are saved to document protocol, if you change number you need to migrate the database;
    /// it is possible to add more types, they will not affect the old ones.
    /// IDs are also used by clients so don't change of delete the values
    /// </summary>
	public enum DocumentActionType
	{
		/// <summary>
		/// Archieve and RestoreArchieve are spelled this way in the members themselves; renaming
		/// them would break code and clients that use the names.
		/// </summary>
		Read = 0,
		SendByEmail = 1,
		SendAsPDF = 2,
		Print = 3,
		Copy = 4,
		Replace = 5,
		Archieve = 6,
		RestoreArchieve = 7,
		SaveAs = 8,
        /// <summary>
        /// New action types go at the end with the next free number.
        /// </summary>
        ReleaseForWebUser = 9,
        RevokeForWebUser = 10
	}
}
