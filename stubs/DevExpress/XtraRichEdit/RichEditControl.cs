// Stand-in for DevExpress (no registry serves it): the rich edit control, a WinForms RichTextBox.
// Its document is the model behind the document API: each change of the model is written into the
// box as RTF, and text typed into the box is carried into the model (the changed part, with the
// formatting of the text before it), so bookmarks, hyperlinks and lists keep their places.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Office.Services;
using DevExpress.Office.Utils;
using DevExpress.Portable;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Internal;
using DevExpress.XtraRichEdit.Services;

namespace DevExpress.XtraRichEdit
{
	public class RichEditView
	{
		private readonly RichEditControl control;

		internal RichEditView(RichEditControl control)
		{
			this.control = control;
		}

		public Color BackColor
		{
			get => control.BackColor;
			set => control.BackColor = value;
		}

		/// <summary>
		/// The padding is only kept here and moves nothing on screen, while DevExpress puts this
		/// space around the view's content.
		/// </summary>
		public PortablePadding Padding { get; set; }
	}

	public class RichEditViewRepository
	{
		internal RichEditViewRepository(RichEditControl control)
		{
			SimpleView = new RichEditView(control);
			DraftView = new RichEditView(control);
			PrintLayoutView = new RichEditView(control);
		}

		public RichEditView SimpleView { get; }
		public RichEditView DraftView { get; }
		public RichEditView PrintLayoutView { get; }
	}

	public class RichEditControl : RichTextBox, IRichEditControl, IServiceProvider
	{
		private readonly NativeDocument document = new NativeDocument();
		private readonly ServiceContainer services = new ServiceContainer();
		private readonly Dictionary<Keys, RichEditCommandId> shortcuts = new Dictionary<Keys, RichEditCommandId>();
		private readonly HashSet<Keys> removedShortcuts = new HashSet<Keys>();
		private string boxText = string.Empty;
		private bool toBox, fromBox, pendingFlush, pendingHighlight, highlighting;
		private bool modified;
		private Tuple<int, int> pendingSelection;

		public RichEditControl()
		{
			Views = new RichEditViewRepository(this);
			services.Add(typeof(IUriStreamService), new UriStreamService());
			services.Add(typeof(IRichEditCommandFactoryService), new RichEditCommandFactoryService(this));
			document.ResolveUri = uri => GetService<IUriStreamService>()?.GetStream(uri);
			document.InlinePictures = () => Options.DocumentCapabilities.InlinePictures != DocumentCapability.Disabled;
			// Mono's box can count one character too many after a formatting change; the selected
			// text has the right length.
			document.GetSelection = () => pendingSelection ?? Tuple.Create(SelectionStart, SelectionLength == 0 ? 0 : Math.Min(SelectionLength, SelectedText.Length));
			// During an update the box still shows the old text, so the selection waits for it.
			document.SetSelection = (start, length) =>
			{
				if (document.Updating)
					pendingSelection = Tuple.Create(start, length);
				else
					Select(start, length);
			};
			document.RawModel.Changed += OnModelChanged;
			document.Updated += (s, e) =>
			{
				if (pendingHighlight)
					Highlight();
				if (pendingFlush)
					Flush();
				else if (pendingSelection != null)
				{
					var selection = pendingSelection;
					pendingSelection = null;
					Select(selection.Item1, selection.Item2);
				}
			};
			document.HighlightApplied += (s, e) =>
			{
				if (document.Updating)
					pendingFlush = true;
				else
					Flush();
			};
			document.BeforeExport = options => BeforeExport?.Invoke(this, new BeforeExportEventArgs(options is RtfDocumentExporterOptions ? DocumentFormat.Rtf : DocumentFormat.Html, options));
			HideSelection = false;
			DetectUrls = false;
		}

		public Document Document => document;

		public RichEditControlOptions Options { get; } = new RichEditControlOptions();

		public RichEditViewRepository Views { get; }

		public RichEditView ActiveView => ActiveViewType == RichEditViewType.Draft ? Views.DraftView : ActiveViewType == RichEditViewType.PrintLayout ? Views.PrintLayoutView : Views.SimpleView;

