/*
 * Imports one solution's role security settings, each a role and security group pair with allow
 * flags and conditions for create, read, export, edit and delete. Execute reads the source table
 * into RoleSecurityData objects, serializes them to XML and embeds that XML in a SQL batch added
 * to the script. The batch makes new items for new pairs, updates pairs that already exist,
 * deletes pairs missing from the source and leaves overridden settings alone. It then returns the
 * ids it kept, and a write mutation is added for those ids.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.ImportSolution
{
    internal class RoleSecuritySettingsImporter : IRoleSecuritySettingsImporter
    {
        /// <summary>
        /// Source column names. The role and group guid columns, the create, read, edit and delete
        /// flags and their conditions are read from every row; the export pair is read only when
        /// the source has those columns.
        /// </summary>
        private const string FieldNameForRoleGuid = "RoleSecurity_Role_Guid";
        private const string FieldNameForSecurityGroupGuid = "RoleSecurity_SecurityGroup_Guid";
        private const string FieldNameForAllowCreate = "RoleSecurity_AllowCreate";
        private const string FieldNameForAllowCreateCondition = "RoleSecurity_AllowCreateCondition";
        private const string FieldNameForAllowRead = "RoleSecurity_AllowRead";
        private const string FieldNameForAllowReadCondition = "RoleSecurity_AllowReadCondition";
        private const string FieldNameForAllowExport = "RoleSecurity_AllowExport";
        private const string FieldNameForAllowExportCondition = "RoleSecurity_AllowExportCondition";
        private const string FieldNameForAllowEdit = "RoleSecurity_AllowEdit";
        private const string FieldNameForAllowEditCondition = "RoleSecurity_AllowEditCondition";
        private const string FieldNameForAllowDelete = "RoleSecurity_AllowDelete";
        private const string FieldNameForAllowDeleteCondition = "RoleSecurity_AllowDeleteCondition";

        /// <summary>
        /// solutionGuid limits which existing settings the batch can update or delete. bOId is the
        /// business object id given to new items and to the write mutation. sessionId is stamped on
        /// new items as their creation and mutation session.
        /// </summary>
        public void Execute(DBScript script, Table source, long bOId, string solutionGuid, long sessionId)
        {
            // A null condition becomes an empty string here, and nullif in the SQL turns it back
            // into NULL, so null and empty conditions are stored alike. Missing export columns
            // give AllowExport false and an empty condition. Convert.ToBoolean fails on a value it
            // cannot convert, which stops the whole import.
            var data = source.GetTableRows().Select(i => new RoleSecurityData
            {
                RoleGuid = i[FieldNameForRoleGuid].ToString(),
                SecurityGroupGuid = i[FieldNameForSecurityGroupGuid].ToString(),
                AllowCreate = Convert.ToBoolean(i[FieldNameForAllowCreate]),
                AllowCreateCondition = (i[FieldNameForAllowCreateCondition] ?? string.Empty).ToString(),
                AllowRead = Convert.ToBoolean(i[FieldNameForAllowRead]),
                AllowReadCondition = (i[FieldNameForAllowReadCondition] ?? string.Empty).ToString(),
                AllowExport = source.Columns[FieldNameForAllowExport] ? Convert.ToBoolean(i[FieldNameForAllowExport]) : false,
                AllowExportCondition = source.Columns[FieldNameForAllowExportCondition] ? (i[FieldNameForAllowExportCondition] ?? string.Empty).ToString() : string.Empty,
                AllowEdit = Convert.ToBoolean(i[FieldNameForAllowEdit]),
                AllowEditCondition = (i[FieldNameForAllowEditCondition] ?? string.Empty).ToString(),
                AllowDelete = Convert.ToBoolean(i[FieldNameForAllowDelete]),
                AllowDeleteCondition = (i[FieldNameForAllowDeleteCondition] ?? string.Empty).ToString()
            }).ToList();
            // The SQL reads the XML at ArrayOfRoleSecurityData/RoleSecurityData with one child per
            // property, so the root and property names produced here must stay as they are.
            var xmlData = XmlSerializationExtensions.Serialize(data, true);
            // SQL Server refuses a utf-8 declaration in the Unicode literal N'{0}', so the XML goes
            // in without its declaration.
            xmlData = xmlData.Substring(xmlData.IndexOf("?>") + 2);

            // The batch runs in steps. #SourceTable holds the imported pairs with uppercased
            // guids. #TargetTable holds the existing settings of this solution's security groups.
            // The first merge makes an item for each source pair with no existing setting whose
            // guids both resolve in tbw2Items, and adds it to #TargetTable. #UpdateTable then
            // marks target pairs present in the source with IsDeleted 0 and all others with
            // IsDeleted 1, skipping overridden items. Last, the batch deletes items and settings
            // marked 1 and inserts or updates the rest.
            string template = @"
declare @xmlData xml = cast(N'{0}' as xml);
declare @solutionGuid varchar(36) = '{1}';
declare @sessionId int = {2};
declare @BOId int = {3};

-----

if object_id('tempdb..#SourceTable') is not null
	drop table #SourceTable;

select 
	IsDeleted = cast(0 as bit),
	RoleGuid = upper(x.value('RoleGuid[1]', 'varchar(36)')),
	SecurityGroupGuid = upper(x.value('SecurityGroupGuid[1]', 'varchar(36)')),
	AllowCreate = x.value('AllowCreate[1]', 'bit'),
	AllowCreateCondition = nullif(x.value('AllowCreateCondition[1]', 'nvarchar(max)'), ''),
	AllowRead = x.value('AllowRead[1]', 'bit'),
	AllowReadCondition = nullif(x.value('AllowReadCondition[1]', 'nvarchar(max)'), ''),
	AllowExport = x.value('AllowExport[1]', 'bit'),
	AllowExportCondition = nullif(x.value('AllowExportCondition[1]', 'nvarchar(max)'), ''),
	AllowEdit = x.value('AllowEdit[1]', 'bit'),
	AllowEditCondition = nullif(x.value('AllowEditCondition[1]', 'nvarchar(max)'), ''),
	AllowDelete = x.value('AllowDelete[1]', 'bit'),
	AllowDeleteCondition = nullif(x.value('AllowDeleteCondition[1]', 'nvarchar(max)'), '')
into #SourceTable
from @xmlData.nodes('ArrayOfRoleSecurityData/RoleSecurityData') f(x)

if object_id('tempdb..#TargetTable') is not null
	drop table #TargetTable;

select 
	RoleGuid = ri.Item_Guid,
	SecurityGroupGuid = sgi.Item_Guid,
	t.*
into #TargetTable
from [dbo].[tbw2RolesSecuritySettings] t
join tbw2SecurityGroups sg on 
	sg.SecurityGroup_ID = t.RoleSecurity_SecurityGroup_ID and
	sg.SecurityGroup_BusinessSolution_Guid = @solutionGuid
join tbw2Items ri on ri.Item_ID = t.RoleSecurity_Role_ID
join tbw2Items sgi on sgi.Item_ID = t.RoleSecurity_SecurityGroup_ID;

merge [dbo].[tbw2Items] as Items
using (
	select 
		s.RoleGuid, 
		s.SecurityGroupGuid, 
		t.[RoleSecurity_ID], 
		RoleSecurity_BOID = @BOId,
		RoleSecurity_Role_ID = ri.Item_ID,
		RoleSecurity_SecurityGroup_ID = sgi.Item_ID,
		[RoleSecurity_AllowCreate] = s.AllowCreate,
		[RoleSecurity_AllowCreateCondition] = s.AllowCreateCondition,
		[RoleSecurity_AllowRead] = s.AllowRead,
		[RoleSecurity_AllowReadCondition] = s.AllowReadCondition,
		[RoleSecurity_AllowExport] = s.AllowExport,
		[RoleSecurity_AllowExportCondition] = s.AllowExportCondition,
		[RoleSecurity_AllowEdit] = s.AllowEdit,
		[RoleSecurity_AllowEditCondition] = s.AllowEditCondition,
		[RoleSecurity_AllowDelete] = s.AllowDelete,
		[RoleSecurity_AllowDeleteCondition] = s.AllowDeleteCondition
	from #SourceTable s
	join tbw2Items ri on ri.Item_Guid = s.RoleGuid
	join tbw2Items sgi on sgi.Item_Guid = s.SecurityGroupGuid
	left join #TargetTable t on 
		t.RoleGuid = s.RoleGuid and
		t.SecurityGroupGuid = s.SecurityGroupGuid
	where t.[RoleSecurity_ID] is null
	) as NewItems
on (Items.Item_ID = NewItems.[RoleSecurity_ID])
when not matched then
	insert (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID)
	values (NEWID(), NewItems.RoleSecurity_BOID, @sessionId, @sessionId)
	output 
		NewItems.RoleGuid, 
		NewItems.SecurityGroupGuid,
		inserted.Item_ID, 
		inserted.Item_BOID,
		NewItems.RoleSecurity_Role_ID,
		NewItems.RoleSecurity_SecurityGroup_ID,
		NewItems.[RoleSecurity_AllowCreate],
		NewItems.[RoleSecurity_AllowCreateCondition],
		NewItems.[RoleSecurity_AllowRead],
		NewItems.[RoleSecurity_AllowReadCondition],
		NewItems.[RoleSecurity_AllowExport],
		NewItems.[RoleSecurity_AllowExportCondition],
		NewItems.[RoleSecurity_AllowEdit],
		NewItems.[RoleSecurity_AllowEditCondition],
		NewItems.[RoleSecurity_AllowDelete],
		NewItems.[RoleSecurity_AllowDeleteCondition]
	into #TargetTable;

if object_id('tempdb..#UpdateTable') is not null
    drop table #UpdateTable;

select *
into #UpdateTable
from (
	select 
		t.RoleGuid,
		t.SecurityGroupGuid,
		t.RoleSecurity_ID,
		t.RoleSecurity_BOID,
		t.RoleSecurity_Role_ID,
		t.RoleSecurity_SecurityGroup_ID,
		RoleSecurity_AllowCreate = s.AllowCreate,
		RoleSecurity_AllowCreateCondition = s.AllowCreateCondition,
		RoleSecurity_AllowRead = s.AllowRead,
		RoleSecurity_AllowReadCondition = s.AllowReadCondition,
		RoleSecurity_AllowExport = s.AllowExport,
		RoleSecurity_AllowExportCondition = s.AllowExportCondition,
		RoleSecurity_AllowEdit = s.AllowEdit,
		RoleSecurity_AllowEditCondition = s.AllowEditCondition,
		RoleSecurity_AllowDelete = s.AllowDelete,
		RoleSecurity_AllowDeleteCondition = s.AllowDeleteCondition,
		IsDeleted = 0
	from #TargetTable t
	join #SourceTable s on 
		s.RoleGuid = t.RoleGuid and
		s.SecurityGroupGuid = t.SecurityGroupGuid
	join tbw2Items i on i.Item_ID = t.[RoleSecurity_ID]
	left join [tbw2BusinessObjectSettings] o on o.[BusinessObjectSetting_Item_Guid] = i.Item_Guid
	where isnull(o.[BusinessObjectSetting_Overridden], 0) = 0
	union all
	select 
		t.*,
		IsDeleted = 1
	from #TargetTable t
	left join #SourceTable s on 
		s.RoleGuid = t.RoleGuid and
		s.SecurityGroupGuid = t.SecurityGroupGuid
	join tbw2Items i on i.Item_ID = t.[RoleSecurity_ID]
	left join [tbw2BusinessObjectSettings] o on o.[BusinessObjectSetting_Item_Guid] = i.Item_Guid
	where 
		s.RoleGuid is null and
		isnull(o.[BusinessObjectSetting_Overridden], 0) = 0
	) u;

delete i
from tbw2Items i
join #UpdateTable d on 
    d.RoleSecurity_ID = i.Item_ID and
    d.IsDeleted = 1;

merge [dbo].[tbw2RolesSecuritySettings] as t
using (
    select * from #UpdateTable
	) s
on (t.RoleSecurity_ID = s.RoleSecurity_ID)
when not matched then
	insert (
		[RoleSecurity_ID], 
		[RoleSecurity_BOID],
		[RoleSecurity_Role_ID],
		[RoleSecurity_SecurityGroup_ID],
		[RoleSecurity_AllowCreate],
		[RoleSecurity_AllowCreateCondition],
		[RoleSecurity_AllowRead],
		[RoleSecurity_AllowReadCondition],
		[RoleSecurity_AllowExport],
		[RoleSecurity_AllowExportCondition],
		[RoleSecurity_AllowEdit],
		[RoleSecurity_AllowEditCondition],
		[RoleSecurity_AllowDelete],
		[RoleSecurity_AllowDeleteCondition])
	values (
		s.[RoleSecurity_ID], 
		s.[RoleSecurity_BOID],
		s.[RoleSecurity_Role_ID],
		s.[RoleSecurity_SecurityGroup_ID],
		s.[RoleSecurity_AllowCreate],
		s.[RoleSecurity_AllowCreateCondition],
		s.[RoleSecurity_AllowRead],
		s.[RoleSecurity_AllowReadCondition],
		s.[RoleSecurity_AllowExport],
		s.[RoleSecurity_AllowExportCondition],
		s.[RoleSecurity_AllowEdit],
		s.[RoleSecurity_AllowEditCondition],
		s.[RoleSecurity_AllowDelete],
		s.[RoleSecurity_AllowDeleteCondition])
when matched and s.IsDeleted = 0  then
	update set 
		[RoleSecurity_AllowCreate] = s.[RoleSecurity_AllowCreate],
		[RoleSecurity_AllowCreateCondition] = s.[RoleSecurity_AllowCreateCondition],
		[RoleSecurity_AllowRead] = s.[RoleSecurity_AllowRead],
		[RoleSecurity_AllowReadCondition] = s.[RoleSecurity_AllowReadCondition],
		[RoleSecurity_AllowExport] = s.[RoleSecurity_AllowExport],
		[RoleSecurity_AllowExportCondition] = s.[RoleSecurity_AllowExportCondition],
		[RoleSecurity_AllowEdit] = s.[RoleSecurity_AllowEdit],
		[RoleSecurity_AllowEditCondition] = s.[RoleSecurity_AllowEditCondition],
		[RoleSecurity_AllowDelete] = s.[RoleSecurity_AllowDelete],
		[RoleSecurity_AllowDeleteCondition] = s.[RoleSecurity_AllowDeleteCondition]
when matched and s.IsDeleted = 1 then 
	delete;

select 
    Item_ID = RoleSecurity_ID 
from #UpdateTable 
where IsDeleted = 0";

            // The template's placeholders are the XML, the solution guid, the session id and the
            // business object id. Single quotes in the two strings are doubled because each one is
            // placed inside a quoted SQL literal; the two ids are numbers and go in unquoted.
            script.AddSelect("item", string.Format(template, xmlData?.Replace("'", "''"), solutionGuid?.Replace("'", "''"), sessionId, bOId));
            // The placeholder refers to the Item_ID column of the "item" result set added above.
            // Example: the source holds pairs A and B, and the database holds pairs A and C. Then
            // B gets a new item, A is updated, C is deleted, and the ids of A and B come back.
            script.AddWriteMutation("[{ForEach.ResultSet.item.Item_ID}]", bOId);
        }
    }
}
