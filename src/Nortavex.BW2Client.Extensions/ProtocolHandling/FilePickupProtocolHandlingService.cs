/*
 * Watches the mail file directory for new files with an extension chosen by the subclass and hands
 * each one to the subclass's PickupFile. Run optionally deletes leftover matching files first,
 * then starts the watcher; Dispose releases it. For each Created event, PickupFile runs and then
 * the file is deleted. Any exception is logged through the portal trace and not rethrown, so one
 * bad file does not stop later events. Deleting a file also removes a sibling directory named
 * after the file without its extension.
 */
using System;
using System.IO;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.ProtocolHandling;

/// <summary>
/// Performs protocol handling using FileSystemWatcher.
/// </summary>
public abstract class FilePickupProtocolHandlingService(Portal portal) : IProtocolHandlingService, IDisposable
{
	private FileSystemWatcher fileSystemWatcher;

	protected Portal Portal { get; } = portal;

	/// <summary>
	/// Resolved once, when the service is constructed; the watcher and Clear both use this
	/// directory.
	/// </summary>
	protected string FileDirectoryName { get; } = EMailIntegration.GetEnsuredMailFileDirectory();

	protected abstract bool IsClearOnStart { get; }

	protected abstract string FileExtension { get; }

	public void Dispose()
	{
		this.fileSystemWatcher?.Dispose();
	}

	public void Run(IApplicationContext context)
	{
		// For example, the extension "primeref" gives the filter "*.primeref".
		var pattern = "*." + this.FileExtension;

		if (this.IsClearOnStart)
		{
			this.Clear(pattern);
		}

		this.fileSystemWatcher = new FileSystemWatcher(this.FileDirectoryName, pattern);
		this.fileSystemWatcher.EnableRaisingEvents = true;
		this.fileSystemWatcher.Created += (s, e) =>
		                                  {
			                                  try
			                                  {
				                                  this.PickupFile(context, e.FullPath);
				                                  // Delete runs only if PickupFile returned normally;
				                                  // if PickupFile throws, the file is left in place
				                                  // and only the exception is logged.
				                                  this.Delete(e.FullPath);
			                                  }
			                                  catch (Exception exception)
			                                  {
				                                  this.Portal.Trace.Log(exception, this);
			                                  }
		                                  };
	}

	protected abstract void PickupFile(IApplicationContext context, string fileName);

	/// <summary>
	/// Each file is deleted in its own try block, so a locked file is logged and the loop moves on
	/// to the rest.
	/// </summary>
	private void Clear(string pattern)
	{
		foreach (var fileName in Directory.GetFiles(this.FileDirectoryName, pattern))
		{
			try
			{
				this.Delete(fileName);
			}
			catch (Exception exception)
			{
				this.Portal.Trace.Log(exception, this);
			}
		}
	}

	private void Delete(string fileName)
	{
		var fileInfo = new FileInfo(fileName);
		// For example, "...\x.primeref" gives the sibling directory "...\x", which is removed with
		// its contents.
		var directoryName = Path.Combine(fileInfo.DirectoryName, Path.GetFileNameWithoutExtension(fileInfo.Name));
		if (Directory.Exists(directoryName))
		{
			Directory.Delete(directoryName, true);
		}

		// FileInfo.Delete fails on read-only files, so the attributes are reset to Normal first.
		fileInfo.Attributes = FileAttributes.Normal;
		fileInfo.Delete();
	}
}
