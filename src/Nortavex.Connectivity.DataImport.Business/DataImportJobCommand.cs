/*
 * Runs the unified import job, which parses the XML held in the "DataImportConfig" job parameter
 * and handles each Import element in turn. For every Import element, it expands the PathSelector
 * into a list of files, then builds and runs one DataImport per file. OnExecute wraps Process: a
 * cancellation ends the job as Interrupted, and any other exception marks the job as failed,
 * reschedules it by configuration and notifies system administrators. The three m_ fields are
 * shared state. Process sets them for each import before that import starts, and the throttled
 * progress callback reads them.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using System.IO;
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using static Nortavex.Business.Constants.Common;

namespace Nortavex.Connectivity.DataImport
{
	public class DataImportJobCommand : JobCommandBase
	{
		/// <summary>
		/// Represent the Import TraceSource
		/// </summary>
		public static TraceSource ts = new TraceSource("Connectivity.Import");

		/// <summary>
		/// Gets an instance to notification service
		/// </summary>
		private readonly INotificationService notificationService = ContainerFactory.GetItem<INotificationService>(null);

		/// <summary>
		/// Keeps the display name of the Import process which is currently executed
		/// </summary>
		private string m_CurrentImportName = null;

		/// <summary>
		/// Keeps the start time for the import process which is currently executed
		/// </summary>
		private long m_CurrentImportStartTicks;

		/// <summary>
		/// Keeps the last update time
		/// </summary>
		private long m_LastProgressUpdateTicks;

		/// <summary>
		/// Executes the job
		/// </summary>
		public override void OnExecute()
		{
			base.OnExecute();

			this.DeadlockTimeSeconds = 300;

			try
			{
				ts.TraceEvent(TraceEventType.Verbose, 1, "Starting unified import...");

				this.UpdateJob("Starting unified import...", 0, 0, 0, 0, JobNotificationIcon.ID.OK);

				Process();

				this.UpdateJob("Unified import completed", 0, 0, 0, 0, JobNotificationIcon.ID.OK);

				// A successful run ends as Scheduled instead of Completed when the job is marked
				// as rescheduled.
				if (this.IsRescheduled)
				{
					this.Status = ResultCode.Scheduled;
				}
				else
				{
					this.Status = ResultCode.Completed;
				}
			}
			catch (BW2CancelledException)
			{
				// Cancellation only logs a warning and sets Interrupted. It does not reschedule
				// the job or send a notification.
				ts.TraceEvent(TraceEventType.Warning, 1, "Unified import with Exchange has been cancelled");
				this.Status = ResultCode.Interrupted;
			}
			catch (Exception ex)
			{
				// This branch also receives an error rethrown from Process for a single import, so
				// one failed import stops all the imports after it.
				ts.TraceEvent(TraceEventType.Error, 1, "Unified import failed: " + ex.Message);
				this.UpdateJob("Unified import failed", 0, 0, 0, 0, JobNotificationIcon.ID.Warning);

				this.RescheduleByConfiguration();
				NotifyAboutFailedJob();
			}
		}

		/// <summary>
		/// Initiate the import processes based on the input XML configuration
		/// </summary>
		protected void Process()
		{
			// A missing or empty configuration is not an error. Process returns and the job ends
			// as completed.
			if (string.IsNullOrEmpty(this.Params["DataImportConfig"]))
			{
				ts.TraceEvent(TraceEventType.Information, 1, "Unified import job has an empty configuration. No import process to be executed.");
				return;
			}

			XElement rootConfig = null;

			try
			{
				// A parse error is wrapped in an ArgumentException that carries only the parser
				// message, and OnExecute treats it as a failed job.
				rootConfig = XElement.Parse(this.Params["DataImportConfig"]);
			}
			catch (Exception ex)
			{
				throw new ArgumentException("Failed to parse command job configuration:" + ex.Message);
			}

			// Descendants finds Import elements at any depth, and they run one after another in
			// document order.
			foreach (XElement importElement in rootConfig.Descendants("Import"))
			{
				try
				{
					DataImportConfig importConfig = new DataImportConfig(importElement);

					// These fields must be set before the import starts because the progress
					// callback reads them. Resetting the last update time to now means no progress
					// message is posted during the first 2 seconds.
					m_CurrentImportName = importConfig.Name;
					m_CurrentImportStartTicks = System.DateTime.Now.Ticks;
					m_LastProgressUpdateTicks = System.DateTime.Now.Ticks;
					ts.TraceEvent(TraceEventType.Verbose, 1, "Starting import process [{0}] ....", m_CurrentImportName);
					this.UpdateJob($"Starting import process [{m_CurrentImportName}] ....", 0, 0, 0, 0, JobNotificationIcon.ID.OK);

					XElement pathSelectorRoot = importConfig.ReaderElement.Element("PathSelector");

					if (pathSelectorRoot != null)
					{
						// A Path element is created if missing, so the loop below can overwrite
						// its value for each file. The reader element is changed in place, so each
						// new builder reads the current file path.
						if (importConfig.ReaderElement.Element("Path") == null)
						{
							importConfig.ReaderElement.Add(new XElement("Path"));
						}

						foreach (string f in ResolvePathSelector(pathSelectorRoot))
						{
							ts.TraceEvent(TraceEventType.Verbose, 1, "Configuring reader with path [{0}] ....", f);
							importConfig.ReaderElement.Element("Path").Value = f;
							// A new builder and DataImport are created for every file.
							DataImportBuilder importBuilder = new DataImportBuilder(Portal, importConfig);
							DataImport iProc = importBuilder.BuildDataImport();

							// Progress is throttled through UpdateJob. The import is cancelled
							// when the service is stopping, or when UpdateJob throws
							// BW2CancelledException.
							iProc.OnImportProgress += (percent, message) =>
							{
								try
								{
									UpdateJob(percent, message);

									if (this.ServiceStopping)
									{
										iProc.Cancel();
									}
								}
								catch (BW2CancelledException)
								{
									ts.TraceEvent(TraceEventType.Warning, 0, "Import job has been cancelled. Stopping import....");
									iProc.Cancel();
								}
							};

							iProc.Import();
						}
					}
					else
					{
						ts.TraceEvent(TraceEventType.Verbose, 1, "There is no PathSelector in the job configuration. No files to process.");
					}

					ts.TraceEvent(TraceEventType.Verbose, 1, "Import process [{0}] completed", m_CurrentImportName);
				}
				catch (Exception ex)
				{
					// The rethrow stops the remaining Import elements and lets OnExecute handle
					// the failure.
					ts.TraceEvent(TraceEventType.Error, 1, "Import process[{0}] failed due to an unexpected error: [{1}].", m_CurrentImportName, ex.Message);
					throw;
				}
			}
		}

		/// <summary>
		/// Resolves the list of full file paths that match the specification of the PathSelector
		/// </summary>
		/// <returns>IEnumerable of selected full file paths</returns>
		private IEnumerable<string> ResolvePathSelector(XElement pathSelectorElement)
		{
			if (pathSelectorElement == null)
			{
				throw new ArgumentNullException("Path selection cannot be null");
			}

			// Folder is required. IncludeFiles defaults to "*" and ExcludeFiles is optional.
			string folder = (pathSelectorElement.Element("Folder") != null) ? pathSelectorElement.Element("Folder").Value : null;

			if (string.IsNullOrEmpty(folder))
			{
				throw new ArgumentException("Path selection requires a valid folder");
			}

			string includePattern = (pathSelectorElement.Element("IncludeFiles") != null) ? pathSelectorElement.Element("IncludeFiles").Value : "*";
			string excludePattern = (pathSelectorElement.Element("ExcludeFiles") != null) ? pathSelectorElement.Element("ExcludeFiles").Value : null;

			// Only the top folder is searched, and Directory.GetFiles throws if the folder does
			// not exist.
			string[] filesToProcess = Directory.GetFiles(folder, includePattern, SearchOption.TopDirectoryOnly);

			ts.TraceEvent(TraceEventType.Verbose, 1, "Search by IncludeFiles pattern [{0}] in folder [{1}] found {2} matches", includePattern, folder, (filesToProcess != null) ? filesToProcess.Length : 0);

			if (!string.IsNullOrEmpty(excludePattern))
			{
				string[] filesToExclude = Directory.GetFiles(folder, excludePattern, SearchOption.TopDirectoryOnly);

				if (filesToExclude != null && filesToExclude.Length > 0)
				{
					// Both lists come from the same folder, so their full paths compare equal and
					// Except can remove the excluded files.
					filesToProcess = filesToProcess.Except(filesToExclude).ToArray();
				}

				ts.TraceEvent(TraceEventType.Verbose, 1, "Applying ExcludeFiles pattern [{0}] resulted in {1} matches", excludePattern, (filesToProcess != null) ? filesToProcess.Length : 0);
			}

			return filesToProcess;
		}

		/// <summary>
		/// Updates the job progress based on the information received from the importer
		/// </summary>
		/// <param name="percent">percentage of complete progress</param>
		/// <param name="message">The message to be written in the job description</param>
		private void UpdateJob(double percent, string message)
		{
			long n = DateTime.Now.Ticks;

			// A message is posted at most once every 2000 ms. For example, if the last post was at
			// 0 s, a report at 1.5 s is dropped and a report at 2.1 s is posted, which moves the
			// last post to 2.1 s.
			if (TimeSpan.FromTicks(n - m_LastProgressUpdateTicks).TotalMilliseconds < 2000)
			{
				return;
			}

			Interlocked.Exchange(ref m_LastProgressUpdateTicks, n);
			// The text shows the whole seconds elapsed since the current import started. The
			// percent is rounded to an integer, so 42.6 is shown as 43.
			this.UpdateJob($"Unified import job is executing [{m_CurrentImportName}] for {TimeSpan.FromTicks(DateTime.Now.Ticks - m_CurrentImportStartTicks).TotalSeconds:F0} seconds: {message}", 0, 0, 0, Convert.ToInt32(percent), JobNotificationIcon.ID.OK);
		}

		/// <summary>
		/// Notifies System Administrator users about a failed job
		/// </summary>
		private void NotifyAboutFailedJob()
		{
			LocalizableMessage title = new LocalizableMessage("DataImportJobFailed");
			// The job definition's medium text from the cache names the failed job in the
			// notification title.
			title.SetString("JobName", Portal.Cache.GetItemTextMedium(this.JobDefintion_ID));
			LocalizableMessage text = new LocalizableMessage("DataImportJobFailedText");
			notificationService.TryCreateSystemAdministratorNotification(new NotificationParameters(Nortavex.ObjectModel.ItemUniqueId.Empty, title, text, Dimensions.UserNotificationTypeInvalidJobs.Id, "NotifyAboutFailedJob"));
		}
	}
}
