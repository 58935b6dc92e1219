/*
 * Generates activities for many campaign targets of one job in batches, skipping targets the job
 * has already recorded as generated. The public GenerateActivities loads data providers through
 * the base class and sizes batches once with a trial generation. It then runs each batch in its
 * own transactional script, optionally sleeping between batches. GenerateOne both builds an
 * activity and queues an insert into terpCampaignGeneration, and GetGeneratedKeys reads those rows
 * back, so rerunning the same job continues with the targets not yet recorded. Batch limits come
 * from registry settings read by InitThrottle during construction.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Activities.Generation
{
    public class BulkGeneratorController : CampaignGeneratorController
    {
        /// <summary>
        /// Job entry id stored with each generated target and used to find targets already done; 0
        /// when the two-argument constructor is used.
        /// </summary>
        private long jobID;
        protected bool throttleGeneration;
        protected int intDBSSize;
        protected int maxBatchDataSize;  // The maximum size of the batch.
        protected int maxBatchObjectCount;  // The maximum number of objects that can be processed in one batch.
        private readonly int delaySeconds;

        public BulkGeneratorController(Portal portal, long templateID)
            : base(portal, templateID)
        {
            InitThrottle();
        }

        public BulkGeneratorController(Portal portal, long templateID, long jobID, int delaySeconds)
            : this(portal, templateID)
        {
            this.jobID = jobID;
            this.delaySeconds = delaySeconds;
        }

        /// <summary>
        /// The batch size is estimated once, from the first target that generates without error,
        /// and kept for the whole run; a loading error such as an inactive subscription ends the
        /// call before any batch runs.
        /// </summary>
        public void GenerateActivities(long[] projectAccountIds, System.Threading.CancellationToken cancelToken, Action<ProgressEventArgs> progressChanged)
        {
            // get already generated campaign targets
            List<long> alreadyGeneratedKeys = GetGeneratedKeys();
            // exclude them from processing
            IReadOnlyList<IDataProvider> dataProviders = GetDataForTargetAcconts(projectAccountIds.Except(alreadyGeneratedKeys));
            // dynamic size iteration - start

            int estimatedBatchSize = GetEstimatedBatchSize(dataProviders);
            int totalCount = dataProviders.Count;
            int processedCount = 0;
            Exception errorOccured = null;
            while (dataProviders.Any() && !cancelToken.IsCancellationRequested)
            {
                try
                {
                    GenerateActivities(dataProviders.Take(estimatedBatchSize), (count) =>
                    {
                        // Example: batch size 5 with two batches done gives processedCount 10, so
                        // the third item of the current batch reports 13 of totalCount.
                        int anOverallCount = (count + processedCount);
                        progressChanged?.Invoke(
                            new ProgressEventArgs(anOverallCount, totalCount,
                                string.Format("Processing item {0} from {1} items...", anOverallCount, totalCount))
                        );
                    });
                }
                catch (BW2JobCancelledException e)
                {
                    // Job cancellation is logged and rethrown at once; batches already executed
                    // are not undone here.
                    ts.Error(e, $"Cancelled by user. Processed [{processedCount}] from [{totalCount}] items, templateId [{templateSelector.Id}], template name [{templateSelector.Name}], JobId [{this.jobID}].");
                    // we do not save the error message to the journal, this exception is raised by BW2 job management

                    throw;
                }
                catch (Exception ex)
                {

                    // Other failures are remembered and the loop moves on; the failing batch's
                    // script never reaches Execute, since that runs only after every item is
                    // built.
                    ts.Error(ex, $"An error occurred during activity generation. Processed [{processedCount}], batch size [{estimatedBatchSize}], first batch item [{dataProviders.First().GetId()}], templateId [{templateSelector.Id}], template name [{templateSelector.Name}], JobId [{this.jobID}].");
                    // save the error, but do not throw - continue with the other items
                    errorOccured = ex;
                }

                // Both the counter and the list advance by the full batch size whether the batch
                // succeeded or failed, so a failing batch is not retried.
                processedCount += estimatedBatchSize;
                dataProviders = dataProviders.Skip(estimatedBatchSize).ToList();

                // Sleeping is skipped once cancellation is requested, and the loop condition
                // rechecks the token before the next batch.
                if (throttleGeneration && !cancelToken.IsCancellationRequested)
                {
                    // sleep
                    System.Threading.Thread.Sleep(TimeSpan.FromSeconds(delaySeconds));
                }
            }
            // Only the last stored error is rethrown, after every remaining batch was tried;
            // earlier ones appear only in the log.
            if (errorOccured != null)
            {
                // throw the last saved error
                throw errorOccured;
            }
            // dynamic sized iteration end
        }        
        private void GenerateActivities(IEnumerable<IDataProvider> data, Action<int> progressChanged)
        {
            List<string> serialDocumentGuids = new List<string>();
            using (DBScript dbs = portal.CreateTransactionalDBScript())
            {
                // Turns off all update events.
                dbs.AutomaticCacheUpdate = false;
                dbs.SuppressServerEvents = true;
                int processedCount = 0;
                foreach (IDataProvider targetData in data)
                {
                    GenerationResult generationResult = GenerateOne(dbs, targetData);
                    if (generationResult.DetachedSerialLetterGuids.Any())
                    {
                        serialDocumentGuids.AddRange(generationResult.DetachedSerialLetterGuids);
                    }
                    // Each item adds 50 to the script timeout, so a batch of 7 items allows 350
                    // more than the starting value.
                    dbs.Timeout += 50;
                    // Status changed event.
                    processedCount++;
                    progressChanged?.Invoke(processedCount);
                }

                // All inserts of the batch run in one transactional Execute; serial letters are
                // performed only after it returns.
                dbs.Execute();
                PerformSerialLetters(serialDocumentGuids);
            }
        }
        /// <summary>
        /// With more than one object allowed per batch, a trial generation of a target into a
        /// non-transactional script measures the batch size.
        /// </summary>
        private int GetEstimatedBatchSize(IEnumerable<IDataProvider> targets)
        {
            if (maxBatchObjectCount == 1)
            {
                return 1;
            }

            foreach (IDataProvider target in targets)
            {
                try
                {
                    //do not create transactional dbs, it will fail on serial letters
                    using (DBScript dbs = this.portal.CreateDBScript())
                    {
                        var generationResult = GenerateOne(dbs, target);  // may be expensive because of generation of attachments
                        if (generationResult.DetachedSerialLetterGuids.Count > 0)
                        {
                            // A target yielding detached serial letters forces one item per batch.
                            return 1;
                        }
                        // Example: maxBatchDataSize 65536 and an estimated size of 10000 give
                        // 65536 / 10000 + 1 = 7, which is then clamped between 1 and
                        // maxBatchObjectCount.
                        int estimatedValue = (maxBatchDataSize / dbs.EstimatedSize) + 1;
                        return Math.Max(1, Math.Min(estimatedValue, maxBatchObjectCount));  // no more than some maximum
                    }
                }
                catch (Exception e)
                {
                    // A failing target is logged and the next one tried; if none succeeds, or
                    // there are none, the exception below ends the run.
                    ts.Error(e, $"An error occurred during estimating batch size. TemplateId [{templateSelector.Id}], template name [{templateSelector.Name}], JobId [{this.jobID}].");
                }
            }
            throw new InvalidOperationException("Failed to estimate batch size. None of activities can be generated");
        }
        private GenerationResult GenerateOne(DBScript dbs, IDataProvider target)
        {
            // The template follows the language of the target's generation state, with the
            // selector's default as fallback.
            var baseState = GetGenerationState(templateSelector.TemplateBusinessObjectId, target);
            GenerationResult generationResult = CallGenerateActivity(baseState, templateSelector.GetTemplate(baseState.LanguageId), dbs);

            // create entry in campaignGeneration
            dbs.AddSQL($@"INSERT INTO [dbo].[terpCampaignGeneration] ([CampaignGeneration_JobEngineEntry_ID], [CampaignGeneration_CampaignTarget_ID]) VALUES ({jobID}, {baseState.Id})");
            return generationResult;
        }
        private void PerformSerialLetters(List<string> serialDocumentGuids)
        {
            if(serialDocumentGuids != null && serialDocumentGuids.Count > 0)
            {
                var genUtil = new GenerationUtilities();
                foreach (string docGuid in serialDocumentGuids)
                {
                    genUtil.PerfromSerialLetter(docGuid);
                }
            }
        }
        protected void InitThrottle()
        {
            // Throttled mode allows one object per batch, so GetEstimatedBatchSize returns 1
            // without a trial generation and the controller sleeps between items.
            this.throttleGeneration = Constants.Activities.Registry.UseThrottleGeneration.Value;
            if (throttleGeneration)
            {
                this.maxBatchDataSize = 1 * 1024; // Quasi many columns in DBScript
                this.maxBatchObjectCount = 1; //one object per iteration, delay will be performed in the controller
            }
            else
            {
                this.maxBatchDataSize = (Constants.Activities.Registry.GenerationDataBlockSize.Value * 1024); // Quasi many columns in DBScript
                this.maxBatchObjectCount = Constants.Activities.Registry.GenerationObjectsPerCycle.Value;
            }
        }

        /// <summary>
        /// Returns every target id recorded for the current jobID; GenerateActivities removes them
        /// from the requested ids.
        /// </summary>
        private List<long> GetGeneratedKeys()
        {
            return
                portal.GetTableNoCacheUpdate(
                    $@"SELECT CampaignGeneration_CampaignTarget_ID
FROM terpCampaignGeneration
WHERE CampaignGeneration_JobEngineEntry_ID = {jobID}").GetTableRows()
                    .Select(r => Convert.ToInt64(r["CampaignGeneration_CampaignTarget_ID"])).ToList();
        }
    }
}
