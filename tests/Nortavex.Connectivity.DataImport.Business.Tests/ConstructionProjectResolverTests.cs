/*
 * Tests how ConstructionProjectResolver finds a project for an external id from canned project
 * rows: by stored external key, by project code with a prefix, or not at all for an unknown id.
 */
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Business.Tests
{
	/// <summary>How the construction project import finds the project of an external id (behind a login).</summary>
	public class ConstructionProjectResolverTests
	{
		[Fact]
		public void A_project_is_found_by_its_mapping_or_code_and_a_new_one_is_queued_once()
		{
			var portal = LoggedInPortal.Begin();
			// Project 5 carries key A1. Project 6 has no key but code BB_B2, so B2 is expected to
			// resolve through the prefix "BB_".
			LoggedInPortal.Rows("ConstructionProjectImport_Source = @1", "Project_ID, Item_BOID, Item_Guid, ConstructionProjectImport_ExternalKey, Project_Code",
				5L, 40L, "g5", "A1", "X-9", 6L, 40L, "g6", null, "BB_B2");
			var resolver = new ConstructionProjectResolver(portal, 3, "BB_");
			resolver.Initialize();

			Assert.Equal(5L, resolver.ResolveID("A1").Id);
			Assert.Equal(6L, resolver.ResolveID("B2").Id);
			// The first lookup of an unknown id gives null; the second gives an entry with Id 0.
			Assert.Null(resolver.ResolveID("C3"));
			Assert.Equal(0L, resolver.ResolveID("C3").Id);
		}
	}
}
