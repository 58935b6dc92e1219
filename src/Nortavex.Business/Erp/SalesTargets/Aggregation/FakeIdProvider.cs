/*
 * Returns increasing ids by incrementing a counter, so a provider created with 0 yields 1, 2, 3
 * and so on.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
	public class FakeIdProvider
    {
		private long id;
		public FakeIdProvider(long initialId)
        {
			id = initialId;
		}

		public long GetId()
        {
			id++;
			return id;
        }
    }
}
