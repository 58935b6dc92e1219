/*
 * Base of every generation state: settable IDs that GenerationStateLoader copies one by one from
 * the matching IDataProvider getters.
 */
namespace Nortavex.Business.Activities.Generation.GenerationStates
{
	public abstract class GenerationState
	{
		public long Id { get; set; }
		public long LanguageId { get; set; }
		public long AccountId { get; set; }
		public long AccountContactId { get; set; }
		public long PersonnelId { get; set; }
		public long ProjectId { get; set; }
		public long ProjectAccountId { get; set; }
		public long ActivityId { get; set; }
		public long ActivityItemId { get; set; }
	 }
}
