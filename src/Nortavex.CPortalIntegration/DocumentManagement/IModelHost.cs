/*
 * Contract for a host object that callers can show and later close.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement
{
	public interface IModelHost
	{
		void Show();
		void Close();
	}
}
