/*
 * Routes exceptions, notices, questions and item pickers from business code either to the user,
 * through the BW2 browser's message box and browse dialogs, or to fixed fallbacks when the
 * application is not interactive. OnException dispatches on the runtime exception type to typed
 * overloads that trace the error and build the dialog's text, title, icon style and replacement
 * table from the exception. Every dialog goes through ShowMessageBox, which translates keys via
 * the current item or the portal and runs the box through Portal.Application.Invoke. Init must be
 * called with a business item before the item pickers are used, while messages fall back to the
 * start item when it is missing or closed.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Global;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Nortavex.Diagnostics.Extensions;
using static Nortavex.Utils.EnumerableExtensions;

namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// One instance serves one portal; the item set through Init decides the dialog owner, the
    /// caption source and the trace context.
    /// </summary>
    public class Interactive : IInteractive
    {
        private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");

        /// <summary>
        /// Static, so it is shared by all instances; the first session exception sets it to 1 and
        /// nothing here resets it, so at most one session dialog and shutdown happen per process.
        /// </summary>
        private static int sessionExceptionProcessed = 0;

        protected Portal Portal { get; }

        protected bool IsInteractive { get; }

        protected BusinessItem Item { get; private set; }

        public Interactive(Portal portal)
        {
            Portal = portal;
            // Read once at construction; later changes to the application's interactive flag do
            // not affect this instance.
            IsInteractive = Portal.Application.Interactive;
        }

        /// <summary>
        /// May be called again to switch items; a null item makes dialogs fall back to the portal's
        /// start item and the portal translation.
        /// </summary>
        public void Init(BusinessItem item)
        {
            Item = item;
        }

        public void OnException(Exception ex, object component = null)
        {
            // Cases are tested top to bottom, so an exception matching several types goes only to
            // the first matching overload; an exception matching none is only traced.
            switch (ex)
            {
                case AggregateException e:
                    {
                        // Flatten unwraps nested aggregates so each leaf is dispatched on its own;
                        // an aggregate holding two session exceptions still shows just one session
                        // dialog because of the shared flag.
                        foreach (var item in e.Flatten().InnerExceptions)
                        {
                            OnException(item, component);
                        }

                        break;
                    }
                case LocalizableException e:
                    {
                        OnException(e, component);
                        break;
                    }
                case SessionException e:
                    {
                        OnException(e, component);
                        break;
                    }
                case BW2DataException e:
                    {
                        OnException(e, component);
                        break;
                    }
                case BW2Exception e:
                    {
                        OnException(e, component);
                        break;
                    }
            }

            // Runs after any dispatch, so an aggregate is traced as a whole as well as through its
            // inner exceptions, and a typed exception is traced here in addition to its overload.
            TraceException(ex, component);
        }

        public void OnException(LocalizableException ex, object component = null)
        {
            // Tracing comes before the interactive check so that non-interactive runs still log
            // the error.
            TraceException(ex, component);

            if (!IsInteractive)
            {
                return;
            }

            ShowMessageBox(
                GetMessage(ex),
                GetTitle(ex),
                GetStyle(ex),
                MessageBoxButtonStyle.OKOnly,
                GetReplaceTable(ex),
                null);
        }

        public void OnException(BW2DataException ex, object component = null)
        {
            TraceException(ex, component);

            if (!IsInteractive)
            {
                return;
            }

            ShowMessageBox(
                GetMessage(ex),
                GetTitle(ex),
                GetStyle(ex),
                MessageBoxButtonStyle.OKOnly,
                GetReplaceTable(ex),
                null);
        }

        public void OnException(BW2Exception ex, object component = null)
        {
            TraceException(ex, component);

            if (!IsInteractive)
            {
                return;
            }

            ShowMessageBox(
                GetMessage(ex),
                GetTitle(ex),
                GetStyle(ex),
                MessageBoxButtonStyle.OKOnly,
                GetReplaceTable(ex),
                null);
        }

        public void OnException(SessionException ex, object component = null)
        {
            // Unlike the other overloads this one does not trace; it ends the application instead.
            if (IsInteractive)
            {
                // Exchange returns the previous value, so only the first caller across threads and
                // instances sees 0 and shows the dialog; later interactive calls return without
                // doing anything.
                if (Interlocked.Exchange(ref sessionExceptionProcessed, 1) == 0)
                {
                    ShowMessageBox(
                        GetMessage(ex),
                        GetTitle(ex),
                        GetStyle(ex),
                        MessageBoxButtonStyle.OKOnly,
                        GetReplaceTable(ex),
                        null);

                    // Application.Exit asks the open forms to close; if any of them cancels
                    // through the event args, Environment.Exit ends the process with code 5
                    // anyway.
                    CancelEventArgs e = new CancelEventArgs();
                    System.Windows.Forms.Application.Exit(e);
                    if (e.Cancel)
                    {
                        Environment.Exit(5);
                    }
                }
            }
            else
            {
                // Without a user to inform, every session exception ends the process with code 5
                // at once.
                Environment.Exit(5);
            }
        }

        public void ShowInformation(ShowInformationInfo info)
        {
            if (!IsInteractive)
            {
                return;
            }

            // The exclamation flag replaces the default information icon.
            ShowMessageBox(
                info.Message,
                info.Title,
                info.IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Information,
                MessageBoxButtonStyle.OKOnly,
                info.ReplaceTable,
                null);
        }

        public YesNoResult Ask(AskInformationInfo<YesNoResult> info)
        {
            if (!IsInteractive)
            {
                return info.Default;
            }

            // Any button other than Yes, including closing the box, counts as No.
            return ShowMessageBox(
                info.Message,
                info.Title,
                info.IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Question,
                MessageBoxButtonStyle.YesNo,
                info.ReplaceTable,
                info.ButtonCaptions) == MessageBoxButton.Yes ? YesNoResult.Yes : YesNoResult.No;
        }

        public YesNoCancelResult Ask(AskInformationInfo<YesNoCancelResult> info)
        {
            if (!IsInteractive)
            {
                return info.Default;
            }

            switch (ShowMessageBox(
                info.Message,
                info.Title,
                info.IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Question,
                MessageBoxButtonStyle.YesNoCancel,
                info.ReplaceTable,
                info.ButtonCaptions))
            {
                case MessageBoxButton.Yes:
                    return YesNoCancelResult.Yes;
                case MessageBoxButton.No:
                    return YesNoCancelResult.No;
                default:
                    // Cancel also covers closing the box without pressing a button.
                    return YesNoCancelResult.Cancel;
            }
        }

        public OkCancelResult Ask(AskInformationInfo<OkCancelResult> info)
        {
            if (!IsInteractive)
            {
                return info.Default;
            }

            // A Cancel default selects the Cancel-default variant of the OK/Cancel button style;
            // any other default uses the plain one.
            MessageBoxButtonStyle buttonStyle = info.Default == OkCancelResult.Cancel
                ? MessageBoxButtonStyle.OkCancel_DefaultCancel
                : MessageBoxButtonStyle.OKCancel;

            // Only OK maps to Ok; every other result is Cancel.
            return ShowMessageBox(
                info.Message,
                info.Title,
                info.IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Question,
                buttonStyle,
                info.ReplaceTable,
                info.ButtonCaptions) == MessageBoxButton.OK ? OkCancelResult.Ok : OkCancelResult.Cancel;
        }

        public AskForManyResult<YesNoCancelResult> AskForMany(AskForManyInformationInfo<YesNoCancelResult> info)
        {
            if (!IsInteractive)
            {
                return info.Default;
            }

            // Yes and No answer the current case only (flag false), the to-all buttons set the
            // flag, and any other result, such as Cancel, becomes Cancel with the flag set.
            switch (ShowMessageBox(
                info.Message,
                info.Title,
                info.IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Question,
                MessageBoxButtonStyle.YesNoCancelYesToAllNoToAll,
                info.ReplaceTable,
                null))
            {
                case MessageBoxButton.Yes:
                    return new AskForManyResult<YesNoCancelResult>(false, YesNoCancelResult.Yes);
                case MessageBoxButton.YesToAll:
                    return new AskForManyResult<YesNoCancelResult>(true, YesNoCancelResult.Yes);
                case MessageBoxButton.No:
                    return new AskForManyResult<YesNoCancelResult>(false, YesNoCancelResult.No);
                case MessageBoxButton.NoToAll:
                    return new AskForManyResult<YesNoCancelResult>(true, YesNoCancelResult.No);
                default:
                    return new AskForManyResult<YesNoCancelResult>(true, YesNoCancelResult.Cancel);
            }
        }

        public AskForManyResult<OkCancelResult> AskForMany(AskForManyInformationInfo<OkCancelResult> info)
        {
            if (!IsInteractive)
            {
                return info.Default;
            }

            // Without caller captions these three are translated and passed, semicolon-joined, to
            // the Yes/No/Cancel box below.
            IEnumerable<string> buttonCaptions = info.ButtonCaptions ?? new[] { "Yes To All", "Yes", "Cancel" };

            switch (ShowMessageBox(
                info.Message,
                info.Title,
                info.IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Question,
                MessageBoxButtonStyle.YesNoCancel,
                info.ReplaceTable,
                buttonCaptions))
            {
                // A Yes result means Ok with the flag set, No means Ok without it, and anything
                // else is Cancel with the flag set.
                case MessageBoxButton.Yes:
                    return new AskForManyResult<OkCancelResult>(true, OkCancelResult.Ok);
                case MessageBoxButton.No:
                    return new AskForManyResult<OkCancelResult>(false, OkCancelResult.Ok);
                default:
                    return new AskForManyResult<OkCancelResult>(true, OkCancelResult.Cancel);
            }
        }

        public bool TrySelectItem(string boGuid, ref long selectedItemId, string validationRuleSQL = null)
        {
            if (!IsInteractive)
            {
                // Without a user nothing is picked: the call succeeds and selectedItemId keeps its
                // value.
                return true;
            }

            MessageBoxButton result = MessageBoxButton.OK;
            // Item must have been set through Init. result starts as OK, and only a Cancel written
            // back by Browse marks failure.
            long itemId = Item.Browse(boGuid, selectedItemId, validationRuleSQL ?? string.Empty, string.Empty, ref result);
            bool isOk = result != MessageBoxButton.Cancel;
            // The caller's id is overwritten only on success, so a cancelled pick keeps the
            // previous selection.
            if (isOk)
            {
                selectedItemId = itemId;
            }

            return isOk;
        }

        public bool TrySelectItem(string boGuid, string searchText, out long itemId, string validationRuleSQL = null)
        {
            if (!IsInteractive)
            {
                // Here the non-interactive case fails with id 0, unlike the ref overload, which
                // succeeds.
                itemId = 0;
                return false;
            }

            MessageBoxButton result = MessageBoxButton.OK;
            // itemId is assigned from Browse even when the user cancels, so callers should read it
            // only when the method returns true.
            itemId = Item.Browse(boGuid, searchText, validationRuleSQL ?? string.Empty, string.Empty, ref result);
            return result != MessageBoxButton.Cancel;
        }

        public long[] SelectItems(string boGuid, long[] selectedItemIds, string restrictionSQL = null)
        {
            if (!IsInteractive)
            {
                // Non-interactive callers get their current selection back unchanged.
                return selectedItemIds;
            }

            MessageBoxButton msgRes = MessageBoxButton.OK;
            // The button result is not checked, so whatever BrowseMultiSelect returns is passed
            // through, also after a cancel.
            return Item.BrowseMultiSelect(boGuid, restrictionSQL ?? string.Empty, string.Empty, ref msgRes, selectedItemIds);
        }

        protected MessageBoxButton ShowMessageBox(
            string message,
            string title,
            MessageBoxStyle style,
            MessageBoxButtonStyle buttonStyle,
            IDictionary replaceTable,
            IEnumerable<string> buttonCaptions)
        {
            // Starts as OK; the closure overwrites it with the pressed button when MsgBox returns
            // inside Invoke, and it is read right after Invoke returns.
            MessageBoxButton result = MessageBoxButton.OK;
            message = GetCaptionByKey(message);
            // "Prime" is the title GetTitle yields when the exception carries none; with an open
            // item it is replaced by the item's current caption, otherwise it is looked up like
            // any other key.
            if (title == "Prime" && Item?.IsClosed == false)
            {
                title = Item.GetCurrentCaption();
            }
            else
            {
                title = GetCaptionByKey(title);
            }

            // Each caption is translated and all are joined with semicolons, e.g. ["Yes",
            // "Cancel"] becomes "Yes;Cancel" if untranslated; without captions an empty string is
            // passed.
            string buttonCaptionKeys = string.Empty;
            if (!buttonCaptions.IsEmpty())
            {
                buttonCaptionKeys = string.Join(";", buttonCaptions.Select(i => GetCaptionByKey(i)));
            }

            Action action = new Action(() =>
            {
                // The dialog is owned by the item while it is open and by the application's start
                // item otherwise.
                result = OblaTec.BW2Browser.Application.MsgBox(Item == null || Item.IsClosed ? Portal.Application.StartItem : Item, message, title, style, buttonStyle, replaceTable, buttonCaptionKeys);
            });

            Portal.Application.Invoke(action, null);
            return result;
        }

        private string GetMessage(Exception ex)
        {
            // Checked in order: a localizable exception, a localizable inner exception, a
            // missing-data exception mapped to the DataMissing caption, and finally the raw
            // message.
            if (ex is LocalizableException)
            {
                return LocalizableMessageTranslator.Translate((ex as LocalizableException).LocalizableMessage);
            }
            else if (ex.InnerException is LocalizableException)
            {
                return LocalizableMessageTranslator.Translate((ex.InnerException as LocalizableException).LocalizableMessage);
            }
            else if (ex is BW2DataMissingException)
            {
                return GetCaptionByKey("DataMissing");
            }

            return ex.Message;
        }

        private string GetTitle(Exception ex)
        {
            if (ex is LocalizableException)
            {
                return (ex as LocalizableException).Title;
            }
            else if (ex is BW2DataException)
            {
                return (ex as BW2DataException).Title;
            }
            else if (ex is BW2Exception)
            {
                return (ex as BW2Exception).Title;
            }

            return "Prime";
        }

        private MessageBoxStyle GetStyle(Exception ex)
        {
            if (ex is LocalizableException)
            {
                return (ex as LocalizableException).IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Critical;
            }
            else if (ex is BW2DataException)
            {
                return (ex as BW2DataException).IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Critical;
            }
            else if (ex is BW2Exception)
            {
                return (ex as BW2Exception).IsExclamation ? MessageBoxStyle.Exclamation : MessageBoxStyle.Critical;
            }

            // Exceptions without their own exclamation flag always show as critical.
            return MessageBoxStyle.Critical;
        }

        private IDictionary GetReplaceTable(Exception ex)
        {
            // For missing data, either directly or one level inside, the table maps Caption to the
            // translated property name for the message's replacement; other exceptions get no
            // table.
            if (ex is BW2DataMissingException || ex.InnerException is BW2DataMissingException)
            {
                BW2DataMissingException missingDataException = null;
                if (ex is BW2DataMissingException)
                {
                    missingDataException = ex as BW2DataMissingException;
                }
                else
                {
                    missingDataException = ex.InnerException as BW2DataMissingException;
                }

                return new Hashtable { ["Caption"] = GetCaptionByKey(missingDataException.PropertyName) };
            }

            return null;
        }

        private string GetCaptionByKey(string key)
        {
            // Lookup order is the open item's captions, then the portal translation if it has the
            // key, else the key itself, so untranslated text is shown as given.
            if (Item != null && !Item.IsClosed)
            {
                return Item.GetCaptionByKey(key);
            }
            else if (Portal != null && Portal.Translation.ContainsTranslation(key))
            {
                return Portal.Translation.GetFieldCurrentCaption(key);
            }

            return key;
        }

        private void TraceException(Exception ex, object component)
        {
            // The context is the component if given, else the item; if both are null the
            // interpolated text is empty.
            trace.Error1(ex, $"{component ?? Item}");
        }
    }
}
