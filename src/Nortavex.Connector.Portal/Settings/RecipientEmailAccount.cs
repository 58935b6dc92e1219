/*
 * Email account as loaded for a connector, with the connector's spam-check flag added.
 */
namespace Nortavex.Connector.Portal.Settings
{
    public class RecipientEmailAccount : EmailAccount
    {
        public bool CheckSpam { get; set; }
    }
}
