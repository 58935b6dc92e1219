/*
 * Opens, edits or prints a file through the Windows shell, or through a Word automation wrapper
 * when the file is a serial letter, and checks a portal's file blocking level before access. The
 * three public entry points pass a fixed verb to OpenDocumentInternal, which picks the Word path
 * or the shell path. On the shell path, SetProcessVerb maps the verb to one the file type
 * supports. A blocked file may be shown in Explorer instead of being started, and failures fall
 * back to Explorer or a message box. CheckAccess stands apart: it either throws, asks the user, or
 * returns.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools.OfficeIntegration.Word;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Documents;
using Nortavex.Utils;
using Document = OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document;
using AccessMethod = OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod;

namespace Nortavex.CPortalIntegration.DocumentManagement.Services
{
    public static class FileHelper
    {
        /// <summary>
        /// Win32 error code for a file that has no associated application, matched against
        /// Win32Exception.NativeErrorCode below.
        /// </summary>
        private const Int32 ErrorNoAssociation = 1155;
        /// <summary>
        /// Resolved once when the class is first used and shared by every call to OpenSerialLetter.
        /// </summary>
        private static readonly ISerialLetterDocumentService serialLetterDocumentService = ContainerFactory.GetItem<ISerialLetterDocumentService>();

        public static void OpenDocumentForView(String filename, Portal portal, Boolean isSerialLetter)
        {
            OpenDocumentInternal(filename, portal, isSerialLetter, "open");
        }

        public static void OpenDocumentForEdit(String filename, Portal portal, Boolean isSerialLetter)
        {
            OpenDocumentInternal(filename, portal, isSerialLetter, "edit");
        }

        public static void PrintDocument(String filename, Portal portal, Boolean isSerialLetter)
        {
            OpenDocumentInternal(filename, portal, isSerialLetter, "print");
        }

        /// <summary>
        /// Dispatches on isSerialLetter alone; the verb is passed through unchanged to either path.
        /// </summary>
        private static void OpenDocumentInternal(String filename, Portal portal, Boolean isSerialLetter, String verb = "open")
        {
            if (isSerialLetter)
            {
                OpenSerialLetter(filename, portal, verb);
            }
            else
            {
                OpenDocument(filename, portal, verb);
            }
        }

        /// <summary>
        /// Starts the file with the shell using the requested verb, with fallbacks for blocked
        /// files and for files with no association.
        /// </summary>
        private static void OpenDocument(String filename, Portal portal, String verb = "open")
        {
            FileInfo fileInfo = new FileInfo(filename);
            // Lowercasing lets the plain comparisons with "open" below match input such as "Open".
            verb = verb.ToLower(CultureInfo.InvariantCulture);
            ProcessStartInfo proc = new ProcessStartInfo(filename)
            {
                UseShellExecute = true,
            };
            // May replace the verb with "Open", so proc.Verb can differ from the local verb, which
            // keeps the requested value for the checks below.
            SetProcessVerb(proc, verb, portal);

            // For a blocked file, any verb other than "open" selects the file in Explorer instead
            // of running it. For example, a blocked file with "print" is shown in Explorer and not
            // printed.
            if (portal.Application.FileManager.BlockingLevel(filename) > 0)
            {
                if (verb != "open" || String.IsNullOrEmpty(verb))
                {
                    Microsoft.VisualBasic.Interaction.Shell("Explorer.exe /e,/root,\"" + fileInfo.DirectoryName + "\",/select,\"" + fileInfo.FullName + "\"", Microsoft.VisualBasic.AppWinStyle.NormalFocus);
                    return;
                }
            }

            Process process = new Process();
            process.StartInfo = proc;
            if (String.Equals(proc.Verb, "edit", StringComparison.InvariantCultureIgnoreCase))
            {
                process.EnableRaisingEvents = true;
            }

            try
            {
                process.Start();
            }
            catch (System.ComponentModel.Win32Exception ex) when (ex.NativeErrorCode == ErrorNoAssociation)
            {
                // Only a plain open gets the retry and the Explorer fallback; an edit or print
                // with no association shows the error text instead.
                if (verb == "open")
                {
                    try
                    {
                        // An empty verb makes the shell use the file type's default action rather
                        // than the named one.
                        process.StartInfo.Verb = String.Empty;
                        process.Start();
                    }
                    catch (Win32Exception) when (ex.NativeErrorCode == ErrorNoAssociation)
                    {
                        Microsoft.VisualBasic.Interaction.Shell("Explorer.exe /e,/root,\"" + fileInfo.DirectoryName + "\",/select,\"" + fileInfo.FullName + "\"", Microsoft.VisualBasic.AppWinStyle.NormalFocus);
                    }
                }
                else
                {
                    Microsoft.VisualBasic.Interaction.MsgBox(ex.Message + "\r\n" + ex.StackTrace, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                }
            }
            catch (Exception ex)
            {
                // Any other start failure is reported in a message box and not rethrown, so
                // callers never see it.
                Microsoft.VisualBasic.Interaction.MsgBox(ex.Message + "\r\n" + ex.StackTrace, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
        }

        /// <summary>
        /// Keeps the requested verb only if the file type registers it, compared without regard to
        /// case.
        /// </summary>
        private static void SetProcessVerb(ProcessStartInfo processInfo, String verb, Portal portal)
        {
            // Check if the Verb (e.g. 'print' or 'edit') is supported by the filetype
            if (processInfo.Verbs.Any(c => c.Equals(verb, System.StringComparison.InvariantCultureIgnoreCase)))
            {
                processInfo.Verb = verb;
            }
            else if (verb.Equals("edit", System.StringComparison.InvariantCultureIgnoreCase))
            {
                // An unsupported "edit" silently becomes "Open" without a trace entry, unlike
                // other unsupported verbs.
                processInfo.Verb = "Open";
            }
            else
            {
                portal.Trace.Log("Verb: [" + verb + "] is not supported to start process for file: " + processInfo.FileName + ". This verb was changed to 'Open'");
                processInfo.Verb = "Open";
            }
        }

        /// <summary>
        /// Opens the file as a Word document and links its document infos, then prints it or shows
        /// Word.
        /// </summary>
        private static void OpenSerialLetter(String filePath, Portal portal, String verb = "open")
        {
            // Opening the document with Interop instance
            Document document = null;
            // An empty string means success; the finally block uses it to choose between closing
            // the document and releasing it.
            String errorMessage = String.Empty;
            try
            {
                document = new Document(portal, filePath, AccessMethod.Open);
                serialLetterDocumentService.LinkDocumentInfos(document, filePath);
                // If the document should be opened for printing: print and close it
                if (String.Equals(verb, "print", StringComparison.InvariantCultureIgnoreCase))
                {
                    document.Print();
                    // A printed document is closed without saving, so nothing is written back to
                    // the file.
                    document.Close(SaveChanges: false);
                }
                else
                {
                    // Otherwise: Open it for viewing
                    document.Application.Show();
                }
            }
            catch (Exception ex)
            {
                portal.Trace.Log(ex);
                // The exception text is shown only when Word is installed; without Word, a
                // translated generic failure text is shown.
                if (OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled)
                {
                    errorMessage = ex.Message;
                }
                else
                {
                    errorMessage = portal.Translation.GetTranslationText("BW2FileOpenFailed");
                }
            }
            finally
            {
                if (!errorMessage.IsEmpty())
                {
                    // Null when the Document constructor threw, hence the null-conditional call.
                    document?.Close(SaveChanges: false);
                    portal.GetInteractive<IInteractive>()
                        .ShowInformation(new ShowInformationInfo
                        {
                            Message = errorMessage,
                        });
                }
                else
                {
                    // On success the document is released, so Word stays open for viewing.
                    document?.Release();
                }
            }
        }

        /// <summary>
        /// Maps the file's blocking level to an action: level 1 denies access, level 2 asks the
        /// user, and every other level returns without doing anything.
        /// </summary>
        public static void CheckAccess(String fullFileName, Portal portal, ITranslationService translationService)
        {
            int level = portal.Application.FileManager.BlockingLevel(fullFileName);

            switch (level)
            {
                case 1:
                    var blockedException = new BW2SecurityException(translationService.GetTranslationByKey("FileAccessBlockedFor"));
                    // Adds the file name to the exception's translation items under the "Filename"
                    // key.
                    blockedException.set_TranslationItem("Filename", fullFileName);
                    throw blockedException;
                case 2:
                    // Supplies the file name under the key "Filename" for the question shown to
                    // the user; lookup ignores case.
                    var replaceTable = new Dictionary<String, Object>(StringComparer.InvariantCultureIgnoreCase)
                    {
                        ["Filename"] = fullFileName
                    };

                    IInteractive loInteractive = ContainerFactory.GetItem<IInteractive>();
                    AskInformationInfo<OkCancelResult> loAskInformationInfo = new AskInformationInfo<OkCancelResult>();

                    loAskInformationInfo.Message = "BlockedFileAccessRequest";
                    loAskInformationInfo.Title = "FileAccess";
                    loAskInformationInfo.ButtonCaptions = new[] { "ContinueAnyway", "Cancel" };
                    loAskInformationInfo.ReplaceTable = replaceTable;

                    OkCancelResult answer = loInteractive.Ask(loAskInformationInfo);
                    if (answer == OkCancelResult.Cancel)
                    {
                        BW2SecurityException securityException = new BW2SecurityException(translationService.GetTranslationByKey("FileAccessBlockedFor"));
                        securityException.set_TranslationItem("Filename", fullFileName);
                        // The security exception is kept as the inner exception, so a caller can
                        // tell a user's refusal from a level 1 block.
                        throw new BW2CancelledException(translationService.GetTranslationByKey("UserDeniedAccess"), securityException);
                    }

                    // Any answer other than Cancel lets the caller go on with the access.
                    break;
            }
        }
    }
}
