/*
 * Shows HTML in a WinForms WebBrowser on behalf of a business item, loading either a file or an
 * HTML string and remembering which one it was so the content can be restored. The first
 * navigation after each load is let through; later ones are cancelled and passed to the business
 * item's interactive execution, which opens portal links, scrolls to in-page anchors or opens
 * external links. Each completed document gets click and mouse-down handlers. A click looks for a
 * file link to open, and a right-click builds a save or copy context menu through the wrapper.
 * Copying tries the browser's own Copy command first, falls back to filling the clipboard by hand,
 * and rewrites relative "Temp_files" paths to absolute ones.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

using mshtml;

namespace Nortavex.Controls
	{
	public class HTMLViewerBase : WebBrowser
	{
		/// <summary>
		/// Shared by all instances: tsControls logs click, menu and copy errors, and tsTextEditors
		/// logs the wrong-scheme reload notice.
		/// </summary>
		protected static TraceSource tsControls = new TraceSource("Client.Controls");
		protected static TraceSource tsTextEditors = new TraceSource("Client.Controls.TextEditors");

		/// <summary>
		/// Its ExecuteAsInteractive wraps the handling of cancelled navigations and document
		/// clicks.
		/// </summary>
		private BusinessItem m_bItem;

		/// <summary>
		/// LoadDocument and LoadHtml set one of m_CurrentHtml and m_CurrentFile and null the other;
		/// OnDocumentCompleted uses them to reload content.
		/// </summary>
		private string m_CurrentHtml;

		private string m_CurrentFile;

		/// <summary>
		/// Handles copy, print and context-menu requests; when null, Ctrl+C and Ctrl+P fall back to
		/// CopySelected and the print preview dialog.
		/// </summary>
		private IHTMLViewerWrapper m_Wrapper;

		/// <summary>
		/// Element under the cursor at the last mouse-down; SaveImage and CopyDataToClipboard read
		/// its src, so they depend on a prior mouse-down.
		/// </summary>
		private HtmlElement m_CurrentHtmlElement;

		/// <summary>
		/// Makes Dispose(true) detach handlers at most once.
		/// </summary>
		private bool m_IsDisposed;

		private const int FEATURE_DISABLE_NAVIGATION_SOUNDS = 21;

		/// <summary>
		/// Only SET_FEATURE_ON_PROCESS is passed, so the setting applies to the whole process
		/// rather than just the calling thread.
		/// </summary>
		private const int SET_FEATURE_ON_THREAD = 0x00000001;
		private const int SET_FEATURE_ON_PROCESS = 0x00000002;
		private const int SET_FEATURE_IN_REGISTRY = 0x00000004;
		private const int SET_FEATURE_ON_THREAD_LOCALMACHINE = 0x00000008;
		private const int SET_FEATURE_ON_THREAD_INTRANET = 0x00000010;
		private const int SET_FEATURE_ON_THREAD_TRUSTED = 0x00000020;
		private const int SET_FEATURE_ON_THREAD_INTERNET = 0x00000040;
		private const int SET_FEATURE_ON_THREAD_RESTRICTED = 0x00000080;

		[DllImport("urlmon.dll")]
		[PreserveSig]
		[return: MarshalAs(UnmanagedType.Error)]
		static extern Int32 CoInternetSetFeatureEnabled(
			Int32 FeatureEntry,
			[MarshalAs(UnmanagedType.U4)] Int32 dwFlags,
			bool fEnable
		);

		/// <summary>
		/// True means the next navigation is the content load itself and passes through; once it is
		/// cleared, navigations are cancelled and treated as link clicks.
		/// </summary>
		private bool FirstNavigate
		{
			get;
			set;
		}

		/// <summary>
		/// When true, OnNavigating skips all custom handling and every navigation goes ahead
		/// normally.
		/// </summary>
		public bool SuppressCustomNavigation
		{
			get;
			set;
		}

		private string m_ContentPath = "";

		/// <summary>
		/// Starts hidden, with browser shortcuts and the built-in context menu turned off;
		/// assigning an empty DocumentText begins loading a blank document.
		/// </summary>
		public HTMLViewerBase(IHTMLViewerWrapper wrapper, BusinessItem bItem)
		{
			this.m_Wrapper = wrapper;
			this.m_bItem = bItem;

			this.Visible = false;

			this.WebBrowserShortcutsEnabled = false;
			this.IsWebBrowserContextMenuEnabled = false;
			this.FirstNavigate = true;

			this.DocumentText = "";

			// Turns off navigation click sounds for the whole process.
			Int32 result = CoInternetSetFeatureEnabled(FEATURE_DISABLE_NAVIGATION_SOUNDS, SET_FEATURE_ON_PROCESS, true);
		}

		/// <summary>
		/// The constructor does not call this, so callers must call it to get the Ctrl+C/Ctrl+P
		/// handling and the new-window redirect.
		/// </summary>
		public void BindDefaultHandlers()
		{
			this.PreviewKeyDown += OnPreviewKeyDownDefault;
			this.NewWindow += OnOpenNewWindow;
		}

		protected override void OnDocumentCompleted(WebBrowserDocumentCompletedEventArgs e)
		{
			base.OnDocumentCompleted(e);

			if (this.Document != null)
				{
				// Removing each handler before adding it keeps one subscription if the same
				// Document completes more than once.
				this.Document.Click -= DocumentClickHandler;
				this.Document.Click += DocumentClickHandler;
				this.Document.MouseDown -= DocumentMouseDownHandler;
				this.Document.MouseDown += DocumentMouseDownHandler;

				// Every element gets a Drag handler that cancels the drag; OnNavigating removes
				// them on the first navigation.
				foreach (HtmlElement element in this.Document.All)
					{
					//disable D&D operation of <img>...
					element.Drag += OnDrag;

					const String attrTitle = "title";
					const String attrHref = "href";

					if (element.TagName == "A")
						{
						String title = String.Empty;

						if (!String.IsNullOrEmpty(element.GetAttribute(attrTitle)))
							title += element.GetAttribute(attrTitle) + Environment.NewLine;

						title += element.GetAttribute(attrHref);

						element.SetAttribute(attrTitle, title);
						}
					}
				}
			// A document loaded under any scheme other than about: or file: triggers a reload of
			// the last file, or else the last HTML string; if neither is set, nothing is reloaded.
			if (e.Url.Scheme != "about" && e.Url.Scheme != Uri.UriSchemeFile)
				{
				tsTextEditors.TraceEvent(TraceEventType.Information, 1,
					"Document loaded has a wrong url schema: {0}. Trying to reload previous content....", e.Url.Scheme);

				if (!String.IsNullOrEmpty(m_CurrentFile))
					LoadDocument(m_CurrentFile);
				else if (!String.IsNullOrEmpty(m_CurrentHtml))
					LoadHtml(m_CurrentHtml);
				}
		}

		private void OnDrag(Object sender, HtmlElementEventArgs e)
		{
			// Setting ReturnValue to false cancels the HTML drag operation.
			e.ReturnValue = false;
		}

		protected override void OnNavigating(WebBrowserNavigatingEventArgs e)
		{
			if (!this.SuppressCustomNavigation)
				{
				if (this.FirstNavigate)
					{
					// The load navigation passes through and turns dragging back on by removing
					// the OnDrag handlers.
					this.FirstNavigate = false;

					if (this.Document != null)
						{
						foreach (HtmlElement element in this.Document.All)
							{
							//enable D&D operation of <img>... (elements)
							element.Drag -= OnDrag;
							}
						}
					}
				else
					{
					// Cancellation is set before the lambda runs, and the lambda captures e to
					// read its Url.
					e.Cancel = true;

					m_bItem.ExecuteAsInteractive<IInteractive>((IInteractive i) =>
						{
						// primeref links go to the portal helper instead of the browser.
						if (e.Url.Scheme == "primeref")
							{
							Utils.OpenPortalLink(e.Url.ToString());

							return;
							}

						// file-scheme navigations are only cancelled here; file links are opened
						// by DocumentClickHandler.
						if (e.Url.Scheme != "file")
							{
							String url = e.Url.OriginalString;
							String anchor = Utils.ParseAnchorName(url);

							// A link naming an anchor scrolls within the current document instead
							// of opening anything.
							if (!String.IsNullOrEmpty(anchor))
								{
								//scrolling anchor
								this.ScrollToAnchor(anchor);

								return;
								}

							if (url.StartsWith("about:www"))
							{
							    url = url.Replace("about:www", "http://www");
							}

							Utils.OpenExternLink(url);
							}
						}, this);
					}
				}

			base.OnNavigating(e);
		}

		/// <summary>
		/// Blocks the popup and navigates this control to the current StatusText; unless
		/// FirstNavigate is still set, OnNavigating cancels that and handles it as a link.
		/// </summary>
		private void OnOpenNewWindow(Object sender, System.ComponentModel.CancelEventArgs e)
		{
			e.Cancel = true;

			this.Navigate(this.StatusText);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && !m_IsDisposed)
				{
				m_IsDisposed = true;

				this.PreviewKeyDown -= OnPreviewKeyDownDefault;
				this.NewWindow -= OnOpenNewWindow;

				if (this.Document != null)
					{
					this.Document.Click -= DocumentClickHandler;
					this.Document.MouseDown -= DocumentMouseDownHandler;

					foreach (HtmlElement element in this.Document.All)
						element.Drag -= OnDrag;
					}
				}

			base.Dispose(disposing);
		}

		/// <summary>
		/// A missing file is ignored and the previous content stays; FirstNavigate is set before
		/// Navigate so that the load itself is not cancelled.
		/// </summary>
		public void LoadDocument(String filePath)
		{
			if (File.Exists(filePath))
				{
				this.FirstNavigate = true;

				m_ContentPath = Path.GetFullPath(filePath);
				this.Navigate(filePath);
				m_CurrentFile = filePath;
				m_CurrentHtml = null;
				}
		}

		/// <summary>
		/// A null string is ignored. When visible, assigning DocumentText navigates and uses up
		/// FirstNavigate; when hidden, Document.Write fires no navigation, so FirstNavigate is
		/// cleared at once.
		/// </summary>
		public void LoadHtml(String html)
		{
			if (html != null)
				{
				this.FirstNavigate = true;

				m_ContentPath = null;

				if (this.Visible)
					{
					this.Document.OpenNew(true);
					this.DocumentText = html;
					}
				else
					{
					this.Document.OpenNew(true);
					this.Document.Write(html);
					this.FirstNavigate = false;
					}

				m_CurrentHtml = html;
				m_CurrentFile = null;
				}
		}

		/// <summary>
		/// The keys match the items that DocumentMouseDownHandler adds to the menu.
		/// </summary>
		protected void OnContextMenuItemClick(OblaTec.BW2Browser.Tools.MenuItem sender, MouseButtons Button)
		{
			switch (sender.Key)
				{
				case "saveImage":
					this.SaveImage();
					break;

				case "copyToClipboard":
					this.CopyDataToClipboard();
					break;

				default:
					break;
				}
		}

		protected override void OnVisibleChanged(System.EventArgs e)
		{
			base.OnVisibleChanged(e);

			// Dropping is turned off whenever the control becomes visible, so dropped files do not
			// replace the content.
			if (this.AllowWebBrowserDrop == true && this.Visible == true)
				{
				this.AllowWebBrowserDrop = false;
				}
		}

		public void OnPreviewKeyDownDefault(object sender, PreviewKeyDownEventArgs e)
		{
			// Modifiers must equal Control exactly, so Ctrl+Shift+C or Ctrl+Alt+P do not match.
			if (e.Modifiers == Keys.Control && e.KeyCode == Keys.C)
			{
				if (m_Wrapper != null)
				{
				    m_Wrapper.CopyCommand(false);
				}
				else
				{
					this.CopySelected();
				}
				return;
			}

			if (e.Modifiers == Keys.Control && e.KeyCode == Keys.P)
			{
				if (m_Wrapper != null)
				    m_Wrapper.PrintCommand();
				else
					this.ShowPrintPreviewDialog();
			}
		}

		private void DocumentClickHandler(object sender, HtmlElementEventArgs e)
		{
			m_bItem.ExecuteAsInteractive<IInteractive>((IInteractive interactive) =>
				{
				try
					{
					var element = (sender as HtmlDocument).GetElementFromPoint(e.ClientMousePosition);

					if (element != null)
						{
						var currentElement = element;
						// Checks the clicked element and at most two ancestors, so a click on text
						// inside an <a> still finds the parent's href.
						int nTry = 3;

						while (currentElement != null && nTry-- > 0)
							{
							String link = String.Empty;

							// OuterHtml starts with "<", so a check above 0 matches any occurrence
							// of "href".
							if (currentElement.OuterHtml.IndexOf("href") > 0)
								link = currentElement.GetAttribute("href");

							if (!String.IsNullOrEmpty(link))
								{
								//open attachments...
								if (!link.StartsWith("file://"))
									break;

								if (link.IndexOf("primeref://") > 0)
									//open transaction...
									Utils.OpenPortalLink(link);

								else if (!String.IsNullOrEmpty(Utils.ParseAnchorName(link)))
									break;

								else if (link.IndexOf("Temp") > 0)
									{
									// Walks back through the path segments until one parses as a
									// GUID, and joins the segments after it into the file name.
									// For ".../Temp/<guid>/sub/a.txt": fileName "a.txt", token
									// "sub" is not a GUID, so fileName becomes "sub/a.txt", token
									// "<guid>" parses, and "sub/a.txt" is opened. The loop also
									// stops when no '/' remains past index 0, and then the full
									// link is opened.
									String fileName = String.Empty;
									String tempLink = link;

									//try to take file name first, that can contain '/' char...

									fileName = tempLink.Substring(tempLink.LastIndexOf("/") + 1);
									tempLink = tempLink.Remove(tempLink.LastIndexOf("/"));

									String fileToken = tempLink.Substring(tempLink.LastIndexOf("/") + 1);

									Guid tmpGuid;

									while (!(Guid.TryParse(fileToken, out tmpGuid) || (tempLink.LastIndexOf("/") <= 0)))
										{
										tempLink = tempLink.Remove(tempLink.LastIndexOf("/"));
										fileName = fileToken + "/" + fileName;
										fileToken = tempLink.Substring(tempLink.LastIndexOf("/") + 1);
										}

									if (Guid.TryParse(fileToken, out tmpGuid))
										//open file form Temp dir, it may have illegal chars...
										Utils.OpenExternLink(fileName);
									else
										//open file form Temp dir, it may have illegal chars...
										Utils.OpenExternLink(link);
									break;
									}
								else
									//open all other files...
									Utils.OpenExternLink(link);
								break;
								}
							else
								{
								currentElement = currentElement.Parent;
								}
							}
						}
					}
				catch (Exception ex)
					{
					// Traced, then rethrown as BW2Exception wrapping the original, inside
					// ExecuteAsInteractive.
					String error = "Failed to open attach document: " + ex.Message;

					tsControls.TraceEvent(TraceEventType.Error, 1, error);
					throw new BW2Exception(error, ex);
					}
				}, this);
		}

		private void DocumentMouseDownHandler(object sender, HtmlElementEventArgs e)
		{
			try
				{
				m_CurrentHtmlElement = (sender as HtmlDocument).GetElementFromPoint(e.ClientMousePosition);

				// This parses as (MouseButtonsPressed == Right) == true, so only a right button
				// pressed alone shows the menu; "saveImage" is added only over an IMG, while the
				// copy item is always added.
				if (e.MouseButtonsPressed == MouseButtons.Right == true)
					{
					m_Wrapper.ClearContextMenu();

					if (this.m_CurrentHtmlElement.TagName == "IMG")
						{
						m_Wrapper.AddContextMenuItem("saveImage", "SaveReportAs", "", "folder_saveto", this.OnContextMenuItemClick);
						}

					m_Wrapper.AddContextMenuItem("copyToClipboard", "Copy...", "", "copy", this.OnContextMenuItemClick);
					m_Wrapper.ShowContextMenu(Cursor.Position);
					}
				}
			catch (Exception ex)
				{
				tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to create html view context menu: {0}", ex.ToString());
				}
		}

		/// <summary>
		/// Copies the whole document, rewriting each "Temp_files" to that folder beside the current
		/// document's local path; failures are only traced.
		/// </summary>
		public void Copy()
		{
			if (!String.IsNullOrEmpty(DocumentText))
				{
				try
					{
					FormattedTextConverter.CopyToClipboard(
						DocumentText.Replace("Temp_files", Path.Combine(Path.GetDirectoryName(this.Document.Url.LocalPath), "Temp_files")));
					}
				catch (Exception ex)
					{
					tsControls.TraceEvent(TraceEventType.Error, 1,
						"Failed to copy content from HTMLViewer: {0}", ex.Message);
					}
				}
		}

		/// <summary>
		/// Returns the selection's HTML. It returns an empty string when there is no document,
		/// selection or range, when the selection is empty, or on any exception.
		/// </summary>
		public String CopySelected()
		{
			try
				{
				IHTMLDocument2 doc = this.Document.DomDocument as IHTMLDocument2;

				if (doc == null)
					{
					tsControls.TraceEvent(TraceEventType.Error, 1, "Copy failed: IHTMLDocument2 is null");
					return String.Empty;
					}

				IHTMLSelectionObject selection = doc.selection;

				if (selection == null)
					{
					tsControls.TraceEvent(TraceEventType.Information, 0, "Copy cancelled: selection is empty");
					return String.Empty;
					}

				IHTMLTxtRange range = selection.createRange() as IHTMLTxtRange;

				if (range == null)
					{
					tsControls.TraceEvent(TraceEventType.Error, 1, "Copy failed: IHTMLTxtRange is null");
					return String.Empty;
					}

				string txt = range.text;
				string htmltxt = range.htmlText;

				if (!String.IsNullOrEmpty(txt) || !String.IsNullOrEmpty(htmltxt))
					{
					// Clearing first means the ContainsText check below reflects only this copy.
					Clipboard.Clear();

					try
						{
						doc.execCommand("Copy", false, null);
						}
					catch (Exception ex)
						{
						tsControls.TraceEvent(TraceEventType.Error, 1, "Cannot copy selected content from HTMLViewer. execCommand failed: {0}", ex.Message);
						}

					if (!Clipboard.ContainsText(TextDataFormat.Html))
						{
						//sometimes clipboard remains empty when range is not empty. Put data into clipboard manually

						tsControls.TraceEvent(TraceEventType.Warning, 1, "Clipboard is empty even though the selection is not empty. Copying the text manually into the clipboard...");

						DataObject clipboardData = new DataObject();
						if (!String.IsNullOrEmpty(txt))
							clipboardData.SetData(DataFormats.Text, txt);

						if (!String.IsNullOrEmpty(htmltxt))
							{
							// Only quoted relative paths ("Temp_files…) are rewritten to absolute
							// ones.
							htmltxt = htmltxt.Replace("\"Temp_files", "\"" + Path.Combine(Path.GetDirectoryName(this.Document.Url.LocalPath), "Temp_files"));

							clipboardData.SetData(DataFormats.Html, htmltxt);
							}
						Clipboard.SetDataObject(clipboardData);
						}
					else
						{
						// The clipboard's HTML format puts a header before the markup; cutting
						// from "<html" drops it. If "<html" is not found, the text is returned
						// with its header and unchanged paths.
						htmltxt = Clipboard.GetText(TextDataFormat.Html);

						int htmlPos = htmltxt.IndexOf("<html", StringComparison.InvariantCultureIgnoreCase);

						if (htmlPos >= 0)
							{
							htmltxt = htmltxt.Substring(htmlPos);

							htmltxt = htmltxt.Replace("\"Temp_files", "\"" + Path.Combine(Path.GetDirectoryName(this.Document.Url.LocalPath), "Temp_files"));
							}
						}

					return htmltxt;
					}
				}
			catch (Exception ex)
				{
				tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to execute copy command on HTMLDocument: {0}", ex.Message);
				}
			return String.Empty;
		}


		/// <summary>
		/// Copies the image only when CopySelected returned nothing. Data URIs are decoded in
		/// place, and other src values are fetched through WebRequest.
		/// </summary>
		public void CopyDataToClipboard()
		{
			if (String.IsNullOrEmpty(this.CopySelected()))
			{
				Clipboard.Clear();

				String imgUrl = this.m_CurrentHtmlElement.GetAttribute("src");

				if (String.IsNullOrEmpty(imgUrl))
				{
					return;
				}
			    if (imgUrl.StartsWith("data:image"))
				{
					// Data URI scheme
				    var data = imgUrl.Split(',')[1];

					Byte[] bytes = Convert.FromBase64String(data);

					using (MemoryStream memoryStream = new MemoryStream(bytes))
					{
						using (Image img = Image.FromStream(memoryStream))
						{
							Clipboard.SetImage(img);
						}
					}
				}
				else if (imgUrl.StartsWith("file://"))
				{
					using (WebResponse response = WebRequest.Create(imgUrl).GetResponse())
					{
						using (Stream streamResponse = response.GetResponseStream())
						{
							using (Image img = Image.FromStream(streamResponse))
							{
								Clipboard.SetImage(img);
							}
						}
					}
				}
				else
				{
					using (WebResponse response = WebRequest.Create(imgUrl).GetResponse())
					{
						using (Stream streamResponse = response.GetResponseStream())
						{
							using (Image img = Image.FromStream(streamResponse))
							{
								Clipboard.SetImage(img);
							}
						}
					}
				}
			}
		}
		
		public void SaveImage()
		{
		    var imgUrl = this.m_CurrentHtmlElement.GetAttribute("src");

			SaveFileDialog dlg = new SaveFileDialog();

			String extension;
			if (imgUrl.StartsWith("data:image"))
			{
				// Data URI scheme
				extension = GetImageExtension(imgUrl.Split(',')[0]);
			}
			else
			{
				extension = Path.GetExtension(imgUrl);
			}
			// ".png" gives the filter "png files (*.png)|*.png"; with no extension, the dialog
			// keeps its default filter.
			if (!String.IsNullOrEmpty(extension))
				dlg.Filter = extension.Substring(1) + " files (*" + extension + ")|*" + extension;
			dlg.FilterIndex = 2;
			dlg.RestoreDirectory = true;

			String fileName = String.Empty;
			if (dlg.ShowDialog() == DialogResult.OK)
			{
				fileName = dlg.FileName;
				if (imgUrl.StartsWith("data:image"))
				{
					// Data URI scheme
					byte[] bytes = Convert.FromBase64String(imgUrl.Split(',')[1]);
					File.WriteAllBytes(fileName, bytes);
				}
				else
				{
					using (WebClient client = new WebClient())
					{
						client.DownloadFile(imgUrl, fileName);
					}
				}
			}
		}

		/// <summary>
		/// Returns the text between the first '/' and the first ';' with a dot prepended, e.g.
		/// "data:image/jpeg;base64" gives ".jpeg"; Substring throws if ';' is missing or comes
		/// before '/'.
		/// </summary>
		private String GetImageExtension(String data)
		{
			Int32 mimeStart = data.IndexOf('/');
			mimeStart++;
			return "." + data.Substring(mimeStart, data.IndexOf(';') - mimeStart);
		}

		/// <summary>
		/// Scrolls the first body element whose Name attribute matches case-insensitively to the
		/// top; with no match nothing happens.
		/// </summary>
		protected void ScrollToAnchor(String anchor)
		{
			foreach (HtmlElement element in this.Document.Body.All)
				{
				String elemAnchor = element.GetAttribute("Name");

				if (!String.IsNullOrEmpty(elemAnchor) && elemAnchor.Equals(anchor, StringComparison.InvariantCultureIgnoreCase))
					{
					element.ScrollIntoView(true);

					break;
					}
				}
		}

		private void InitializeComponent()
		{
			this.SuspendLayout();
			this.ResumeLayout(false);
		}
	}
	}
