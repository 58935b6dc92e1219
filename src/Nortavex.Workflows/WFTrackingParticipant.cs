/*
 * Tracks workflow activity state records, keeping the id of the activity in the latest record. It
 * also notes when a Delay activity is seen, along with its Duration argument.
 * GetActivityQueryState builds an ActivityStateQuery for one named activity, which can narrow
 * which records reach Track.
 */
using System;
using System.Activities.Tracking;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Workflows
{
    class WFTrackingParticipant : TrackingParticipant
    {
        /// <summary>
        /// This is overwritten by each activity state record, so it holds the id from the most
        /// recent one received.
        /// </summary>
        public string currentActivityId { get; set; }

        public TimeSpan DelayDuration { get; private set; }

        /// <summary>
        /// Only ever set to true in this class, so once a Delay is seen it stays true for the
        /// participant's lifetime.
        /// </summary>
        public bool IsDelay { get; private set; }

        /// <summary>
        /// Records other than ActivityStateRecord are ignored.
        /// </summary>
        protected override void Track(TrackingRecord record, TimeSpan timeout)
        {

            if (record is ActivityStateRecord)
            {
                var activity = record as ActivityStateRecord;

                currentActivityId = activity.Activity.Id;
                if (activity.Activity.TypeName == "System.Activities.Statements.Delay")
                {
                    IsDelay = true;
                    // The lookup and cast need the record to carry a Duration argument of type
                    // TimeSpan. If it is absent, the dictionary indexer throws.
                    DelayDuration = (TimeSpan)activity.Arguments["Duration"];
                }
            }
        }

        /// <summary>
        /// The query matches the Executing and Closed states only. Null name lists are skipped, and
        /// duplicates are dropped, so ["Amount","Amount","Id"] adds Amount and Id once each.
        /// </summary>
        public TrackingQuery GetActivityQueryState(string activityName, List<string> argumentNames, List<string> variablesNames)
        {
            ActivityStateQuery userInteractionActivityQuery = new ActivityStateQuery
            {
                ActivityName = activityName,
                States = { ActivityStates.Executing, ActivityStates.Closed }
            };

            if (argumentNames != null)
            {
                argumentNames.Distinct().ToList().ForEach(arg=>
                {userInteractionActivityQuery.Arguments.Add(arg);});
            }

            if (variablesNames != null)
            {
                variablesNames.Distinct().ToList().ForEach(v =>
                { userInteractionActivityQuery.Variables.Add(v); });
            }

            return userInteractionActivityQuery;
        }
    }
}