		/// <summary>
		/// The view type only picks which view object ActiveView returns, and the box looks the
		/// same for every type, while DevExpress lays the document out differently for each view.
		/// </summary>
		public RichEditViewType ActiveViewType { get; set; } = RichEditViewType.PrintLayout;

		public DocumentLayoutUnit LayoutUnit { get; set; }

		public bool ShowCaretInReadOnly { get; set; }

		public LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new LookAndFeel.UserLookAndFeel();

		/// <summary>Shows the hint of the hyperlink under the mouse (a HyperlinkInfo as the selected object).</summary>
		public Utils.ToolTipController ToolTipController { get; set; }

		public new XtraEditors.Controls.BorderStyles BorderStyle
		{
			get => base.BorderStyle == System.Windows.Forms.BorderStyle.None ? XtraEditors.Controls.BorderStyles.NoBorder
				: base.BorderStyle == System.Windows.Forms.BorderStyle.FixedSingle ? XtraEditors.Controls.BorderStyles.Simple : XtraEditors.Controls.BorderStyles.Default;
			set => base.BorderStyle = value == XtraEditors.Controls.BorderStyles.NoBorder ? System.Windows.Forms.BorderStyle.None
				: value == XtraEditors.Controls.BorderStyles.Simple || value == XtraEditors.Controls.BorderStyles.Flat ? System.Windows.Forms.BorderStyle.FixedSingle : System.Windows.Forms.BorderStyle.Fixed3D;
		}

		/// <summary>The spell checker set for the control (null for none); this stand-in marks no words on screen.</summary>
		public XtraSpellChecker.ISpellChecker SpellChecker { get; set; }

		public float DpiX => Dpi(g => g.DpiX);

		public float DpiY => Dpi(g => g.DpiY);

		/// <summary>The screen resolution the control draws with (96 before it has a window).</summary>
		private float Dpi(Func<Graphics, float> read)
		{
			if (!IsHandleCreated)
				return 96f;
			using (var graphics = CreateGraphics())
				return read(graphics);
		}

		/// <summary>The document's plain text (paragraphs separated by CR LF).</summary>
		public new string Text
		{
			get => document.Text;
			set { document.Text = value; OnDocumentLoaded(); }
		}

		public string RtfText
		{
			get => document.RtfText;
			set { document.RtfText = value; OnDocumentLoaded(); }
		}

		/// <summary>Whether the document changed since this was last set to false.</summary>
		public new bool Modified
		{
			get => modified;
			set => modified = value;
		}

		public event EventHandler ContentChanged;
		public event EventHandler DocumentLoaded;
		public event BeforeExportEventHandler BeforeExport;
		public event BeforeImportEventHandler BeforeImport;
		public event HyperlinkClickEventHandler HyperlinkClick;
		public event PopupMenuShowingEventHandler PopupMenuShowing;

		public void BeginUpdate() => document.BeginUpdate();

		public void EndUpdate() => document.EndUpdate();

		public T GetService<T>() where T : class => services.Get(typeof(T)) as T;

		public new object GetService(Type serviceType) => services.Get(serviceType) ?? base.GetService(serviceType);

		public void AddService(Type serviceType, object service) => services.Add(serviceType, service);

		public void RemoveService(Type serviceType) => services.Remove(serviceType);

		public void ReplaceService<T>(T service) where T : class => services.Replace(typeof(T), service);

		public void LoadDocument(Stream stream, DocumentFormat format) => LoadDocument(stream, format, null);

		public void LoadDocument(Stream stream, DocumentFormat format, string sourceUri)
		{
			var options = new HtmlDocumentImporterOptions { SourceUri = sourceUri };
			BeforeImport?.Invoke(this, new BeforeImportEventArgs(format, options));
			document.SourceUri = options.SourceUri;
			try
			{
				DocumentLoader.Load(document, stream, format);
			}
			finally
			{
				document.SourceUri = null;
			}
			OnDocumentLoaded();
		}

		private void OnDocumentLoaded()
		{
			modified = false;
			DocumentLoaded?.Invoke(this, EventArgs.Empty);
		}

