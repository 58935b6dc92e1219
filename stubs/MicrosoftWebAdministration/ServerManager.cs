// Stand-in for Microsoft.Web.Administration.ServerManager (no registry serves it): the sites and
// application pools of an IIS applicationHost.config file, saved back by CommitChanges.
using System;
using System.Configuration;
using System.IO;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ServerManager : IDisposable
    {
        private const string PathVariable = "IIS_APPLICATIONHOST_CONFIG";
        private const string PathSetting = "Microsoft.Web.Administration.ApplicationHostConfig";

        private readonly string path;
        private readonly XDocument document;

        /// <summary>
        /// The real ServerManager opens the local IIS server's own configuration; this stub loads
        /// whatever file the variable or app setting names, and throws when neither is set.
        /// </summary>
        public ServerManager()
        {
            path = Environment.GetEnvironmentVariable(PathVariable);
            if (string.IsNullOrEmpty(path))
            {
                path = ConfigurationManager.AppSettings[PathSetting];
            }

            if (string.IsNullOrEmpty(path))
            {
                throw new InvalidOperationException($"No applicationHost.config is set: set {PathVariable} or the app setting {PathSetting}.");
            }

            document = XDocument.Load(path);
            var host = document.Root?.Element("system.applicationHost")
                ?? throw new InvalidDataException($"{path} holds no system.applicationHost section.");
            Sites = new SiteCollection(host.Element("sites"));
            ApplicationPools = new ApplicationPoolCollection(host.Element("applicationPools"));
        }

        public SiteCollection Sites { get; }

        public ApplicationPoolCollection ApplicationPools { get; }

        public void CommitChanges()
        {
            document.Save(path);
        }

        public void Dispose()
        {
        }
    }
}
