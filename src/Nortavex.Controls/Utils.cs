/*
 * Provides static helpers for the editor controls: opening external and portal links, filling a
 * rich-edit Hyperlink from a link type, emptying directories and reading an anchor name from a
 * link. The link openers trace each failure and rethrow it as a new exception carrying only a
 * message, while ClearDir logs failures as warnings and carries on.
 */
#region namespaces
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using DevExpress.XtraRichEdit.API.Native;
using Nortavex.Controls.TextEditor.Dialogs;
#endregion

namespace Nortavex.Controls
{
    internal static class Utils
    {
        static System.Diagnostics.TraceSource tsControls = new System.Diagnostics.TraceSource("Client.Controls");

        public static void OpenExternLink(string link)
        {
            if (!string.IsNullOrEmpty(link))
            {
                try
                {
                    // Process.Start hands the link to the operating system, which opens it with
                    // the associated handler.
                    System.Diagnostics.Process.Start(link);
                }
                catch (System.Exception ex)
                {
                    string message = string.Format("Failed to open an external link: {0}. Error: {1}", link, ex.Message);
                    tsControls.TraceEvent(TraceEventType.Error, 1, message);
                    // The original exception is not attached; only its message reaches the caller.
                    throw new System.Exception(message);
                }
            }
            else
            {
                string message = string.Format("Can't open an empty link");
                tsControls.TraceEvent(TraceEventType.Error, 1, message);
                // Null and empty links are refused with an ArgumentException after being traced.
                throw new System.ArgumentException(message);
            }
        }

        public static void OpenPortalLink(string portalLink)
        {
            // Links that are not business item links are ignored without any error.
            if (BusinessItemLink.IsBusinessItemLinkUri(portalLink) == true)
            {
                BusinessItemLink bLink = null;
                try
                {
                    bLink = BusinessItemLink.Parse(portalLink);
                    BusinessItem item = Portal.CurrentInstance.OpenItem(bLink.Id, BusinessItem.OpenStyle.Normal, null);
                    item.InvokeDefaultAction();
                    // An item that stays invisible after its default action is closed so it does
                    // not linger open in the background.
                    if (item.Visible == false)
                    {
                        item.Close();
                    }
                }
                catch (System.Exception ex)
                {
                    string message = ex.Message;
                    // When a link parsed to a nonzero ID, the item table is queried; an empty GUID
                    // result replaces the message with the localized "LinkItemDoesNotExist" text.
                    if (bLink != null && bLink.Id != 0)
                    {
                        string itemGuid = System.Convert.ToString(
                            Portal.CurrentInstance.GetSQLValue(
                                "SELECT Item_Guid FROM tbw2Items WHERE Item_ID = " + bLink.Id));
                        if (string.IsNullOrEmpty(itemGuid) == true)
                        {
                            message = Portal.CurrentInstance.Application.StartItem.GetCaptionByKey("LinkItemDoesNotExist");
                        }
                    }
                    tsControls.TraceEvent(TraceEventType.Error, 1, message);
                    throw new System.Exception(message);
                }
            }
        }

        public static Hyperlink FillHyperlink(Hyperlink hyperlink, HyperlinkType linkType, string link, string tooltip, string subject, bool openInNewWindow)
        {
            switch (linkType)
            {
                case HyperlinkType.Anchor:
                    {
                        // Anchor links clear NavigateUri so only the in-document anchor is set.
                        hyperlink.NavigateUri = null;
                        hyperlink.Anchor = link;
                        break;
                    }
                case HyperlinkType.Email:
                    {
                        hyperlink.Anchor = null;
                        if (!link.StartsWith("mailto:"))
                        {
                            link = "mailto:" + link;
                        }

                        hyperlink.NavigateUri = link;
                        if (!string.IsNullOrEmpty(subject))
                        {
                            hyperlink.NavigateUri += "?subject=" + subject;
                        }
                        break;
                    }
                case HyperlinkType.URL:
                    {
                        System.Uri testUri = null;
                        try
                        {
                            testUri = new System.Uri(link);
                        }
                        catch (Exception) // If it failed, then testUri should stay null
                        {
                            testUri = null;
                        }

                        if (testUri == null || string.IsNullOrEmpty(testUri.Scheme) == true)
                        {
                            link = "http://" + link;
                        }
                        int sharpIndex = link.IndexOf('#');
                        if (sharpIndex == -1)
                        {
                            hyperlink.NavigateUri = link;
                            hyperlink.Anchor = null;
                        }
                        else
                        {
                            hyperlink.NavigateUri = link.Substring(0, sharpIndex);
                            hyperlink.Anchor = link.Substring(sharpIndex + 1);
                        }

                        if (openInNewWindow)
                        {
                            // Only URL links get a target; "_blank" opens them in a new window and
                            // null clears a previous setting.
                            hyperlink.Target = "_blank";
                        }
                        else
                        {
                            hyperlink.Target = null;
                        }
                        break;
                    }
                case HyperlinkType.File:
                    {
                        // A path without the file: prefix with two backslashes gets file: plus
                        // three backslashes, e.g. C:\a.txt becomes file:\\\C:\a.txt.
                        if (!link.StartsWith("file:\\\\"))
                        {
                            link = "file:\\\\\\" + link;
                        }
                        hyperlink.NavigateUri = link;
                        hyperlink.Anchor = null;
                        break;
                    }
                default:
                    break;
            }

            // common settings for all types
            hyperlink.ToolTip = tooltip;

            return hyperlink;
        }

        /// <summary>
        /// Empties a directory tree; a missing directory is silently skipped, and the root itself
        /// is removed only when deleteRoot is true.
        /// </summary>
        public static void ClearDir(string directoryName, bool deleteRoot)
        {
            if (Directory.Exists(directoryName))
            {
                string[] dirs = Directory.GetDirectories(directoryName);
                foreach (string subDirName in dirs)
                {
                    // Subdirectories are always removed completely, whatever deleteRoot is for the
                    // top call.
                    ClearDir(subDirName, true);
                }

                string[] files = Directory.GetFiles(directoryName);
                foreach (string file in files)
                {
                    try
                    {
                        File.Delete(file);
                    }
                    catch (System.Exception e)
                    {
                        // A file that cannot be deleted is only logged, and deletion continues
                        // with the rest.
                        tsControls.TraceEvent(TraceEventType.Warning, 1,
                            "Failed to delete file '{0}': {1}", file, e);
                    }
                }

                if (deleteRoot)
                {
                    try
                    {
                        // Recursive delete also removes anything left over from the steps above.
                        Directory.Delete(directoryName, true);
                    }
                    catch (System.Exception e)
                    {
                        tsControls.TraceEvent(TraceEventType.Warning, 1,
                            "Failed to delete directory '{0}': {1}", directoryName, e);
                    }
                }
            }
        }

        public static string ParseAnchorName(string link)
        {
            if (string.IsNullOrEmpty(link))
                return string.Empty;

            // Only links containing about:blank, in any letter case, can carry an anchor name.
            if (link.IndexOf("about:blank", StringComparison.InvariantCultureIgnoreCase) < 0)
                return string.Empty;

            // Matches '#' followed only by letters, digits or underscores up to the end;
            // "about:blank#sec_2" gives "sec_2", while "about:blank#a-b" gives "".
            Regex regex = new Regex(@"\#[a-zA-Z0-9_]*$");
            if (!string.IsNullOrEmpty(regex.Match(link).Value))
                return regex.Match(link).Value.Substring(1);

            return string.Empty;
        }
    }
}