		/// <summary>The shortcut key runs no command of this control any more.</summary>
		public void RemoveShortcutKey(Keys shortcut, Keys shortcutKey)
		{
			shortcuts.Remove(shortcut | shortcutKey);
			removedShortcuts.Add(shortcut | shortcutKey);
		}

		/// <summary>The shortcut key runs the command the command factory service makes for the id.</summary>
		public void AssignShortcutKeyToCommand(Keys shortcut, Keys shortcutKey, RichEditCommandId command)
		{
			shortcuts[shortcut | shortcutKey] = command;
			removedShortcuts.Remove(shortcut | shortcutKey);
		}

		/// <summary>The character position at a point given in document units (null when no text is there).</summary>
		public DocumentPosition GetPositionFromPoint(Point point)
		{
			var pixels = Units.DocumentsToPixels(point, DpiX, DpiY);
			if (!ClientRectangle.Contains(pixels) || document.RawModel.Length <= 1)
				return null;
			return document.CreatePosition(Math.Min(GetCharIndexFromPosition(pixels), document.RawModel.Length - 1));
		}

		/// <summary>The bounds of the character at the position, in document units.</summary>
		public Rectangle GetBoundsFromPosition(DocumentPosition position)
		{
			var location = GetPositionFromCharIndex(position.ToInt());
			int height = (Font?.Height ?? 16);
			// The box is always one pixel wide and as tall as the control's font, not the real
			// size of the character that DevExpress measures.
			var rect = new Rectangle(location.X, location.Y, 1, height);
			return Rectangle.FromLTRB((int)(rect.Left * 300f / DpiX), (int)(rect.Top * 300f / DpiY), (int)(rect.Right * 300f / DpiX), (int)(rect.Bottom * 300f / DpiY));
		}

		private void OnModelChanged(object sender, EventArgs e)
		{
			modified = true;
			if (!fromBox)
			{
				if (document.Updating)
					pendingFlush = true;
				else
					Flush();
			}
			ContentChanged?.Invoke(this, EventArgs.Empty);
			if (document.Updating)
				pendingHighlight = true;
			else
				Highlight();
		}

		/// <summary>Runs the syntax highlight service (if one is registered) over the changed text.</summary>
		private void Highlight()
		{
			pendingHighlight = false;
			var service = GetService<ISyntaxHighlightService>();
			if (service == null || highlighting)
				return;
			highlighting = true;
			try
			{
				service.Execute();
			}
			finally
			{
				highlighting = false;
			}
		}

		/// <summary>Writes the model into the box, keeping the selection.</summary>
		private void Flush()
		{
			pendingFlush = false;
			var selection = document.GetSelection();
			pendingSelection = null;
			int start = selection.Item1, length = selection.Item2;
			toBox = true;
			try
			{
				Rtf = RtfWriter.WriteForDisplay(document.RawModel);
				boxText = base.Text;
				int max = boxText.Length;
				Select(Math.Min(start, max), Math.Max(0, Math.Min(length, max - Math.Min(start, max))));
			}
			finally
			{
				toBox = false;
			}
		}

		/// <summary>Carries typed text into the model: the part between the unchanged start and end.</summary>
		protected override void OnTextChanged(EventArgs e)
		{
			if (!toBox)
			{
				string now = base.Text;
				int prefix = 0;
				while (prefix < now.Length && prefix < boxText.Length && now[prefix] == boxText[prefix])
					prefix++;
				int suffix = 0;
				while (suffix < now.Length - prefix && suffix < boxText.Length - prefix && now[now.Length - 1 - suffix] == boxText[boxText.Length - 1 - suffix])
					suffix++;
				int removed = boxText.Length - prefix - suffix;
				string inserted = now.Substring(prefix, now.Length - prefix - suffix);
				boxText = now;
				var model = document.RawModel;
				fromBox = true;
				try
				{
					if (removed > 0 && prefix + removed <= model.Length - 1)
						model.Delete(prefix, removed);
					if (inserted.Length > 0)
					{
						int pos = model.ClampInsert(prefix);
						model.InsertElems(pos, model.MakeElems(inserted, model.FormatAt(pos), model.ParagraphFormat(model.ParagraphIndexAt(pos))));
					}
				}
				finally
				{
					fromBox = false;
				}
			}
			base.OnTextChanged(e);
		}

