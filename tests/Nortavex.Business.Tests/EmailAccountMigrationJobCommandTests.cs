using System.Collections.Specialized;
using System.Linq;
using Nortavex.Business.Job.Connectivity;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The job that moves legacy mail account settings onto connector records.
    /// </summary>
    public class EmailAccountMigrationJobCommandTests
    {
        private static readonly string[] ConnectorFields = { "ExternalConnector_ID", "ExternalConnector_BOID", "ExternalConnector_Name", "ExternalConnector_Active",
            "ExternalConnectorMail_SmtpServer", "ExternalConnectorMail_SmtpPort", "ExternalConnectorMail_SmtpAuthentication_Dimension_ID", "ExternalConnectorMail_SmtpSecureProtocol" };
        private static readonly string[] UserFields = { "ExternalConnectorUser_ID", "ExternalConnectorUser_BOID", "ExternalConnectorUser_Username", "ExternalConnectorUser_ExternalConnector_ID",
            "ExternalConnectorUser_User_ID", "ExternalConnectorUser_EmailAccount_ID", "ExternalConnectorUser_PasswordEncrypted", "ExternalConnectorUser_PasswordSalt",
            "ExternalConnectorUser_Active", "ExternalConnectorUser_CustomInteger01" };

        private static string SqlType(string field) =>
            field.EndsWith("BOID") || field.EndsWith("Port") || field.EndsWith("Protocol") || field.EndsWith("Integer01") ? "int" : field.EndsWith("_ID") ? "bigint" : field.EndsWith("Active") ? "bit" : "nvarchar";

        [Fact]
        public void AccountWithOnlyAnSmtpServerBecomesAUserOfTheSmtpConnector()
        {
            var application = Program.Join().Application;
            var start = application.StartItem;
            // ClientStart sets its own start item, which the application takes only in place of none.
            application.InitializedStartItem(null);
            try
            {
                var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid" }
                    .Concat(ConnectorFields.Select(f => "terpExternalConnectors." + f)).Concat(UserFields.Select(f => "terpExternalConnectorsUsers." + f)).ToArray(),
                    LicenseState.Unknown, typeof(BusinessItem));
                // The SMTP connector and the two connector user types, as plain items of their tables.
                ClientStart.BusinessObject(portal.GetItemIDbyGUID(Constants.Connectivity.Objects.SmtpConnector.Guid), Constants.Connectivity.Objects.SmtpConnector.Guid, "", "terpExternalConnectors",
                    ConnectorFields.Select(f => (f, SqlType(f), false)).ToArray());
                foreach (var user in new[] { Constants.Connectivity.Objects.SmtpConnectorUser, Constants.Connectivity.Objects.Pop3ConnectorUser })
                    ClientStart.BusinessObject(portal.GetItemIDbyGUID(user.Guid), user.Guid, "", "terpExternalConnectorsUsers", UserFields.Select(f => (f, SqlType(f), false)).ToArray());
                // The SMTP connector's job is set up, the drop folder's is not.
                LoggedInPortal.Rows("Dimension_Code='Connector.EmailProtocols.Smtp'", "Found", 1L);
                // Anna's account sends through an SMTP server and has no POP server.
                LoggedInPortal.Rows("SELECT * FROM terpEmailAccounts", "EmailAccount_ID, EmailAccount_Item_ID, EmailAccount_Email, EmailAccount_Username, EmailAccount_Active, EmailAccount_POPServer, " +
                    "EmailAccount_SMTPServer, EmailAccount_SMTPPort, EmailAccount_SMTPAuthentication_Dimension_ID, EmailAccount_SMTPSecureProtocol, EmailAccount_SpamLifetime, " +
                    "EmailAccount_PasswordHash, EmailAccount_Salt",
                    5L, 11L, "anna@example.org", "anna", true, "", "smtp.example.org", 587L, 0L, 1L, 30L, "c2VjcmV0", "c2FsdA==");
                // The job entry stays running while the job reports its progress.
                LoggedInPortal.Rows("SELECT JobEngineEntry_Status_Dimension_ID FROM terpJobEngineEntries", "JobEngineEntry_Status_Dimension_ID", OblaTec.BW2Browser.JobEngine.JobStatus.ID.Running);
                var job = new EmailAccountMigrationJobCommand();
                job.Init(portal, 1, 1, "", false, "", new NameValueCollection());

                job.OnExecute();

                // Anna's connector user is of the SMTP connector's user type, the connector's own.
                var users = LoggedInPortal.Statements.Where(s => s.StartsWith("SQL INSERT INTO terpExternalConnectorsUsers (")).ToList();
                Assert.Single(users);
                Assert.Contains($"_Items.Item_ID}}], {portal.GetItemIDbyGUID(Constants.Connectivity.Objects.SmtpConnectorUser.Guid)}, @1, [{{ResultSet.", users[0]);
            }
            finally
            {
                application.InitializedStartItem(start);
            }
        }
    }
}
