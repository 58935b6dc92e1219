/*
 * Opens a workflow instance together with the definition XML of the version it was started from,
 * which comes from the versions table rather than the instance row. The static open hook queues an
 * extra select into the shared DB script, and OnAfterOpen copies that result into the string
 * property added in OnCreate.
 */
namespace Nortavex.Workflows
{
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Database;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BW2Browser.Tools;

    using System;

    internal class WorkflowInstance : BusinessItem
    {
        protected override void OnCreate()
        {
            Properties.Add("WorkflowDefinitionVersion_DefinitionXML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
        }

        public static void OnOpenItemInternal(long ItemID, OblaTec.BW2Browser.Infos.BusinessObjectInfo boi, OblaTec.BW2Browser.Database.DBScript dbs)
        {
            string sqxml = @"SELECT WorkflowDefinitionVersion_DefinitionXML " +
                            "FROM tbw2WorkflowDefinitionsVersions " +
                            "INNER JOIN tbw2WorkflowInstances ON WorkflowInstance_WorkflowDefinitionVersion_ID = WorkflowDefinitionVersion_ID " +
                            "WHERE WorkflowInstance_ID = " + ItemID;

            // The result table key is built from ItemID, so item 57 gives
            // "57_WorkflowDefinitionVersion_DefinitionXML". OnAfterOpen rebuilds the same key from
            // ID, so the two formats must stay identical.
            dbs.AddSelect(ItemID + "_WorkflowDefinitionVersion_DefinitionXML", sqxml);
            ReflectionInfo.InvokeBaseClass();
        }

        protected override void OnAfterOpen(ResultSet rs)
        {
            // Only the first row of the joined result is read.
            Table xmlTable = rs.GetTable(ID + "_WorkflowDefinitionVersion_DefinitionXML");
            Properties["WorkflowDefinitionVersion_DefinitionXML"].ManagedValue = xmlTable.GetValue(0, "WorkflowDefinitionVersion_DefinitionXML");
        }
    }
}
