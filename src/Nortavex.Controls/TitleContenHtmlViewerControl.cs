/*
 * Shows an HTML title and an HTML body in two WebBrowser controls, each inside a scrollable panel,
 * with a collapsible title group and a one-line header above them. The Model setter loads both
 * documents. Each DocumentCompleted handler then hooks the custom context menu and sizes the
 * browser to its content, and the title handler also rebuilds the header caption. Link navigation
 * inside either browser is cancelled and routed through OpenLink. The context menus only show
 * items once the Init...Action or AddDocumentAction methods have been called; the anchor menu's
 * items read the anchor captured at the last right-click.
 */
namespace Nortavex.Controls
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using DevExpress.Utils;
    using DevExpress.XtraBars;
    using DevExpress.XtraLayout.Utils;
    using mshtml;
    using Nortavex.Controls.Preview;
    using Nortavex.Utils;

    /// <summary>
    ///контробл для боковой панели объекта
    /// </summary>
    public partial class TitleContenHtmlViewerControl : UserControl, IViewControl<TitleContenHtmlViewerModel>
    {
        /// <summary>
        /// Only data URLs that start with exactly this prefix count as collapsed-title images; the
        /// prefix is cut off and the rest is decoded as Base64.
        /// </summary>
        private const string Base64ImagePrefix = "data:image/png;base64,";

        /// <summary>
        /// Текст заголовка
        /// </summary>
        private string titleText;

        /// <summary>
        /// Для получения документа под мышкой
        /// </summary>
        private IHTMLAnchorElement anchorElement;

        /// <summary>
        /// OpenLink looks up the URI scheme here. "file" maps to null, so such links are found, the
        /// null-conditional invoke does nothing, and nothing opens. Schemes that are not listed
        /// fall through to the external opener.
        /// </summary>
        private readonly IDictionary<string, Action<string>> openLinkActions = new Dictionary<string, Action<string>>
        {
            {"primeref", url => Utils.OpenPortalLink(url)},
            {"file", null}
        };

        /// <summary>
        /// конструктор
        /// </summary>
        public TitleContenHtmlViewerControl()
        {
            // The designer leaves Copy, Print and Save picture hidden, and Copy and Print
            // disabled, until the matching Init...Action call runs.
            this.InitializeComponent();
        }

        /// <summary>
        /// Returns true only after the document's own Copy command has run on a non-empty text
        /// selection. It returns false when there is no document, the selection type is "None", or
        /// the range is not a text range.
        /// </summary>
        private bool CopySelected(WebBrowser webBrowser)
        {
            if (webBrowser.Document == null)
            {
                return false;
            }

            var document = webBrowser.Document.DomDocument as IHTMLDocument2;
            var selection = document.selection;
            if (selection == null || selection.type == "None")
            {
                return false;
            }

            var range = selection.createRange() as IHTMLTxtRange;

            if (range == null)
            {
                return false;
            }

            // Bails out only when both the text and the HTML are empty, so a range with markup but
            // no text still gets copied.
            if (range.text.IsEmpty() && range.htmlText.IsEmpty())
            {
                return false;
            }

            Clipboard.Clear();
            document.execCommand("Copy", false, null);

            return true;
        }

        /// <summary>
        /// about:blank is let through because SetDocumentText navigates there to reset a browser;
        /// cancelling it would break every content load. Any other URL is cancelled and passed on
        /// with its scheme, for example an http link goes to OpenLink with "http".
        /// </summary>
        private void OnNavigating(object sender, WebBrowserNavigatingEventArgs e)
        {
            var uriString = e.Url.ToString();
            if (uriString == "about:blank")
            {
                return;
            }

            e.Cancel = true;
            this.OpenLink(e.Url.Scheme, uriString);
        }

        /// <summary>
        /// A null image keeps the designer's image. Enabled is recomputed on each body
        /// DocumentCompleted: it needs a body document and getEnabledFunc returning true, and a
        /// missing func counts as true. Handlers are added, not replaced, so two calls for one item
        /// run both actions on a click.
        /// </summary>
        private void InitAction(BarButtonItem barButtonItem, Action action, string caption, Image image, Func<bool> getEnabledFunc = null)
        {
            barButtonItem.Visibility = BarItemVisibility.Always;
            barButtonItem.Caption = caption;
            if (image != null)
            {
                barButtonItem.ImageOptions.Image = image;
            }

            this.wbBody.DocumentCompleted += (s, se) =>
            {
                barButtonItem.Enabled = wbBody.Document != null && (getEnabledFunc?.Invoke() ?? true);
            };

            barButtonItem.ItemClick += (s, be) => action.Invoke();
        }

        /// <summary>
        /// Replaces the browser's native menu, which is suppressed by ReturnValue = false. An
        /// anchor under the pointer shows pmDocument; anything else shows pmMain.
        /// </summary>
        private void DocumentContextMenuShowing(object sender, HtmlElementEventArgs e)
        {
            // The element's string form is stored first as a fallback; it is overwritten with the
            // src attribute only when the element is an image.
            this.bbiSavePicture.Tag = e.ToElement?.ToString();
            var document = sender as HtmlDocument;
            var element = document.GetElementFromPoint(e.ClientMousePosition);
            var picture = element.DomElement as IHTMLImgElement;
            this.bbiSavePicture.Enabled = picture != null;
            if (this.bbiSavePicture.Enabled)
            {
                this.bbiSavePicture.Tag = element.GetAttribute("src");
            }

            // Only the element directly under the pointer is tested, so text inside a nested tag
            // within a link gives that inner tag and not the anchor. The value stays until the
            // next right-click and is read by the AddDocumentAction handlers.
            this.anchorElement = element.DomElement as IHTMLAnchorElement;
            (this.anchorElement != null ? this.pmDocument : this.pmMain).ShowPopup(Cursor.Position);
            e.ReturnValue = false;
        }

        /// <summary>
        /// Three cases decide the caption. Explicit titleText always wins. Otherwise an expanded
        /// title hides the caption and its image, because the content is visible below. A collapsed
        /// title shows a bold summary built from the title document. The font is reset to regular
        /// first so bold does not carry over into the other cases.
        /// </summary>
        private void RefreshTitleText()
        {
            this.sliTitle.TextVisible = true;
            this.sliTitle.AppearanceItemCaption.Font = new Font(this.sliTitle.AppearanceItemCaption.Font, FontStyle.Regular);

            // The up arrow means expanded and the down arrow means collapsed.
            this.sbTitleExpanded.Text = this.lcgTitle.Expanded ? "˄" : "˅";

            if (!string.IsNullOrWhiteSpace(this.titleText))
            {
                this.sliTitle.Text = this.titleText;
                return;
            }

            if (this.lcgTitle.Expanded)
            {
                this.sliTitle.Text = " ";
                this.sliTitle.TextVisible = false;
                this.sliTitle.ImageOptions.Image?.Dispose();
                this.sliTitle.ImageOptions.Image = null;
                return;
            }

            // RemoveEmptyEntries drops only empty strings; whitespace-only lines survive and are
            // trimmed later. Example: "Order 15\r\n\r\n Active \r\nOld" gives "Order 15", " Active
            // ", "Old", and the caption becomes "Order 15, Active".
            var splittedBodyContentElements = this.wbTitle.Document?.Body?.InnerText?.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
            if (splittedBodyContentElements == null || splittedBodyContentElements.IsEmpty())
            {
                this.sliTitle.Text = " ";
                this.sliTitle.TextVisible = false;
                return;
            }

            var text = string.Join(", ", splittedBodyContentElements.Select(i => i.Trim()).Take(2));

            // The decoded image is copied into a new Bitmap because an Image from Image.FromStream
            // needs its stream kept open, and the stream is disposed here. Invalid Base64 throws a
            // FormatException out of RefreshTitleText.
            Image CreateImageFromBase64String(string base64String)
            {
                byte[] imageBytes = Convert.FromBase64String(base64String);
                using (var stream = new MemoryStream(imageBytes, 0, imageBytes.Length))
                {
                    using (var streamImage = Image.FromStream(stream, true))
                    {
                        return new Bitmap(streamImage);
                    }
                }
            }

            this.sliTitle.Text = text;
            this.sliTitle.AppearanceItemCaption.Font = new Font(this.sliTitle.AppearanceItemCaption.Font, FontStyle.Bold);
            Image image = null;

            // Images are taken only from the "src-collapsed-title" attribute, not from src. A
            // single match is used as is, and several are joined side by side.
            if (this.wbTitle.Document?.Images?.Count > 0)
            {
                var imagesInHtmlForCollapsedTitle = new List<string>();
                for (var i = 0; i < this.wbTitle.Document.Images.Count; i++)
                {
                    var srcCollapsed = this.wbTitle.Document.Images[i].GetAttribute("src-collapsed-title");
                    if (!string.IsNullOrEmpty(srcCollapsed) && srcCollapsed.StartsWith(Base64ImagePrefix))
                    {
                        imagesInHtmlForCollapsedTitle.Add(srcCollapsed.Substring(Base64ImagePrefix.Length));
                    }
                }

                if (imagesInHtmlForCollapsedTitle.Count == 1)
                {
                    image = CreateImageFromBase64String(imagesInHtmlForCollapsedTitle[0]);
                }
                else if (imagesInHtmlForCollapsedTitle.Count > 1)
                {
                    var images = new List<Image>();
                    foreach (var base64String in imagesInHtmlForCollapsedTitle)
                    {
                        images.Add(CreateImageFromBase64String(base64String));
                    }

                    // The canvas is the total width by the tallest height. For example, 16x16 and
                    // 24x20 give a 40x20 white canvas with the second image drawn at x=16; shorter
                    // images are top-aligned. Each source image is disposed once drawn.
                    var result = new Bitmap(images.Sum(x => x.Width), images.Max(x => x.Height));
                    using (var g = Graphics.FromImage(result))
                    {
                        g.Clear(Color.White);

                        var pos = 0;
                        foreach (var img in images)
                        {
                            g.DrawImage(img, pos, 0);
                            pos += img.Width;
                            img.Dispose();
                        }
                    }

                    image = result;
                }
            }

            // Each refresh creates a new bitmap, so the previous one is disposed before it is
            // replaced. A null image removes the icon when nothing matched.
            this.sliTitle.ImageOptions.Image?.Dispose();
            this.sliTitle.ImageOptions.Image = image;
        }

        private void OpenLink(string scheme, string link)
        {
            if (this.openLinkActions.TryGetValue(scheme, out var action))
            {
                action?.Invoke(link);
                return;
            }

            if (link.StartsWith("about:www"))
            {
                link = link.Replace("about:www", "http://www");
            }

            Utils.OpenExternLink(link);
        }

        /// <summary>
        /// Отработка события изменения состояния контрола
        /// </summary>
        /// <param name="e">параметры события</param>
        protected override void OnResize(EventArgs e)
        {
            // The fill size in RefreshControlSize depends on the parent's size, so both browsers
            // are refitted on every resize.
            base.OnResize(e);

            this.RefreshControlSize(this.wbTitle);
            this.RefreshControlSize(this.wbBody);
        }

        /// <summary>
        ///    Raises the <see cref="UserControl.Load" /> event.
        /// </summary>
        /// <param name="e">An<see cref="EventArgs" /> that contains the event data. </param>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            this.wbTitle.Navigating += this.OnNavigating;
            this.wbTitle.NewWindow += this.Browse_NewWindow;
            this.wbBody.Navigating += this.OnNavigating;
            this.wbBody.NewWindow += this.Browse_NewWindow;

            this.wbTitle.DocumentCompleted += (s, eadc) =>
            {
                this.RefreshTitleText();

                if (this.wbTitle.Document == null)
                {
                    return;
                }

                // Removing the handler before adding it keeps a single subscription even if
                // DocumentCompleted fires more than once for the same document.
                this.wbTitle.Document.ContextMenuShowing -= this.DocumentContextMenuShowing;
                this.wbTitle.Document.ContextMenuShowing += this.DocumentContextMenuShowing;

                this.RefreshControlSize(this.wbTitle);
            };

            this.wbBody.DocumentCompleted += (s, eadc) =>
            {
                if (this.wbBody.Document == null)
                {
                    return;
                }

                this.wbBody.Document.ContextMenuShowing -= this.DocumentContextMenuShowing;
                this.wbBody.Document.ContextMenuShowing += this.DocumentContextMenuShowing;

                // Each anchor's tooltip gets its href added on a new line after any existing
                // title. For example, title "Spec" becomes "Spec" then a line break then the href;
                // without a title the tooltip is just the href.
                foreach (HtmlElement element in wbBody.Document.All)
                {
                    if (element.TagName == "A")
                    {
                        var title = string.Empty;
                        if (!string.IsNullOrEmpty(element.GetAttribute("title")))
                        {
                            title += element.GetAttribute("title") + Environment.NewLine;
                        }

                        title += element.GetAttribute("href");

                        element.SetAttribute("title", title);
                    }
                }

                this.RefreshControlSize(this.wbBody);
            };

            // The designer starts lcgTitle collapsed, so this normally sets the down arrow.
            this.sbTitleExpanded.Text = this.lcgTitle.Expanded ? "˄" : "˅";

            // Both sbTitleExpanded and the group's own expand button change Expanded, so the
            // caption and the arrow are rebuilt here for either.
            this.layoutControl.GroupExpandChanged += (s, ea) =>
            {
                this.RefreshTitleText();
            };
        }

        /// <summary>
        /// The new-window request is turned into a Navigate in the same browser. OnNavigating then
        /// cancels that navigation and hands the href to OpenLink, so new-window links take the
        /// same route as ordinary clicks.
        /// </summary>
        private void Browse_NewWindow(object sender, CancelEventArgs e)
        {
            //Отменяем открытие страницы в новом окне броузером
            e.Cancel = true;
            var browser = sender as WebBrowser;
            //Смотрим результурующий URL
            var url = browser.Document.ActiveElement.GetAttribute("href");
            //Перенавигируем наш броузера
            browser.Navigate(url);
        }

        /// <summary>
        /// Устанавливает высоту контрола с заголовком
        /// </summary>
        /// <param name="height">Высота области с заголовком</param>
        public void SetTitleHeight(int height)
        {
            // Setting min and max to the same height pins the title area to that height; the width
            // constraints keep their current values.
            this.lciTitle.MinSize = new Size(this.lciTitle.MinSize.Width, height);
            this.lciTitle.MaxSize = new Size(this.lciTitle.MaxSize.Width, height);
        }

        /// <summary>
        /// Скрывает контрол с заголовком
        /// </summary>
        public void HideTitle()
        {
            // Hides both the collapsible content group and its header row; nothing in this class
            // makes them visible again.
            this.lcgTitle.Visibility = LayoutVisibility.Never;
            this.lcgTitleGroup.Visibility = this.lcgTitle.Visibility;
        }

        /// <summary>
        /// Содержит флаг развернут ли контрол с заколовком
        /// </summary>
        public bool TitleExpand
        {
            get
            {
                return this.lcgTitle.Expanded;
            }
            set
            {
                this.lcgTitle.Expanded = value;
            }
        }

        /// <summary>
        /// Устанавливает текст заголовка
        /// </summary>
        /// <param name="text">Текст</param>
        public void SetTitleText(string text)
        {
            // Null or whitespace text falls back to the summary derived from the title document.
            this.titleText = text;
            this.RefreshTitleText();
        }

        /// <summary>
        /// Добавить действие для кнопки Copy
        /// </summary>
        /// <param name="action">Вызываемое действие</param>
        /// <param name="caption">Подпись на кнопке</param>
        /// <param name="image">Изображение кнопки</param>
        public void InitCopyAction(Action action, string caption = "Copy", Image image = null)
        {
            this.InitAction(this.bbiCopy, action, caption, image);
        }

        /// <summary>
        /// Добавить действие для кнопки Print
        /// </summary>
        /// <param name="action">Вызываемое действие</param>
        /// <param name="caption">Подпись на кнопке</param>
        /// <param name="image">Изображение кнопки</param>
        public void InitPrintAction(Action action, string caption = "Print", Image image = null)
        {
            this.InitAction(this.bbiPrint, action, caption, image);
        }

        /// <summary>
        /// Добавить действие для кнопки SavePicture
        /// </summary>
        /// <param name="action">Вызываемое действие</param>
        /// <param name="caption">Подпись на кнопке</param>
        /// <param name="image">Изображение кнопки</param>
        public void InitSavePictureAction(Action<string> action, string caption = "Save picture...", Image image = null)
        {
            // The action receives the Tag at click time: the src of the last right-clicked image,
            // or the element's string form, or null.
            this.InitAction(this.bbiSavePicture, () => action.Invoke(this.bbiSavePicture.Tag?.ToString()), caption, image);
        }

        /// <summary>
        /// Добавить пользовательское меню для документа
        /// </summary>
        /// <param name="action"> вызываемое действие</param>
        /// <param name="caption">заголовок меню</param>
        /// <param name="image">изображение меню</param>
        /// <param name="checkVisibleAction">проверка видимости меню</param>
        public void AddDocumentAction(Func<string, bool> action, string caption, Image image, Func<string, bool> checkVisibleAction = null)
        {
            // The item goes into pmDocument, which is shown only when an anchor is right-clicked,
            // and the action receives that anchor's href. Returning true removes focus from the
            // anchor.
            var item = this.barManager.Items.CreateButton(caption);
            item.ImageOptions.Image = image;
            item.ItemClick += (s, e) =>
                {
                    if (action(this.anchorElement.href))
                    {
                        this.anchorElement.blur();
                    }
                };

            this.pmDocument.ItemLinks.Add(item, false);
            if (checkVisibleAction != null)
            {
                this.pmDocument.BeforePopup += (s, e) =>
                {
                    var result = checkVisibleAction(this.anchorElement.href);
                    // Visibility is reset to true on every popup and then hidden when the check
                    // fails, so one false result does not hide the item for good.
                    var link = this.pmDocument.ItemLinks.Where(x => x.Item == item).First();
                    link.Visible = true;
                    if (!result)
                    {
                        link.Visible = false;
                    }
                };
            }
        }

        /// <summary>
        /// Action при нажатии любой клавиши
        /// </summary>
        /// <param name="action">действие</param>
        public void InitPreviewKeyDownAction(Action<WebBrowser, PreviewKeyDownEventArgs> action)
        {
            // A null action is ignored. Otherwise key presses from either browser are forwarded
            // together with the browser they came from.
            if (action == null)
            {
                return;
            }

            this.wbTitle.PreviewKeyDown += (s, pe) =>
                {
                    action(s as WebBrowser, pe);
                };
            this.wbBody.PreviewKeyDown += (s, pe) =>
                {
                    action(s as WebBrowser, pe);
                };
        }

        /// <summary>
        /// Копирует текст в буфер обмена из активного контола
        /// </summary>
        /// <returns>Успешная запись в буфер</returns>
        public bool CopySelected()
        {
            // The title browser is used only when it has focus; in every other case the body is
            // used.
            var browser = new[] { this.wbBody, this.wbTitle }.FirstOrDefault(i => i.Focused) ?? this.wbBody;
            return this.CopySelected(browser);
        }

        /// <summary>
        /// Модель для вывода контентной части объекта в HTML
        /// </summary>
        public TitleContenHtmlViewerModel Model
        {
            get
            {
                // A new model is built from the current DocumentText on each read, so changing it
                // does not affect the control.
                return new TitleContenHtmlViewerModel
                {
                    TitleContent = this.wbTitle.DocumentText,
                    BodyContent = this.wbBody.DocumentText
                };
            }

            set
            {
                // A null model loads null content into both browsers.
                this.SetDocumentText(this.wbTitle, value?.TitleContent);
                this.SetDocumentText(this.wbBody, value?.BodyContent);
            }
        }

        public Control Control
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// Показывает диалог предварительного просмотра печати
        /// </summary>
        public void ShowBodyPrintPreviewDialog()
        {
            this.wbBody.ShowPrintPreviewDialog();
        }

        /// <summary>
        /// The browser navigates to about:blank, which OnNavigating allows, and an empty write
        /// creates a document before the new text is assigned. The DocumentCompleted handlers then
        /// run for the new content.
        /// </summary>
        private void SetDocumentText(WebBrowser browser, string content)
        {
            browser.Navigate("about:blank");
            browser.Document.Write(string.Empty);
            browser.DocumentText = content;
        }

        private void TitleExpandedClick(object sender, EventArgs e)
        {
            this.lcgTitle.Expanded = !this.lcgTitle.Expanded;
        }

        /// <summary>
        /// The browser is sized to the larger of its content's scroll size and its parent's size
        /// minus a scrollbar, so the scrollable parent does the scrolling. Example: content
        /// 300x900, parent 400x500 and a 17-pixel scrollbar give a size of 383x900.
        /// </summary>
        private void RefreshControlSize(WebBrowser control)
        {
            if (control.Document == null || control.Document.Body == null)
            {
                return;
            }

            var width = new[]
            {
                control.Document.Body.ScrollRectangle.Width,
                control.Parent.Size.Width - SystemInformation.VerticalScrollBarWidth
            }.Max();

            var height = new[]
            {
                control.Document.Body.ScrollRectangle.Height,
                control.Parent.Size.Height - SystemInformation.HorizontalScrollBarHeight
            }.Max();

            control.Size = new Size(width, height);
        }
    }
}
