/*
 * Base for a named set of customization steps. Subclasses add steps to the list, and Apply runs
 * them against the portal inside a cancellable background process. Steps are grouped by Id.
 * Business-object steps sharing an Id are applied to one definition opened for writing, saved once
 * and then rechecked from a fresh read-only copy. Business-item steps are opened, changed, saved
 * and rechecked one at a time. Results come back in order, with a final Failed entry added when
 * the user cancels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.SystemSolution;
using Portal = OblaTec.BW2Browser.Portal;

namespace Nortavex.BW2Client.Extensions.Customizations
{
    public abstract class PortalCustomization : IPortalCustomization
    {
        /// <summary>
        /// Its item ID is resolved on each open and passed alongside the definition Id when opening
        /// BusinessObjectBase items.
        /// </summary>
        private const string BusinessObjectGuid = "6757bd16-bb73-4418-96b9-0371e087edee";

        protected readonly Portal portal;
        /// <summary>
        /// Filled by subclasses. Its order decides the order of groups and of steps within a group,
        /// and a step implementing neither step interface makes Apply throw.
        /// </summary>
        protected readonly List<ICustomizationStep> steps;

        public abstract string Name { get; }

        protected PortalCustomization(Portal portal)
        {
            this.portal = portal;
            steps = new List<ICustomizationStep>();
        }

        /// <summary>
        /// Names the assembly of the concrete subclass, because GetType returns the runtime type.
        /// </summary>
        public string Source => GetType().Assembly.GetName().Name;

        public IReadOnlyList<ApplyCustomizationResult> Apply(BusinessItem bi)
        {
            var results = new List<ApplyCustomizationResult>();

            // IsAllowCancel lets the user request cancellation. The token is checked between
            // groups here and after each applied step inside the per-object methods.
            var settings = new BackgroundProcessSettings {IsAllowCancel = true};
            bi.ExecuteAsBackgroundProcess(settings, backgroundProcess =>
            {
                var totalSteps = steps.Count;
                var processedSteps = 0;
                // grouping to reduce the number of open/save rounds
                foreach (var stepGroup in steps.GroupBy(x => x.Id))
                {
                    // Counted before the group runs, so every progress message in a group already
                    // includes that group. Example: groups of 3 and 2 steps report 3 of 5 and then
                    // 5 of 5.
                    processedSteps += stepGroup.Count();
                    // The first step decides how the whole group is handled. Cast then requires
                    // every step with that Id to be of the same kind, or it throws.
                    var firstStep = stepGroup.First();

                    if (firstStep is IBusinessObjectCustomizationStep)
                    {
                        var boSteps = stepGroup.Cast<IBusinessObjectCustomizationStep>().ToList();
                        results.AddRange(ApplyToBusinessObject(stepGroup.Key, boSteps, backgroundProcess.CancellationToken,
                            args =>
                            {
                                backgroundProcess.OnProgressChanged(new ProgressEventArgs(processedSteps, totalSteps,
                                    args.Message));
                            }));
                    }
                    else if (firstStep is IBusinessItemCustomizationStep)
                    {
                        // Item steps are not batched even when they share an Id; each one opens,
                        // saves and verifies its item separately.
                        foreach (var biStep in stepGroup.Cast<IBusinessItemCustomizationStep>())
                        {
                            results.Add(ApplyToBusinessItem(biStep, args =>
                            {
                                backgroundProcess.OnProgressChanged(new ProgressEventArgs(processedSteps, totalSteps,
                                    args.Message));
                            }));
                        }
                    }
                    else
                    {
                        // Reached for a step that implements neither step interface.
                        throw new NotImplementedException("Customization step type is not supported.");
                    }

                    // Checked only after a whole group finishes, so the group in progress is still
                    // saved and verified before the loop stops.
                    if (backgroundProcess.CancellationToken.IsCancellationRequested)
                    {
                        results.Add(new ApplyCustomizationResult(ApplyCustomizationStatus.Failed, "Cancelled by user"));
                        break;
                    }
                }
            });

            return results;
        }

        private IReadOnlyList<ApplyCustomizationResult> ApplyToBusinessObject(long boid,
            IReadOnlyList<IBusinessObjectCustomizationStep> steps,
            System.Threading.CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            var results = new List<ApplyCustomizationResult>();

            var stepsToVerify = new List<IBusinessObjectCustomizationStep>();
            // Opened once for all steps of the group so that they share one save.
            var bo = portal.OpenTypedItem<BusinessObjectBase>(boid, portal.GetItemIDbyGUID(BusinessObjectGuid),
                BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                foreach (var step in steps)
                {
                    progressChange?.Invoke(new ProgressEventArgs(0, FormatStep(step)));

                    // A step that is already applied succeeds without changes and is not rechecked
                    // later.
                    if (step.IsApplied(bo))
                    {
                        results.Add(new ApplyCustomizationResult(ApplyCustomizationStatus.Success, FormatStep(step)));
                    }
                    else if (!step.CanApply(bo))
                    {
                        results.Add(new ApplyCustomizationResult(ApplyCustomizationStatus.Failed,
                            "Precondition failed: " + FormatStep(step)));
                    }
                    else
                    {
                        step.Apply(bo);
                        stepsToVerify.Add(step);
                        // Checked only after a step changed the object. The steps applied so far
                        // are still saved and verified below.
                        if (cancellationToken.IsCancellationRequested)
                        {
                            break;
                        }
                    }
                }

                // Runs after all steps. An exception from any step skips the save, and the finally
                // block still closes the object.
                bo.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(bo);
            }

            // Checked after the save and before verification. An invalid definition stops the
            // whole run with an exception instead of producing per-step results.
            if (portal.ConfigurationInfo.BusinessObjectInfos[boid].Invalid)
            {
                throw new Exception($"Business object {boid} is invalid after applying customizations");
            }

            results.AddRange(CheckStepsAreApplied(boid, stepsToVerify, cancellationToken, progressChange));
            return results;
        }

        private IReadOnlyList<ApplyCustomizationResult> CheckStepsAreApplied(long boid,
            IReadOnlyList<IBusinessObjectCustomizationStep> steps,
            System.Threading.CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            var results = new List<ApplyCustomizationResult>();

            // Reopened read-only so the check sees what was saved rather than the edited copy that
            // was just closed.
            var bo = portal.OpenTypedItem<BusinessObjectBase>(boid, portal.GetItemIDbyGUID(BusinessObjectGuid),
                BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                foreach (var step in steps)
                {
                    if (step.IsApplied(bo))
                    {
                        results.Add(new ApplyCustomizationResult(ApplyCustomizationStatus.Success,
                            FormatStep(step)));
                    }
                    else
                    {
                        results.Add(new ApplyCustomizationResult(ApplyCustomizationStatus.Failed,
                            "Step applied but verification failed: " + FormatStep(step)));
                    }

                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(bo);
            }

            return results;
        }

        private ApplyCustomizationResult ApplyToBusinessItem(IBusinessItemCustomizationStep step,
            Action<ProgressEventArgs> progressChange)
        {
            // Step.Id is used as an item ID here, and the item's own business object ID is looked
            // up to build the unique ID.
            var uId = new Nortavex.ObjectModel.ItemUniqueId(step.Id, portal.GetItemBOID(step.Id));
            var businessItem = portal.OpenItem(uId, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                progressChange?.Invoke(new ProgressEventArgs(0, FormatStep(step)));
                // The early returns skip SaveAndClose, and the finally block closes the item
                // unchanged.
                if (step.IsApplied(businessItem))
                {
                    return new ApplyCustomizationResult(ApplyCustomizationStatus.Success, FormatStep(step));
                }

                if (!step.CanApply(businessItem))
                {
                    return new ApplyCustomizationResult(ApplyCustomizationStatus.Failed,
                        "Precondition failed: " + FormatStep(step));
                }

                step.Apply(businessItem);
                businessItem.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(businessItem);
            }

            // Verification uses a fresh read-only open after the write handle has been closed.
            return CheckStepIsApplied(uId, step);
        }

        private ApplyCustomizationResult CheckStepIsApplied(Nortavex.ObjectModel.ItemUniqueId uId,
            IBusinessItemCustomizationStep step)
        {
            var businessItem = portal.OpenItem(uId, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                if (step.IsApplied(businessItem))
                {
                    return new ApplyCustomizationResult(ApplyCustomizationStatus.Success, FormatStep(step));
                }

                return new ApplyCustomizationResult(ApplyCustomizationStatus.Failed,
                    "Step applied but verification failed: " + FormatStep(step));
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(businessItem);
            }
        }

        private string FormatStep(ICustomizationStep step)
        {
            // Example: an item whose medium text is Orders, with a step describing itself as
            // Change class to [X], gives Orders: Change class to [X].
            return $"{portal.Cache.GetItemTextMedium(step.Id)}: {step}";
        }

        public override string ToString()
        {
            return Name;
        }
    }
}