		/// <summary>The clipboard keys run the control's clipboard commands, which work on the document (its links, lists, pictures).</summary>
		private static readonly Dictionary<Keys, RichEditCommandId> ClipboardKeys = new Dictionary<Keys, RichEditCommandId>
		{
			{ Keys.Control | Keys.C, RichEditCommandId.CopySelection }, { Keys.Control | Keys.Insert, RichEditCommandId.CopySelection },
			{ Keys.Control | Keys.X, RichEditCommandId.CutSelection }, { Keys.Shift | Keys.Delete, RichEditCommandId.CutSelection },
			{ Keys.Control | Keys.V, RichEditCommandId.PasteSelection }, { Keys.Shift | Keys.Insert, RichEditCommandId.PasteSelection }
		};

		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			if (ClipboardKeys.TryGetValue(keyData, out var id) && !removedShortcuts.Contains(keyData) && !shortcuts.ContainsKey(keyData))
			{
				var command = GetService<IRichEditCommandFactoryService>()?.CreateCommand(id);
				if (command != null)
				{
					if (command.CanExecute())
						command.Execute();
					return true;
				}
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (e.Handled)
				return;
			if (shortcuts.TryGetValue(e.KeyData, out var id))
			{
				var command = GetService<IRichEditCommandFactoryService>()?.CreateCommand(id);
				if (command != null)
				{
					command.Execute();
					e.Handled = e.SuppressKeyPress = true;
				}
			}
			else if (removedShortcuts.Contains(e.KeyData))
				e.Handled = e.SuppressKeyPress = true;
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			if (e.Button == MouseButtons.Left && Options.DocumentCapabilities.Hyperlinks != DocumentCapability.Disabled)
			{
				int index = GetCharIndexFromPosition(e.Location);
				var span = document.RawModel.Links.FirstOrDefault(l => index >= l.Start && index < l.End);
				if (span != null && SelectionLength == 0)
				{
					var args = new HyperlinkClickEventArgs(new Hyperlink(document, span), (ModifierKeys & Keys.Control) != 0);
					HyperlinkClick?.Invoke(this, args);
					if (!args.Handled && args.Control && !string.IsNullOrEmpty(span.Uri))
						Process.Start(span.Uri);
				}
			}
			else if (e.Button == MouseButtons.Right && Options.Behavior.ShowPopupMenu != DocumentCapability.Disabled && PopupMenuShowing != null)
			{
				// The menu starts with no items, so it shows only when a handler adds some, while
				// DevExpress fills it with its own default items first.
				var args = new PopupMenuShowingEventArgs(new RichEditPopupMenu());
				PopupMenuShowing(this, args);
				if (args.Menu != null && args.Menu.Items.Count > 0)
					args.Menu.ToContextMenuStrip().Show(this, e.Location);
			}
		}

		private Span hintLink;

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			// Options.Hyperlinks.ShowToolTip is never checked here, so the hint shows even when
			// that option is false, unlike in DevExpress.
			if (ToolTipController == null)
				return;
			int index = GetCharIndexFromPosition(e.Location);
			var span = document.RawModel.Links.FirstOrDefault(l => index >= l.Start && index < l.End);
			if (span == hintLink)
				return;
			hintLink = span;
			if (span == null)
				ToolTipController.Hide(this);
			else
				ToolTipController.ShowHint(new Utils.ToolTipControllerShowEventArgs(new Model.HyperlinkInfo(span.Uri, span.Anchor, span.ToolTip, span.Target), span.ToolTip), this, new Point(e.X, e.Y + 20));
		}

		protected override void OnDragDrop(DragEventArgs drgevent)
		{
			if (Options.Behavior.Drop == DocumentCapability.Disabled)
				drgevent.Effect = DragDropEffects.None;
			base.OnDragDrop(drgevent);
		}
	}
}
