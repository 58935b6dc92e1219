/*
 * Gets, checks in or discards the local files of a portal document, choosing the local paths
 * through FileObject and the transfers through a FileDownloader created and disposed for each
 * call. A request first reuses a local file whose hash matches the document, then copies a
 * matching local copy, and only then downloads through the REST client. Uploads and downloads run
 * through TryPerformLongTermAction, which can start a Forms timer that samples the progress fields
 * written by the download loop and shows a cancellable progress item after a delay. Cancelling
 * that item cancels a linked token source shared with the running transfer.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement.Services
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.SystemSolution;
    using Portal = OblaTec.BW2Browser.Portal;
    using OblaTec.BW2Global;
    using OblaTec.BusinessSuite.Documents;
    using Diagnostics;
    using Nortavex.Diagnostics.Extensions;
    using Business.CRM.Documents;
    using Microsoft.VisualBasic;
    using Nortavex.Business;
    using Constants = Business.Constants;
    using Nortavex.Utils;

    /// <summary>
    /// Keeps no state besides the portal, so any call can be made on its own; each call builds a
    /// fresh FileDownloader and disposes it once the awaited work ends.
    /// </summary>
    public class FileService
    {
        private readonly Portal portal;

        public FileService(Portal portal)
        {
            this.portal = portal;
        }
        
        public async Task<string> Get(DocumentModel documentModel, CancellationToken cancellationToken)
        {
            using (var downloader = new FileDownloader(portal, documentModel))
            {
                return await downloader.GetDocument(cancellationToken).ConfigureAwait(false);
            }
        }
        
        /// <summary>
        /// Returns the checked-out file when one exists, otherwise the local copy, refreshed if its
        /// hash differs and then marked read-only.
        /// </summary>
        public async Task<string> GetCopy(DocumentModel documentModel, CancellationToken cancellationToken)
        {
            using (var downloader = new FileDownloader(portal, documentModel))
            {
                return await downloader.GetDocumentCopyAsync(cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Passes release as true, so after the upload the checked-out file is moved into the copy
        /// folder and removed from the check-out folder.
        /// </summary>
        public async Task CheckIn(DocumentModel documentModel, CancellationToken cancellationToken)
        {
            using (FileDownloader downloader = new FileDownloader(portal, documentModel))
            {
                await downloader.CheckInFile(true, cancellationToken);
            }
        }

        /// <summary>
        /// Touches only local files: it removes the checked-out file and its folder, and makes no
        /// server call here.
        /// </summary>
        public void UndoCheckOut(DocumentModel documentModel)
        {
            using (FileDownloader fileDownloader = new FileDownloader(portal, documentModel))
            {
                fileDownloader.UndoCheckOut();
            }
        }

        /// <summary>
        /// Shared by every downloader; TryPerformLongTermAction logs a failed action here before
        /// rethrowing it.
        /// </summary>
        private static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Business.DocumentManagement");

        /// <summary>
        /// Holds one document's transfer state. Handle_MultiMessageProgress writes the byte and
        /// percent fields from the download loop, and UpdateProgress reads them on timer ticks to
        /// build the estimate and the progress text.
        /// </summary>
        private class FileDownloader : IDisposable
        {
            private readonly Portal portal;
            private readonly DocumentModel document;
            /// <summary>
            /// Compared with DocumentAttachmentManager.GetDocumentHash of local files to decide
            /// whether they can be reused; when the document has no Hashcode the Guid text takes
            /// its place in those comparisons.
            /// </summary>
            private readonly string documentHash;
            private ProgressItem progressItem;
            private System.Windows.Forms.Timer timer;
            private readonly Lazy<ISerialLetterDocumentService> serialLetterDocumentService = new Lazy<ISerialLetterDocumentService>(() => ContainerFactory.GetItem<ISerialLetterDocumentService>());

            /// <summary>
            /// Integer copies of the offset and size, used only for the byte text shown in the
            /// progress item.
            /// </summary>
            private int currentPos;
            /// <summary>
            /// Set to 1 by DownloadFile for the blue download style; CheckIn never sets it, so an
            /// upload keeps the default 0 and gets the green upload style.
            /// </summary>
            private int direction;
            /// <summary>
            /// Remaining time in seconds, rounded up to a multiple of 5; it stays 0 until
            /// UpdateProgress computes it and becomes int.MaxValue on overflow.
            /// </summary>
            private int estimate;
            /// <summary>
            /// DateTime.MinValue means no sample has been taken yet, so the next UpdateProgress
            /// takes one without computing an estimate.
            /// </summary>
            private DateTime lastTime;
            private double lastValue;
            private long longOffset;
            private long longSize;
            private double progressValue;
            /// <summary>
            /// Set whenever offset 0 is reported, and used as the start point of the overall rate
            /// in the estimate.
            /// </summary>
            private DateTime startEstimateTime;
            /// <summary>
            /// Set by BeforeLongTermAction; the progress item is never shown before 2 seconds have
            /// passed since this time.
            /// </summary>
            private DateTime startRequestTime;
            private int totalSize;
            private readonly OpenApiClient restClient;
            /// <summary>
            /// Linked to the caller's token; ProgressItemCancel cancels it, and GetFile replaces it
            /// with a new linked source before each transfer.
            /// </summary>
            private CancellationTokenSource cancelTokenSource;

            private readonly ITranslationService translationService;
            private readonly FileObject fileObject;
            /// <summary>
            /// Resolves the REST client and translation service from the container, so both must be
            /// registered before a downloader is built.
            /// </summary>
            public FileDownloader(Portal portal, DocumentModel document)
            {
                this.portal = portal;
                this.document = document;
                documentHash = document.Hashcode == null ? document.Guid.ToString() : TextConverter.ByteArrayToText(document.Hashcode);
                this.restClient = ContainerFactory.GetItem<ICPortalConnection>().Client;
                translationService = ContainerFactory.GetItem<ITranslationService>();
                fileObject = new FileObject(this.portal, document.DisplayFilename, document.Guid.ToString());
            }

            /// <summary>
            /// Synchronized on the instance. The setter moves the Cancel subscription from the old
            /// item to the new one, so only the current item can cancel the transfer, and setting
            /// null unsubscribes.
            /// </summary>
            private ProgressItem ProgressItem
            {
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                get { return progressItem; }
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
                set
                {
                    if (progressItem != null)
                    {
                        progressItem.Cancel -= ProgressItemCancel;
                    }

                    progressItem = value;

                    if (progressItem != null)
                    {
                        progressItem.Cancel += ProgressItemCancel;
                    }
                }
            }

            /// <summary>
            /// Returns the check-out path even when GetFile kept a file already there;
            /// AssertPathExists runs first so that GetFile can write into the document's folder.
            /// </summary>
            public async Task<string> GetDocument(System.Threading.CancellationToken cancellationToken)
            {
                string localPath = fileObject.GetLocalCheckoutFileName();

                FileTools.AssertPathExists(localPath, true);

                await GetFile(localPath, cancellationToken);

                return localPath;
            }

            public async Task<string> GetDocumentCopyAsync(System.Threading.CancellationToken cancellationToken)
            {
                // GetFile replaces this source with its own linked one whenever a transfer is
                // needed.
                cancelTokenSource = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);

                // The checked-out file takes precedence and is returned writable, so a user's
                // local edits are what gets opened.
                string localPath = await GetFileFromCheckout();
                if (!localPath.IsEmpty())
                {
                    return localPath;
                }

                // Only the copy path gets the read-only flag, set after any refresh has written
                // the file.
                localPath = await GetFileFromCopy(cancellationToken);

                FileInfo fileInfo = new FileInfo(localPath);
                fileInfo.Attributes |= FileAttributes.ReadOnly;

                return localPath;
            }

            /// <summary>
            /// Any exception, including one from CreateDocumentInfos, yields null, and the caller
            /// then falls back to the copy.
            /// </summary>
            private async Task<string> GetFileFromCheckout()
            {
                try
                {
                    string localCheckOutPath = fileObject.GetLocalCheckoutFileName();
                    if (File.Exists(localCheckOutPath))
                    {
                        await CreateDocumentInfos(localCheckOutPath);
                        return localCheckOutPath;
                    }

                    return null;
                }
                catch
                {
                    return null;
                }
            }

            private async Task<string> GetFileFromCopy(System.Threading.CancellationToken cancellationToken)
            {
                string localCopyFilePath = fileObject.GetLocalCopyFullPath();
                FileTools.AssertPathExists(localCopyFilePath, true);

                // A missing or stale copy is deleted first; because the target path is then the
                // copy path itself, GetFile skips its copy-from-copy steps and downloads.
                if (!File.Exists(localCopyFilePath) ||
                    documentHash != DocumentAttachmentManager.GetDocumentHash(localCopyFilePath))
                {
                    fileObject.DeleteFile(localCopyFilePath);
                    await GetFile(localCopyFilePath, cancellationToken);
                }
                else
                {
                    await CreateDocumentInfos(localCopyFilePath);
                }

                return localCopyFilePath;
            }

            /// <summary>
            /// Does nothing unless the document is a serial letter. Manual serial letters use the
            /// stored serial letter data, refreshed once if it is empty, with language id 0; all
            /// others use the Word automation configuration XML and the language dimension id.
            /// </summary>
            private async Task CreateDocumentInfos(string fileName)
            {
                if (document.IsSerialLetter())
                {
                    if (document.SerialLetterStatus == SerialLetterStatus.Manual)
                    {
                        string dataAsString = document.BusinessItem.Properties["Document_SerialLetter_Data"].ValueAsString;
                        if (dataAsString.IsEmpty())
                        {
                            await document.RefreshSerialLetterDataInternal().ConfigureAwait(false);
                            dataAsString = document.BusinessItem.Properties["Document_SerialLetter_Data"].ValueAsString;
                        }

                        await serialLetterDocumentService.Value.CreateDocumentInfosAsync(
                                document.Id,
                                fileName,
                                dataAsString,
                                0L);
                    }
                    else
                    {
                        await serialLetterDocumentService.Value.CreateDocumentInfosAsync(
                                document.Id,
                                fileName,
                                document.BusinessItem.Properties["Document_WordAutomationConfigurationXML"].ValueAsString,
                                document.BusinessItem.Properties["Document_Language_Dimension_ID"].ValueAsInt64);
                    }
                }
            }

            public virtual async Task CheckInFile(bool release, CancellationToken cancellationToken)
            {
                string localPath = fileObject.GetLocalCheckoutFileName();

                int maxFilesizeMB = Constants.DocumentManagement.Registry.MaximumDocumentAndAttachmentSizeMB.Value;
                FileInfo info = new FileInfo(localPath);
                // The size is rounded to whole megabytes before the check, with Math.Round's
                // default rounding to even: with a limit of 10, a 10.5 MB file rounds to 10 and
                // passes, while a 10.6 MB file rounds to 11 and is rejected.
                if ((int)Math.Round(info.Length / 1024d / 1024d) > maxFilesizeMB)
                {
                    LocalizableException exception = new LocalizableException("ErrorMessageForFileIsLargerThenMax", "The file '[{localPath}]' is larger than [{MaximumDocumentAndAttachmentSizeMB}] MB!");
                    exception.LocalizableMessage.SetString("localPath", localPath);
                    exception.LocalizableMessage.SetInt32("MaximumDocumentAndAttachmentSizeMB", maxFilesizeMB);

                    throw exception;
                }

                // A failed upload throws from here, so the local files below are left untouched.
                await TryPerformLongTermAction(CheckIn, localPath, cancellationToken)
                      .ConfigureAwait(false);

                // Runs only after a successful upload; the checked-out file replaces the local
                // copy and is then deleted with its folder. Directory.Delete is not recursive and
                // fails if anything else remains, and every error here is swallowed, so the caller
                // still sees the check-in as done.
                try
                {
                    if (release)
                    {
                        string localCopy = fileObject.GetLocalCopyFullPath();

                        fileObject.DeleteFile(localCopy);
                        FileTools.AssertPathExists(localCopy, true);
                        File.Copy(localPath, localCopy);
                        if (File.Exists(localPath))
                        {
                            fileObject.DeleteFile(localPath);
                            Directory.Delete(fileObject.GetLocalCheckoutPath());
                        }
                    }

                }
                catch
                {
                }
            }

            /// <summary>
            /// Missing files end it quietly, and all exceptions are swallowed, including a failed
            /// non-recursive Directory.Delete when the folder still holds other files.
            /// </summary>
            public void UndoCheckOut()
            {
                try
                {
                    string localPath = fileObject.GetLocalCheckoutFileName();
                    if (!File.Exists(localPath))
                    {
                        return;
                    }

                    fileObject.DeleteFile(localPath);
                    Directory.Delete(fileObject.GetLocalCheckoutPath());
                }
                catch
                {
                }
            }

            /// <summary>
            /// Tries three sources in order: a file already at the target with a matching hash,
            /// then a matching local copy, then a download. A file at the target whose hash does
            /// not match is kept as it is and never overwritten, because the second block returns
            /// as soon as the target exists.
            /// </summary>
            private async Task GetFile(string localPath, CancellationToken cancellationToken)
            {
                // Linked so that both the caller's token and a cancel from the progress item stop
                // the download.
                cancelTokenSource = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);

                try
                {
                    if (File.Exists(localPath) &&
                        documentHash == DocumentAttachmentManager.GetDocumentHash(localPath))
                    {
                        await CreateDocumentInfos(localPath).ConfigureAwait(false);
                        return;
                    }

                    string sourcePath = fileObject.GetLocalCopyFullPath();

                    if (localPath != sourcePath &&
                        File.Exists(sourcePath) &&
                        documentHash == DocumentAttachmentManager.GetDocumentHash(sourcePath))
                    {
                        // File.Copy without an overwrite flag throws if the target exists, so any
                        // file there is deleted first after its read-only flag is cleared; the new
                        // copy can carry the source's read-only flag, so that is cleared too.
                        FileInfo info = new FileInfo(localPath);
                        if (info.Exists)
                        {
                            info.Attributes &= ~FileAttributes.ReadOnly;
                            info.Delete();
                        }
                        File.Copy(sourcePath, localPath);
                        info = new FileInfo(localPath);
                        info.Attributes &= ~FileAttributes.ReadOnly;
                        await CreateDocumentInfos(localPath).ConfigureAwait(false);
                        return;
                    }
                }
                catch
                {
                }

                // Reached when the first block threw or found nothing to reuse; it repeats the
                // copy step without deleting anything or creating document infos.
                try
                {
                    if (File.Exists(localPath))
                    {
                        return;
                    }

                    string sourcePath = fileObject.GetLocalCopyFullPath();

                    if (localPath != sourcePath &&
                        File.Exists(sourcePath) &&
                        documentHash == DocumentAttachmentManager.GetDocumentHash(sourcePath))
                    {
                        File.Copy(sourcePath, localPath);
                        new FileInfo(localPath).Attributes &= ~FileAttributes.ReadOnly;
                        return;
                    }
                }
                catch
                {
                }

                // The download gets the linked token, so the progress item's Cancel stops it, and
                // document infos are built only after the file is complete.
                await TryPerformLongTermAction(DownloadFile, localPath, cancelTokenSource.Token).ConfigureAwait(false);
                await CreateDocumentInfos(localPath).ConfigureAwait(false);
            }
            
            /// <summary>
            /// Called by the download loop with the byte count so far; a cancelled token turns into
            /// a BW2CancelledException. The percentage is capped at 100, so 65,536 of 262,144 bytes
            /// gives 25.0. Offset 0 restarts the estimate clock, the first nonzero offset after it
            /// clears the sample fields, and an offset equal to the size marks any progress item
            /// done.
            /// </summary>
            private void Handle_MultiMessageProgress(long offset, long len, CancellationToken cancellationToken)
          {
              if (cancellationToken.IsCancellationRequested)
              {
                  throw new BW2CancelledException("Download aborted");
              }

              longSize = len;
              long lastOffset = longOffset;
              longOffset = offset;
              if (longOffset == 0L)
              {
                  startEstimateTime = DateTime.Now;
              }

              if (longSize > 0L)
              {
                  progressValue = Math.Min(longOffset * 100.0 / longSize, 100.0);
                  currentPos = (int)longOffset;
                  totalSize = (int)longSize;
              }

              if (offset > 0L && lastOffset == 0L)
              {
                  lastTime = DateTime.MinValue;
                  lastValue = 0.0;
              }

              if (longOffset == longSize && ProgressItem != null)
              {
                  ProgressItem.Done();
              }
          }

            /// <summary>
            /// Opens the file read-only with FileShare.Read, so other readers are not blocked, and
            /// uploads it under document.Filename rather than the display name, with the id cast to
            /// int and no Guid.
            /// </summary>
            private async Task CheckIn(string localPath, CancellationToken cancellationToken)
            {
                using (FileStream fileStream = File.Open(localPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    await restClient.ApiV1PrimeDocumentCheckInDocumentAsync((int)document.Id, new Guid?(), new FileParameter(fileStream, document.Filename), cancellationToken)
                        .ConfigureAwait(false);
                }
            }

            private async Task DownloadFile(string localPath, CancellationToken cancellationToken)
            {
                // Marks the transfer as a download before the progress item can appear, so it gets
                // the download style.
                direction = 1;
                
                // The read-only flag is cleared first so that File.OpenWrite can open an existing
                // file.
                if (File.Exists(localPath))
                    File.SetAttributes(localPath, File.GetAttributes(localPath) & ~FileAttributes.ReadOnly);
                try
                {                
                    using (var fileStream = File.OpenWrite(localPath))
                    {
                        using (var response = await restClient.ApiV1PrimeDocumentDownloadPrimeDocumentAsync(new Guid?(document.Guid), cancellationToken).ConfigureAwait(false))
                        {
                            int? responseLength = null;
                            IEnumerable<string> enumerable;
                            // Progress is reported only when a Content-Length header is present;
                            // without one the stream is copied in a single call with no progress
                            // reports.
                            if (response.Headers.TryGetValue("Content-Length", out enumerable))
                            {
                                responseLength = new int?(Convert.ToInt32(enumerable.Single<string>()));
                            }
                            if (responseLength == null)
                            {
                                await response.Stream.CopyToAsync(fileStream).ConfigureAwait(false);
                            }
                            else
                            {
                                // Reads in 128 KB chunks and reports the byte count before each
                                // write, so a cancel stops the loop before the next chunk is
                                // written.
                                byte[] buffer = new byte[131072];
                                int total = 0;
                                Handle_MultiMessageProgress(total, responseLength.Value, cancellationToken);
                                while (true)
                                {
                                    int readCount = await response.Stream.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(false);
                                    if (readCount == 0)
                                        break;
                                    total += readCount;
                                    Handle_MultiMessageProgress(total, responseLength.Value, cancellationToken);
                                    await fileStream.WriteAsync(buffer, 0, readCount, cancellationToken).ConfigureAwait(false);
                                }
                                // The last report passes equal offset and size, which marks the
                                // progress item done.
                                Handle_MultiMessageProgress(responseLength.Value, responseLength.Value, cancellationToken);
                            }
                        }
                        fileStream.Close();
                    }
                }
                catch (Exception)
                {
                    // On any failure the partial file is made deletable, deleted and the exception
                    // rethrown, so no half-written file is left behind for later hash checks.
                    File.SetAttributes(localPath, FileAttributes.Normal);
                    
                    File.Delete(localPath);
                    
                    throw;
                }
            }

            /// <summary>
            /// Runs the action directly, only logging failures, when background processing is off
            /// or the start item is hidden. Otherwise it resets the sampling, starts a 220 ms Forms
            /// timer that drives UpdateProgress, and awaits with ConfigureAwait(true) so that the
            /// finally block resumes on the captured context where the timer was created. The
            /// finally block stops the timer before AfterLongTermAction closes the progress item.
            /// </summary>
            private async Task TryPerformLongTermAction(Func<string, CancellationToken, Task> action, string localPath, CancellationToken cancellationToken)
            {
                if (!portal.Application.FileManager.AttachmentManager.AllowBackgroundProcessing || !portal.Application.StartItem.Visible)
                {
                    try
                    {
                        await action(localPath, cancellationToken).ConfigureAwait(false);
                    }
                    catch (Exception e)
                    {
                        trace.Error1(e, e.Message);
                        throw;
                    }
                }
                else
                {
                    BeforeLongTermAction();
                    portal.Application.DoEvents();
                    timer = new System.Windows.Forms.Timer
                    {
                        Interval = 220,
                        Enabled = true
                    };
                    timer.Tick += m_timer_Tick;

                    try
                    {
                        await action(localPath, cancellationToken).ConfigureAwait(true);
                    }
                    catch (Exception e)
                    {
                        trace.Error1(e, e.Message);
                        throw;
                    }
                    finally
                    {
                        if (timer != null)
                        {
                            timer.Tick -= m_timer_Tick;
                            timer.Enabled = false;
                            timer.Dispose();
                            timer = null;
                        }

                        portal.Application.DoEvents();
                        portal.Application.DoEvents();
                        AfterLongTermAction();
                        portal.Application.DoEvents();
                    }
                }
            }

            /// <summary>
            /// Marks the start of the request for the 2-second threshold and clears the last
            /// sample.
            /// </summary>
            private void BeforeLongTermAction()
            {
                startRequestTime = DateTime.Now;
                lastTime = DateTime.MinValue;
                lastValue = 0.0;
            }

            /// <summary>
            /// Creates the progress item at most once per action; assigning it through the property
            /// subscribes its Cancel event.
            /// </summary>
            private void DetectedLongTermAction()
            {
                if (ProgressItem != null)
                    return;

                ProgressItem = portal.CreateProgressItem();
                ProgressItem.AllowCancel = true;
                ProgressItem.TitleIcon = "filetransfer";
                ProgressItem.Line1 = document.DisplayFilename;

                if (direction == 0)
                {
                    ProgressItem.ProgressColor = Color.DarkGreen;
                    ProgressItem.Title = GetCaptionByKey("UploadProgress");
                    ProgressItem.TitleIcon = "filetransfer_up";
                }
                else
                {
                    ProgressItem.ProgressColor = Color.DarkBlue;
                    ProgressItem.Title = GetCaptionByKey("DownloadProgress");
                    ProgressItem.TitleIcon = "filetransfer_down";
                }

                ProgressItem.ProgressPercent = progressValue;
                ProgressItem.Show();
            }

            private string GetCaptionByKey(string s)
            {
                return translationService.GetTranslationByKey(s);
            }

            /// <summary>
            /// Gives the item a final update, marks it done and clears it, which also unsubscribes
            /// the Cancel handler.
            /// </summary>
            private void AfterLongTermAction()
            {
                if (ProgressItem == null)
                    return;
                UpdateProgress();
                ProgressItem.Done();
                ProgressItem = null;
            }

            /// <summary>
            /// The download reads and writes receive this token, and Handle_MultiMessageProgress
            /// throws on the next chunk once it is cancelled.
            /// </summary>
            private void ProgressItemCancel(ProgressItem progressItem)
            {
                cancelTokenSource?.Cancel();
            }

            /// <summary>
            /// The timer is disabled while updating so that ticks cannot overlap; if an update
            /// throws, the exception is swallowed and the timer stays off for the rest of the
            /// action.
            /// </summary>
            private void m_timer_Tick(object sender, EventArgs e)
            {
                try
                {
                    timer.Enabled = false;
                    UpdateProgress();
                    timer.Enabled = true;
                }
                catch (Exception)
                {
                }
            }


            /// <summary>
            /// Skips all work when the percentage has not changed, and takes a new sample at most
            /// once a second. From two samples it computes the remaining time at the recent rate
            /// and at the overall rate, weights them 1 to 39, and rounds up to a multiple of 5
            /// seconds.
            /// </summary>
            private void UpdateProgress()
            {
                bool detected = false;
                bool showProgress = false;

                if (progressValue == lastValue)
                {
                    return;
                }

                DateTime now = DateTime.Now;

                if (lastTime == DateTime.MinValue || now.Subtract(lastTime).TotalMilliseconds >= 1000.0)
                {
                    if (lastTime != DateTime.MinValue && progressValue > 0.0 && progressValue < 100.0)
                    {
                        // Example: 20% then 30% one second apart, 6 seconds after offset 0: the
                        // recent rate gives 1/0.10*0.70 = 7 s, the overall rate gives
                        // 0.70*(6/0.30) = 14 s, and (7 + 14*39)/200 = 2.765 rounds up to 3, times
                        // 5 gives 15 s.
                        double estimateEndMilliseconds = now.Subtract(lastTime).TotalSeconds / ((progressValue - lastValue) / 100.0) * (100.0 - progressValue) / 100.0;
                        double estimateEndBeforeMilliseconds = (100.0 - progressValue) / 100.0 * (now.Subtract(startEstimateTime).TotalSeconds / (progressValue / 100.0));
                        double d = Math.Ceiling((estimateEndMilliseconds + (estimateEndBeforeMilliseconds * 39.0)) / 200.0) * 5.0;

                        try
                        {
                            estimate = (int)Math.Round(d);
                        }
                        catch (OverflowException)
                        {
                            estimate = int.MaxValue;
                        }

                        detected = true;
                    }
                    lastValue = progressValue;
                    lastTime = now;
                    showProgress = true;
                }

                if (ProgressItem == null)
                {
                    // The item appears only after at least 2 seconds and an estimate of 5 seconds
                    // or more, so short transfers never show it.
                    if (now.Subtract(startRequestTime).TotalSeconds >= 2.0 && estimate >= 5)
                    {
                        DetectedLongTermAction();
                        detected = true;
                    }
                }

                if (ProgressItem != null)
                {
                    // At 0% the colour and icon for the direction are applied again.
                    if (progressValue == 0.0)
                    {
                        if (direction == 0)
                        {
                            ProgressItem.ProgressColor = Color.DarkGreen;
                            ProgressItem.TitleIcon = "filetransfer_up";
                        }
                        else
                        {
                            ProgressItem.ProgressColor = Color.DarkBlue;
                            ProgressItem.TitleIcon = "filetransfer_down";
                        }
                    }

                    if (showProgress)
                    {
                        ProgressItem.ProgressPercent = progressValue;
                    }

                    // The byte text and time are refreshed only on a sample that produced an
                    // estimate or just created the item.
                    if (!detected)
                    {
                        return;
                    }

                    double totalTmp = totalSize;
                    double currentPosTmp = currentPos;
                    int index = 0;

                    string[] postfix = { "B", "KB", "MB", "GB" };

                    // Divides by 1024 until the total fits, stopping at GB: 5,242,880 bytes
                    // becomes 5120 KB and then 5.0 MB, so 2.5 MB done shows as "2.5/5.0 MB".
                    while (totalTmp > 1024.0 && index < postfix.GetUpperBound(0))
                    {
                        index++;
                        totalTmp /= 1024.0;
                        currentPosTmp /= 1024.0;
                    }

                    string text = Strings.Format(currentPosTmp, "#,##0.0") + "/" + Strings.Format(totalTmp, "#,##0.0") + " " + postfix[index];

                    // int.MaxValue marks an overflowed estimate, so only the byte text is shown;
                    // otherwise 15 seconds is appended as "(00:00:15)".
                    if (estimate < int.MaxValue)
                    {
                        ProgressItem.ProgressText = string.Concat(text, " (", TimeSpan.FromSeconds(estimate), ")");
                    }
                    else
                    {
                        ProgressItem.ProgressText = text;
                    }
                }
            }

            /// <summary>
            /// Disposes through the field rather than the property, so the Cancel handler is not
            /// unsubscribed here.
            /// </summary>
            public void Dispose()
            {
                ((IDisposable)progressItem)?.Dispose();
                timer?.Dispose();
                cancelTokenSource?.Dispose();
            }
        }
    }

    /// <summary>
    /// Builds the local paths of one document under the attachment manager's base path,
    /// CheckedOut\&lt;guid&gt;\&lt;name&gt; for the check-out and Copy\&lt;guid&gt;\&lt;name&gt;
    /// for the copy, and switches to shorter folders when a path would reach 260 characters.
    /// </summary>
    public class FileObject
    {
        private readonly Portal portal;
        private readonly string displayFilename;
        private readonly string documentGuidAsString;

        public FileObject(Portal portal, string displayFilename, string documentGuidAsString)
        {
            this.portal = portal;
            this.displayFilename = GetFileNamePart(displayFilename);
            this.documentGuidAsString = documentGuidAsString;
        }

        /// <summary>
        /// Keeps only the part after the last directory or volume separator, so "C:\a\b.docx" gives
        /// "b.docx"; "." and ".." become empty, and null stays null.
        /// </summary>
        private static string GetFileNamePart(string name)
        {
            if (name == null)
            {
                return null;
            }

            string fileName = name.Substring(name.LastIndexOfAny(new[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar, Path.VolumeSeparatorChar }) + 1);
            return fileName == "." || fileName == ".." ? string.Empty : fileName;
        }

        /// <summary>
        /// Any failure, including a failed cast when the attachment manager is of another type,
        /// falls back to BW2_Documents under the Personal folder.
        /// </summary>
        private string GetDocumentBasePath()
        {
            try
            {
                return ((DocumentAttachmentManager) portal.Application.FileManager.AttachmentManager).GetDocumentBasePath();
            }
            catch
            {
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BW2_Documents\\";
            }
        }

        /// <summary>
        /// Falls back the same way as GetDocumentBasePath, to a Copy folder under BW2_Documents.
        /// </summary>
        private string GetDocumentShortCopyPath()
        {
            try
            {
                return ((DocumentAttachmentManager)portal.Application.FileManager.AttachmentManager).GetDocumentShortCopyPath();
            }
            catch
            {
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BW2_Documents\\Copy\\";
            }
        }

        public string GetLocalCheckoutFileName()
        {
            return GetLocalCheckoutPath() + displayFilename;
        }

        public string GetLocalCheckoutPath()
        {
            return GetDocumentBasePath() + "CheckedOut\\" + documentGuidAsString + "\\";
        }

        public string GetLocalCopyFullPath()
        {
            return GetLocalCopyPath() + displayFilename;
        }

        /// <summary>
        /// A null additionalGuid gets a new Guid. When the prefix is over 248 characters or the
        /// full path would reach 260, the document guid is dropped, and an empty additionalGuid
        /// leaves only the Copy folder. If the path is still too long, a bare file name without any
        /// folder is returned.
        /// </summary>
        public string GetLocalTempFileName(string additionalGuid = null)
        {
            if (additionalGuid == null)
            {
                additionalGuid = Guid.NewGuid().ToString();
            }

            string str = GetDocumentBasePath() + "Copy\\" + documentGuidAsString + "_" + additionalGuid + "_";

            string filename = displayFilename;

            if (str.Length > 248 || (str.Length + filename.Length) >= 260)
            {
                if (!string.IsNullOrEmpty(additionalGuid))
                {
                    str = GetDocumentBasePath() + "Copy\\" + additionalGuid + "_";
                }
                else
                {
                    str = GetDocumentBasePath() + "Copy\\";
                }
            }

            if (str.Length + filename.Length >= 260)
            {
                return additionalGuid + displayFilename;
            }

            return str + filename;
        }

        /// <summary>
        /// Here a null display name counts as empty; when the guid folder plus the name reaches 260
        /// characters, the short copy path is used instead.
        /// </summary>
        private string GetLocalCopyPath()
        {
            string localCopyPath = GetDocumentBasePath() + "Copy\\" + documentGuidAsString + "\\";

            string filename = displayFilename ?? string.Empty;

            if ((localCopyPath.Length + filename.Length) >= 260)
            {
                return GetLocalShortCopyPath();
            }

            return localCopyPath;
        }

        /// <summary>
        /// If even the short path with the guid folder reaches 260 characters, the file goes
        /// straight into the short copy folder with no guid folder.
        /// </summary>
        private string GetLocalShortCopyPath()
        {
            string localShortCopyPath = GetDocumentShortCopyPath() + documentGuidAsString + "\\";
            if ((localShortCopyPath.Length + displayFilename.Length) >= 260)
            {
                return GetDocumentShortCopyPath();
            }
            return localShortCopyPath;
        }

        /// <summary>
        /// Does nothing for a missing file, and clears the read-only flag first so that
        /// FileInfo.Delete can remove read-only copies.
        /// </summary>
        public void DeleteFile(string path)
        {
            if (!File.Exists(path))
            {
                return;
            }

            FileInfo fileInfo = new FileInfo(path);
            fileInfo.Attributes = fileInfo.Attributes & ~FileAttributes.ReadOnly;
            fileInfo.Delete();
        }

    }
}
