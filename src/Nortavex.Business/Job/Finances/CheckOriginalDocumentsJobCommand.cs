/*
 * Links attachment documents of financial records to newly created accounting source document
 * items, at most 1000 per batch, until none are left. OnExecute calls CheckItems repeatedly. Each
 * call builds a script through CreateScript, fills the session and user IDs into the SQL and
 * returns how many rows that batch created. The SQL skips documents that already have a source
 * document row, so each batch sees only the remainder, and the loop ends when a batch returns
 * zero. Once every batch has run, the job definition's auto-create singleton flag is cleared.
 */
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using System;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Job.Finances
{
    public class CheckOriginalDocumentsJobCommand : JobCommandBase
    {
        /// <summary>
        /// Name the SQL's final select is registered under; CheckItems reads the row count back by
        /// this same key.
        /// </summary>
        private const string ItemKey = "ItemKey";
        /// <summary>
        /// Composite format string: string.Format puts the session ID in {0} and the user ID in
        /// {1}, so the SQL must hold no other braces. xact_abort rolls the whole batch back on any
        /// runtime error. MIN over the Document_ID partition keeps only one record per attachment,
        /// the lowest ID: links to records 40 and 17 keep 17. Item_ID = null never matches, so
        /// every source row is inserted. Merge, unlike insert, lets OUTPUT copy source columns
        /// beside the new Item_ID. Item_Version is finally set to the new mutation's ID.
        /// </summary>
        private const string Sql = @"
set xact_abort on

declare @sessionId INT = {0};
declare @userId int = {1};
declare @AccountingSourceDocument_BOID int =  (
	select Item_ID
	from tbw2Items 
	where Item_Guid = 'A9E4302A-0B54-4CBB-A6C9-8534E76439BC');
declare @Now datetime = getdate();
declare @InvoiceBOID int = (
	select Item_ID
	from tbw2Items 
	where Item_Guid = '342d83f4-b83c-4b0b-8815-5088b192b7e2');


declare @AccountingSourceDocuments table(
	AccountingSourceDocument_ID int,
	AccountingSourceDocument_BOID int,
	AccountingSourceDocument_Document_ID int,
	AccountingSourceDocument_Date datetime,
	AccountingSourceDocument_Name nvarchar(1000),
	AccountingSourceDocument_Type varchar(10),
	AccountingSourceDocument_Size int,
	AccountingSourceDocument_Personnel_ID int,
	AccountingSourceDocument_IsArchived bit,
	AccountingSourceDocument_Item_ID int,
	AccountingSourceDocument_Item_BOID int,
	AccountingSourceDocument_SourceItem_Date datetime,
	AccountingSourceDocument_SourceItem_Summary	nvarchar(1000));

merge [dbo].[tbw2Items] as Items
using (
select top 1000
	AccountingSourceDocument_BOID,
	AccountingSourceDocument_Document_ID,
	AccountingSourceDocument_Date,
	AccountingSourceDocument_Name,
	AccountingSourceDocument_Type,
	AccountingSourceDocument_Size,
	AccountingSourceDocument_Personnel_ID,
	AccountingSourceDocument_IsArchived,
	AccountingSourceDocument_Item_ID,
	AccountingSourceDocument_Item_BOID,
	AccountingSourceDocument_SourceItem_Date,
	AccountingSourceDocument_SourceItem_Summary
from (
	select 
		AccountingSourceDocument_BOID = @AccountingSourceDocument_BOID,
		AccountingSourceDocument_Document_ID = d.Document_ID,
		AccountingSourceDocument_Date = @Now,
		AccountingSourceDocument_Name = d.Document_Name,
		AccountingSourceDocument_Type = d.Document_Type,
		AccountingSourceDocument_Size = d.Document_Size,
		AccountingSourceDocument_Personnel_ID = d.Document_Personnel_ID,
		AccountingSourceDocument_IsArchived = d.Document_IsArchived,
		AccountingSourceDocument_Item_ID = fd.FinancialDocument_ID,
		AccountingSourceDocument_Item_BOID = fd.FinancialDocument_BOID,
		AccountingSourceDocument_SourceItem_Date = fd.FinancialDocument_Date,
		AccountingSourceDocument_SourceItem_Summary = fd.FinancialDocument_Number,
		MinFinancialDocument_ID = MIN(fd.FinancialDocument_ID) OVER (PARTITION BY d.Document_ID)
	from (
		select 
			pd.PurchaseDocument_ID as FinancialDocument_ID,
			pd.PurchaseDocument_BOID as FinancialDocument_BOID,
			pd.PurchaseDocument_Date as FinancialDocument_Date,
			pd.PurchaseDocument_Number as FinancialDocument_Number,
			pd.PurchaseDocument_DateDelete as FinancialDocument_DateDelete
		from terpPurchaseDocuments pd
		where pd.PurchaseDocument_BOID = @InvoiceBOID
		union all
		select 
			fd.FinancialDocument_ID,
			fd.FinancialDocument_BOID,
			fd.FinancialDocument_Date, 
			cast(fd.FinancialDocument_Number as nvarchar(1000)),
			cast(null as datetime)
		from terpFinancialDocuments fd
		) fd
	join [dbo].[terpDocumentsLinks] dl on 
		dl.DocumentLink_Item_ID = fd.FinancialDocument_ID
	join [dbo].[terpDocuments] d on 
		d.Document_ID = dl.DocumentLink_Document_ID and 
		d.Document_IsAttachment = 1
	left join terpAccountingSourceDocuments asd on asd.AccountingSourceDocument_Document_ID = d.Document_ID
	where fd.FinancialDocument_DateDelete is null and asd.AccountingSourceDocument_ID is null 
		) as i
	where i.MinFinancialDocument_ID = i.AccountingSourceDocument_Item_ID
	) as i
on (Items.Item_ID = cast(null as int))
when not matched then
	insert (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID)
	values (NEWID(), i.AccountingSourceDocument_BOID, @sessionId, @sessionId)
	output 
		inserted.Item_ID, 
		i.*
	into @AccountingSourceDocuments;

insert into terpAccountingSourceDocuments
select * from @AccountingSourceDocuments

INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID) 
select 
	AccountingSourceDocument_ID,
	AccountingSourceDocument_BOID,
	@sessionId,
	0,
	0,
	@userId
from @AccountingSourceDocuments

update i
set i.Item_Version = m.Mutation_ID
from @AccountingSourceDocuments s
join tbw2Items i on i.Item_ID = s.AccountingSourceDocument_ID
join tbw2Mutations m on m.Mutation_Item_ID = i.Item_ID

select AccountingSourceDocument_ID
from @AccountingSourceDocuments";

        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                UpdateJob("Started checking Original Documents (attachments)...", -1, -1, -1, 0, JobNotificationIcon.ID.OK);

                // The first batch runs before the loop so its count can be reported at progress
                // 10.
                var checkResult = CheckItems();

                var allCheckedCount = checkResult;

                UpdateJob(
                    $"Checked Original Documents for {checkResult} items",
                    -1,
                    -1,
                    -1,
                    10,
                    JobNotificationIcon.ID.OK);

                // Only a batch that creates no rows ends the loop; each non-empty batch shrinks
                // the remainder because processed documents are filtered out by the SQL. An
                // exception in a later batch goes to the catch with earlier batches already
                // committed.
                while (checkResult > 0)
                {
                    checkResult = CheckItems();
                    allCheckedCount += checkResult;
                }

                // Reached only after every batch succeeded, so a failing batch leaves the flag
                // unchanged.
                var jobDef = this.Portal.OpenItem(this.JobDefintion_ID);
                try
                {
                    jobDef.Properties["ProcessorJob_AutoCreateSingleton"].Value = false;
                    jobDef.SaveAndClose();
                }
                finally
                {
                    // Closes the item when SaveAndClose threw before closing it.
                    if (jobDef != null && !jobDef.IsClosed)
                    {
                        jobDef.Close();
                    }
                }

                UpdateJob(
                    $"Completed checking Original Documents for {allCheckedCount} items",
                    -1,
                    -1,
                    -1,
                    100,
                    JobNotificationIcon.ID.OK);
            }
            catch (Exception e)
            {
                // The error is only reported on the job; OnExecute returns without rethrowing.
                UpdateJob(
                    "Thrown exception: \"" + e.Message + "\" on checking: ",
                    -1,
                    -1,
                    -1,
                    -1,
                    JobNotificationIcon.ID.Error);
            }
        }


        /// <summary>
        /// Runs one batch in a fresh script and returns the number of new source document IDs
        /// selected at the end of the SQL, at most 1000.
        /// </summary>
        private int CheckItems()
        {
            using (var script = CreateScript())
            {
                script.AddSelect(
                    ItemKey,
                    string.Format(Sql,
                        this.Portal.SessionID,
                        this.Portal.User.ID));

                return script.Execute().GetRowCount(ItemKey);
            }
        }

        /// <summary>
        /// Builds the script for one batch: it runs on the server, begins a transaction that is
        /// committed when the script executes, and skips the automatic cache update.
        /// </summary>
        private DBScript CreateScript()
        {
            var dbScript = this.Portal.CreateDBScript();

            dbScript.ExecuteOnServer = true; //leaning resources on the server to decrease load
            dbScript.BlockSize = 1000 * 10;

            // The script as a whole may run one hour; the per-command limit is derived from the
            // same value.
            int oneHourMilliseconds = 1000 * 60 * 60;
            dbScript.Timeout = oneHourMilliseconds;
            dbScript.AddCommandTimeout(oneHourMilliseconds / 6);  //10 minutes

            dbScript.AddBeginTransaction();
            dbScript.AddCommitAllTransactionsOnExecute();
            dbScript.AutomaticCacheUpdate = false;

            return dbScript;
        }
    }
}
