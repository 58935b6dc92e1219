/*
 * Reads and stores per-user explorer data through the portal. It builds the three-level menu from
 * the active view tree in a single recursive query, finds the user's default email account, and
 * keeps the list of business objects offered for creation. That list is loaded once into a
 * per-instance cache. Its add and remove methods write to the database first and then update the
 * cache, so the cache has to be loaded before they are used. Favourites live in a registry value
 * as a ';'-joined string of item GUIDs and are converted to and from item ids.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;

namespace Nortavex.Business.Common.Explorer
{
    internal class ExplorerRepository : IExplorerRepository
    {
        private readonly Portal portal;

        /// <summary>
        /// Lazily filled by GetUserCreateBusinessObjectIds and read by the Contains, Add and Remove
        /// methods, which expect it to be loaded already.
        /// </summary>
        private List<long> userCreateBusinessObjectIds;

        /// <summary>
        /// Ids every user gets; they seed the user's list before that user's own stored rows are
        /// appended.
        /// </summary>
        private readonly ICollection<long> generalCreateBusinessObjectIds = new long[]
        {
            Business.Constants.Accounts.Objects.Account.Id,
            Business.Constants.Activities.Objects.Email.Id,
            Business.Constants.Activities.Objects.Task.Id,
            Business.Constants.Activities.Objects.Appointment.Id
        };

        public ExplorerRepository(Portal portal)
        {
            this.portal = portal;
        }

        public async Task<ExplorerMenuInfo> GetExplorerMenu()
        {
            // The recursive query starts at the root views and joins children onto their parents,
            // so a view under an inactive parent never appears. URI is a path of padded order and
            // id segments, and sorting by it gives depth-first order with siblings ordered by
            // View_Order. Padding by 1000 gives the orders the same width, so 5 becomes 1005 and
            // 12 becomes 1012 and they sort as text in number order. TreeLevel < 4 keeps three
            // levels. The caption column is chosen by appending the user's current language to the
            // column name.
            string sql = @"
WITH tree as (
	SELECT 
		[View_ID] AS Id,
		[View_Parent_View_ID] AS ParentId,
		c.Caption_Caption" + portal.User.CurrentLanguage + @" AS Name,
		v.[View_Picturename] as Picturename,
		format(1000 + v.View_Order, 'N4') + '\' + cast(v.[View_ID] as varchar(max)) As URI,
		1 as TreeLevel,
		v.View_Overview_BusinessObject_ID,
        v.View_SecurityGroup_Guid,
        v.View_Disabling_RegistryEntry_Guid,
        v.View_CountSQL,
        v.View_Count_BusinessObject_ID
	FROM [dbo].[terpViews] v
	join terpCaptions c on c.Caption_ID = v.View_ID
	where 
		v.View_Parent_View_ID IS NULL AND
        v.View_Active = 1
	union all 
	select 
		[View_ID] AS Id,
		[View_Parent_View_ID] AS ParentId,
		c.Caption_Caption" + portal.User.CurrentLanguage + @" AS Name,
		v.[View_Picturename] as Picturename,
		t.[URI] + '\' + format(1000 + v.View_Order, 'N4') + '\' + cast(v.[View_ID] as varchar(max)) As URI,
		t.TreeLevel + 1 As TreeLevel,
		v.View_Overview_BusinessObject_ID,
        v.View_SecurityGroup_Guid,
        v.View_Disabling_RegistryEntry_Guid,
        v.View_CountSQL,
        v.View_Count_BusinessObject_ID
	FROM [dbo].[terpViews] v
	join terpCaptions c on c.Caption_ID = v.View_ID
	join tree t on t.Id = v.View_Parent_View_ID
    WHERE 
        v.View_Active = 1
	)
select *
from tree
where TreeLevel < 4
order by URI";

            ExplorerMenuInfo resultInfo = new ExplorerMenuInfo
            {
                Groups = new List<ExplorerMenuGroupInfo>(),
                Items = new List<ExplorerMenuItemInfo>()
            };

            // Running sibling positions for each level. They rely on the depth-first row order: a
            // new level-1 row restarts level 2, and a new level-2 row restarts level 3.
            int order1 = 0;
            int order2 = 0;
            int order3 = 0;

            Table table = await portal.GetTableAsync(sql);
            foreach (var row in table.GetTableRows())
            {
                int treelevel = Convert.ToInt32(row["TreeLevel"]);
                switch (treelevel)
                {
                    case 1:
                        order1++;
                        order2 = 0;
                        resultInfo.Groups.Add(new ExplorerMenuGroupInfo
                        {
                            Id = Convert.ToInt64(row["Id"]),
                            ParentId = 0,
                            SecurityGroupGuid = row["View_SecurityGroup_Guid"]?.ToString(),
                            DisablingRegistryEntryGuid = row["View_Disabling_RegistryEntry_Guid"]?.ToString(),
                            Order = order1,
                            Caption = row["Name"].ToString(),
                            IconName = row["Picturename"]?.ToString()
                        });
                        break;
                    case 2:
                        order2++;
                        order3 = 0;
                        resultInfo.Groups.Add(new ExplorerMenuGroupInfo
                        {
                            Id = Convert.ToInt64(row["Id"]),
                            ParentId = Convert.ToInt64(row["ParentId"]),
                            Order = order2,
                            SecurityGroupGuid = row["View_SecurityGroup_Guid"]?.ToString(),
                            DisablingRegistryEntryGuid = row["View_Disabling_RegistryEntry_Guid"]?.ToString(),
                            Caption = row["Name"].ToString(),
                            IconName = row["Picturename"]?.ToString()
                        });
                        break;
                    case 3:
                        order3++;
                        // A level-3 view without an overview business object produces no item, but
                        // order3 was already incremented, so item orders can skip numbers; for
                        // example, 1, 3.
                        long boId = Convert.ToInt64(row["View_Overview_BusinessObject_ID"]);
                        if (boId != 0)
                        {
                            resultInfo.Items.Add(new ExplorerMenuItemInfo
                            {
                                Id = Convert.ToInt64(row["Id"]),
                                GroupId = Convert.ToInt64(row["ParentId"]),
                                Order = order3,
                                SecurityGroupGuid = row["View_SecurityGroup_Guid"]?.ToString(),
                                DisablingRegistryEntryGuid = row["View_Disabling_RegistryEntry_Guid"]?.ToString(),
                                BusinessObjectId = boId,
                                ItemGuid = Guid.NewGuid().ToString(),
                                CountSQL = row["View_CountSQL"]?.ToString(),
                                CountBisnessObjectId = Convert.ToInt64(row["View_Count_BusinessObject_ID"])
                            });
                        }
                        break;

                }
            }

            return resultInfo;
        }


        public async Task<long?> GetUserDefaultEmailAccountId()
        {
            // TOP 1 picks a single row when several accounts are flagged as default.
            string query = $@"
select TOP 1 EmailAccount_ID
from terpEmailAccounts
where 
	EmailAccount_Item_ID = {portal.User.ID} AND
	EmailAccount_IsDefault = 1";
            Table table = await portal.GetTableAsync(query);
            if (table.RowCount < 1)
            {
                // Null means the user has no default account, and callers such as
                // ExplorerStartingService stop there.
                return null;
            }

            return table.GetValueAsInt64(0, "EmailAccount_ID");
        }

        public async Task<IEnumerable<long>> GetUserCreateBusinessObjectIds()
        {
            if (userCreateBusinessObjectIds == null)
            {
                // The cache is built only on the first call. Later calls return the same list,
                // including changes made by Add and Remove, without querying again.
                userCreateBusinessObjectIds = new List<long>(generalCreateBusinessObjectIds);

                string query = $@"
SELECT [ExplorerUserCreateActionBusinessObject_BusinessObject_ID]
FROM [terpExplorerUserCreateActionBusinessObjects]
WHERE [ExplorerUserCreateActionBusinessObject_User_ID] = {portal.User.ID}";
                Table table = await portal.GetTableAsync(query);
                userCreateBusinessObjectIds.AddRange(table.GetTableRows().Select(r => 
                    Convert.ToInt64(r["ExplorerUserCreateActionBusinessObject_BusinessObject_ID"])));
            }

            return userCreateBusinessObjectIds;
        }

        public bool ContainsInUserCreateBusinessObjectIds(long boId)
        {
            return userCreateBusinessObjectIds.Contains(boId);
        }

        public bool ContainsInGeneralCreateBusinessObjectIds(long boId)
        {
            return generalCreateBusinessObjectIds.Contains(boId);
        }

        public async Task AddUserCreateBusinessObjectId(long boId)
        {
            // The cache also holds the general ids, so asking to add one of them changes nothing.
            if (ContainsInUserCreateBusinessObjectIds(boId))
            {
                return;
            }

            using (DBScript script = portal.CreateDBScript())
            {
                // The insert is sent as a script inside a transaction that is committed when
                // Execute runs.
                script.AddCommitAllTransactionsOnExecute();
                script.AddBeginTransaction();

                string query = $@"
INSERT INTO [dbo].[terpExplorerUserCreateActionBusinessObjects](
    [ExplorerUserCreateActionBusinessObject_User_ID],
    [ExplorerUserCreateActionBusinessObject_BusinessObject_ID])
    VALUES ({portal.User.ID}, {boId})";
                script.AddSQL(query);

                script.Execute();
            }

            // The cache is updated only after Execute returns. If the script throws, the exception
            // leaves the method and the cache keeps its old state.
            userCreateBusinessObjectIds.Add(boId);
            // The database work above runs synchronously, and this await only completes the async
            // method.
            await Task.CompletedTask;
        }

        public async Task RemoveUserCreateBusinessObjectId(long boId)
        {
            if (!ContainsInUserCreateBusinessObjectIds(boId))
            {
                return;
            }

            using (DBScript script = portal.CreateDBScript())
            {
                script.AddCommitAllTransactionsOnExecute();
                script.AddBeginTransaction();

                string query = $@"
DELETE FROM [dbo].[terpExplorerUserCreateActionBusinessObjects]
WHERE 
    [ExplorerUserCreateActionBusinessObject_User_ID] = {portal.User.ID} AND
    [ExplorerUserCreateActionBusinessObject_BusinessObject_ID] = {boId}";
                script.AddSQL(query);

                script.Execute();
            }

            // Keeps the cache matching the deleted row, so the next Contains check returns false.
            userCreateBusinessObjectIds.Remove(boId);
            await Task.CompletedTask;
        }

        public async Task<IEnumerable<long>> GetUserFavoriteIds()
        {
            string favorites = Business.Constants.Common.Registry.FavoriteViews.Value;
            if (favorites.IsEmpty())
            {
                return Enumerable.Empty<long>();
            }

            // The registry value looks like "guidA;guidB"; each part is resolved to an item id
            // below.
            string[] ids = favorites.Split(';');
            if (ids.IsEmpty())
            {
                return Enumerable.Empty<long>();
            }

            // The Select is deferred, so GUID lookups run when the caller enumerates the result,
            // not here. A GUID that fails to resolve maps to 0 and is filtered out; for
            // "guidA;bad" the result is just the id of guidA.
            return await Task.FromResult(ids.Select(i =>
                {
                    try
                    {
                        return portal.GetItemIDbyGUID(i);

                    }
                    catch
                    {
                        return 0;
                    }
                })
                .Where(i => i != 0));
        }

        public async Task SetUserFavoriteIds(IEnumerable<long> ids)
        {
            // An empty input clears the registry value instead of writing a join of nothing.
            if (ids.IsEmpty())
            {
                Business.Constants.Common.Registry.FavoriteViews.Value = string.Empty;
                return;
            }

            // Duplicate ids are removed, and ids without a GUID are dropped. For [5, 5, 7] the
            // value becomes "guid5;guid7", which GetUserFavoriteIds reads back as the ids 5 and 7.
            Business.Constants.Common.Registry.FavoriteViews.Value = string.Join(";",
                ids.Distinct().Select(id => portal.TryGetItemGUIDbyID(id)).Where(i => !i.IsEmpty()));

            await Task.CompletedTask;
        }
    }
}
