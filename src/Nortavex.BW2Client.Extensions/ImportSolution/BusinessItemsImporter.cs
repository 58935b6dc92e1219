/*
 * Reads a given number of business-object data tables from a binary stream into a database script.
 * Each table starts with a business-object GUID string. Unknown GUIDs are logged and passed to the
 * portal's skip routine. GUIDs with an importer registered in the container under that key go to
 * that importer, and all others go to the portal's standard table import.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using System.IO;

namespace Nortavex.BW2Client.Extensions.ImportSolution
{
    class BusinessItemsImporter : IBusinessItemsImporter
    {
        private readonly IContainerContext containerContext;
        /// <summary>
        /// One resolver is shared by every custom importer in a run, so their deferred statements
        /// are collected together.
        /// </summary>
        private readonly ReferenceResolver referenceResolver;
        
        public BusinessItemsImporter(IContainerContext containerContext)
        {
            this.containerContext = containerContext;
            referenceResolver = new ReferenceResolver();
        }

        public void Import(DBScript script, BinaryReader reader, IProgressBarProvider progressBarProvider, int count, bool isNewSolution)
        {
            for (var j = 0; j < count; j++)
            {
                var boGuid = reader.ReadString();
                if (!script.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(boGuid))
                {
                    script.Portal.Trace.Log("Skipping unknown BusinessObject data import BOGUID=" + boGuid, null);
                    script.Portal.ImportTableSkip(reader);
                    continue;
                }
                var info = script.Portal.ConfigurationInfo.BusinessObjectInfos[boGuid];
                progressBarProvider.ProgressBarText = "Importing Data: " + info.CurrentCaption;
                script.Portal.Application.DoEvents(true);
                script.AddMark("Data import object " + info.CurrentCaption + " (" + boGuid + ")");
                if (!containerContext.IsRegistered<IBusinessItemImporter>(boGuid))
                {
                    script.Portal.ImportTable(reader, script, false, info, isNewSolution, default(BusinessObjectInfo.ExportDataStyle), null);
                }
                else
                {
                    containerContext.GetItem<IBusinessItemImporter>(boGuid).Import(script, reader, referenceResolver);
                }
            }
            // Resolution runs only after every table has been read, so it sees all rows imported
            // in this call.
            referenceResolver.Resolve(script);
        }
    }
}
