/*
 * Base for HTML previewers that show a title plus HTML body in a TitleContenHtmlViewerControl.
 * InitPreviewer, reached through Init, picks a per-instance temp folder; CreateViewControl then
 * builds the control and wires keyboard shortcuts, copy, print and save-picture actions, and the
 * link actions for documents. CheckImages prepares HTML for display by writing embedded or
 * attachment images into that folder and pointing src attributes at the files. The folder is
 * deleted when the control is disposed. The title's expanded state is read from user settings when
 * the control is built and written back in OnSaveLayout.
 */
using OblaTec.BW2Browser.Tools;
using Nortavex.Diagnostics.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Nortavex.Utils;
using Nortavex.Controls;
using FormattedTextConverter = Nortavex.Controls.FormattedTextConverter;
using Nortavex.Controls.TextEditor.Services;
using Nortavex.Previews.Models;
using System.Text;
using System.Net;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Previews.Previewer.Html
{
    internal abstract class HtmlPreviewerBase<TViewHtmlInfo> : PreviewerBase<TitleContenHtmlViewerModel, TitleContenHtmlViewerControl, TViewHtmlInfo>
        where TViewHtmlInfo : ViewTypeBaseInfo, IViewHtmlInfo
    {
        /// <summary>
        /// User-settings key shared by CreateViewControl, which reads it, and OnSaveLayout, which
        /// writes it.
        /// </summary>
        private const string IsTitleExpendedKey = "IsTitleExpendedKey";

        protected string ImagesPath { get; private set; }

        protected override void InitPreviewer()
        {
            base.InitPreviewer();

            // A fresh GUID per instance keeps previewers apart, giving e.g.
            // DataPath\Temp\Edit\<guid>\Temp_files; CheckImages needs this set before it runs.
            ImagesPath = Path.Combine(DataProvider.Portal.Application.DataPath, "Temp\\Edit\\" + Guid.NewGuid());
            ImagesPath += "\\" + "Temp_files";
        }

        protected override TitleContenHtmlViewerControl CreateViewControl(System.Drawing.Color backColor)
        {
            TitleContenHtmlViewerControl control = new TitleContenHtmlViewerControl();

            // A null Title hides the title bar; an empty title text is passed on without
            // translation.
            if (ViewType.Title == null)
            {
                control.HideTitle();
            }
            else
            {
                string titleText = ViewType.Title.Text;

                if (titleText.IsEmpty() == false)
                {
                    titleText = DataProvider.Portal.Translation.GetTranslationText(titleText);
                }

                control.SetTitleText(titleText);

                // Only a positive height is applied; zero or less keeps the control's own height.
                if (ViewType.Title.Height > 0)
                {
                    control.SetTitleHeight(ViewType.Title.Height);
                }

                control.TitleExpand = DataProvider.UserSettings.GetBoolean(IsTitleExpendedKey);
            }

            // Shortcuts do nothing until a document is loaded and an item is selected (Id 0 means
            // none); only Ctrl+C and Ctrl+P are handled.
            control.InitPreviewKeyDownAction((webBrowser, preViewKeyDown) =>
            {
                if (webBrowser.Document == null)
                {
                    return;
                }

                if (DataProvider.SelectedItem.Id == 0)
                {
                    return;
                }

                if (preViewKeyDown.Control == true)
                {
                    switch (preViewKeyDown.KeyCode)
                    {
                        case Keys.C: CopyText(); break;
                        case Keys.P: PrintPreivew(); break;
                    }
                }
            });
            control.InitCopyAction(CopyText, DataProvider.Portal.Translation.GetTranslationText("Copy"), DataProvider.Portal.Images.GetImage("copy"));
            control.InitPrintAction(PrintPreivew, DataProvider.Portal.Translation.GetTranslationText("Print"));
            control.InitSavePictureAction(SavePicture, DataProvider.Portal.Translation.GetTranslationText("Save picture..."));

            // Each document action gets the clicked link's source and returns a bool; ImportICal
            // is also given CheckIfAttachmentIsIcal, which tests the linked item's document type.
            control.AddDocumentAction(OpenDocument, DataProvider.Portal.Translation.GetTranslationText("Open"), DataProvider.Portal.Images.GetImage("folder_open"));
            control.AddDocumentAction(SaveDocument, DataProvider.Portal.Translation.GetTranslationText("Save"), DataProvider.Portal.Images.GetImage("ClbDocumentSaveAs"));
            control.AddDocumentAction(SaveFileAsDocument, DataProvider.Portal.Translation.GetTranslationText("SaveToArchive"), DataProvider.Portal.Images.GetImage("ClbDocumentSaveAs"));
            control.AddDocumentAction(PrintDocument, DataProvider.Portal.Translation.GetTranslationText("Print"), DataProvider.Portal.Images.GetImage("Print"));
            control.AddDocumentAction(ImportICal, DataProvider.Portal.Translation.GetTranslationText("ImportAppointments"), DataProvider.Portal.Images.GetImage("import"), CheckIfAttachmentIsIcal);

            // Removes the temp image folder and everything in it along with the control.
            control.Disposed += (s, e) =>
            {
                if (Directory.Exists(ImagesPath))
                {
                    Directory.Delete(ImagesPath, true);
                }
            };

            return control;
        }

        /// <summary>
        /// Returns the content unchanged when it is empty or the provider is closed. Images come
        /// first from the provider's embedded images for the property and from
        /// HtmlHelper.ExtractEmbeddedImages. Only if the dictionary is still empty does the
        /// attachment-based overload run, which can both fill it and convert the HTML.
        /// </summary>
        protected string CheckImages(string content, string propertyName)
        {
            if (content.IsEmpty())
            {
                return content;
            }

            if (DataProvider.IsClosed)
            {
                return content;
            }

            if (Directory.Exists(ImagesPath) == false)
            {
                Directory.CreateDirectory(ImagesPath);
            }

            Dictionary<string, byte[]> embeddedImages = DataProvider.GetEmbeddedImages(propertyName);

            // A null result becomes an empty dictionary so the later steps can fill it.
            if (embeddedImages == null)
            {
                embeddedImages = new Dictionary<string, byte[]>();
            }

            content = HtmlHelper.ExtractEmbeddedImages(content, embeddedImages);

            if (embeddedImages.IsEmpty() == true)
            {
                content = CheckImages(content, embeddedImages);
            }

            // With no image bytes there is nothing to write and no src to rewrite.
            if (embeddedImages.IsEmpty() == true)
            {
                return content;
            }

            Regex regex = new Regex(@"src[\s]*=[\s]*([""'])Temp_files[\\/]");
            content = regex.Replace(content, "src=$1file:///" + ImagesPath + Path.DirectorySeparatorChar);

            string path = string.Empty;

            foreach (KeyValuePair<string, byte[]> keyValuePair in embeddedImages)
            {
                // Only the key's file name is used, so keys in different subfolders land in one
                // folder, and a repeated name is overwritten because FileMode.Create truncates.
                path = Path.Combine(ImagesPath, Path.GetFileName(keyValuePair.Key));

                if (Directory.Exists(Path.GetDirectoryName(path)) == false)
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                }

                using (FileStream fileStream = new FileStream(path, FileMode.Create, FileAccess.Write))
                {
                    fileStream.Write(keyValuePair.Value, 0, keyValuePair.Value.Length);
                    fileStream.Close();
                }
            }

            return content;
        }

        /// <summary>
        /// Opens the linked item through Portal.CurrentInstance and compares its Document_Type text
        /// to ".ics" exactly, so the match is case-sensitive.
        /// </summary>
        private bool CheckIfAttachmentIsIcal(string linkSource)
        {
            BusinessItemLink businessItemLink = BusinessItemLink.Parse(linkSource);
            
            if(Portal.CurrentInstance.OpenItem(businessItemLink.Id).Properties["Document_Type"].Value.ToString() == ".ics")
            {
                return true;
            }

            return false;
        }

        public override void OnSaveLayout()
        {
            base.OnSaveLayout();

            // Nothing to save when GetControl was never called; otherwise the setting is stored
            // and written out at once.
            if (ViewControl == null)
            {
                return;
            }

            DataProvider.UserSettings.SetValue(IsTitleExpendedKey, ViewControl.TitleExpand);
            DataProvider.UserSettings.Write();
        }

        /// <summary>
        /// With no action name configured, the control's own body print preview is shown. Otherwise
        /// the selected item is opened and a public method with that name is looked up by
        /// reflection. It is called with no arguments, so it must be parameterless. A missing
        /// method does nothing, and the finally block closes the item even when the call throws.
        /// </summary>
        private void PrintPreivew()
        {
            if (ViewType.PrintPreviewActionName.IsEmpty())
            {
                ViewControl.ShowBodyPrintPreviewDialog();
            }
            else
            {
                BusinessItem openedItem = DataProvider.Portal.OpenItem(DataProvider.SelectedItem.Id);

                try
                {
                    var method = openedItem.GetType().GetMethod(ViewType.PrintPreviewActionName);
                    
                    if(method == null)
                    {
                        return;
                    }

                    method.Invoke(openedItem, null);
                }
                finally
                {
                    if (openedItem.IsClosed == false)
                    {
                        openedItem.Close();
                    }

                }


            }

        }

        private void CopyText()
        {
            // A selection, if any, is copied on its own; only without one is the whole content
            // copied.
            if (ViewControl.CopySelected())
            {
                return;
            }

            TitleContenHtmlViewerModel model = ViewControl.Model;

            if (model.TitleContent.IsEmpty() == false)
            {
                // A one-cell table whose only visible border is a 1px black bottom line, acting as
                // a rule between title and body.
                string lineBreak = "<html><body>" +
                    "<table width=\"100%\"><tr>" +
                    "<td style=\"border-top:0px #FFFFFF solid;border-right:0px #FFFFFF solid;border-bottom:1px #000000 solid;border-left:0px #FFFFFF solid\">" +
                    "<span style=\"font-size:1pt;\">&nbsp;</span>" +
                    "</td></tr></table>" +
                    "</body></html>";
                // The merged HTML is written back into the model's BodyContent, and that value is
                // what gets copied.
                model.BodyContent = FormattedTextConverter.MergeHtmlContent(new string[] { model.TitleContent, lineBreak, model.BodyContent });
            }

            if (model.BodyContent.IsEmpty())
            {
                return;
            }
            
            FormattedTextConverter.CopyToClipboard(model.BodyContent);
        }

        /// <summary>
        /// Derives the file extension, asks for a target file and then writes the image. A data URI
        /// is decoded from base64; any other source is downloaded with WebClient.
        /// </summary>
        private void SavePicture(string imageSource)
        {
            SaveFileDialog savefile = new SaveFileDialog();

            string extension = string.Empty;

            if (imageSource.StartsWith("data:image"))
            {
                // For "data:image/png;base64,..." the '/' is at 10 and the ';' at 14, so
                // Substring(11, 3) gives "png" and the extension ".png".
                int beginIndex = imageSource.IndexOf('/') + 1;
                extension = "." + imageSource.Substring(beginIndex, imageSource.IndexOf(';') - beginIndex);
            }
            else
            {
                extension = Path.GetExtension(imageSource);
            }

            if (extension.IsEmpty())
            {
                // Sources with no extension fall back to .png.
                extension = ".png";
            }
            // Builds a single filter such as "png files (*.png)|*.png".
            savefile.Filter = extension.Substring(1) + " files (*" + extension + ")|*" + extension;
            savefile.FilterIndex = 2;
            savefile.RestoreDirectory = true;

            string filePath = "";

            if (savefile.ShowDialog() == DialogResult.OK)
            {
                filePath = savefile.FileName;

                if (imageSource.StartsWith("data:image"))
                {

                    // Decodes the text after the first comma, i.e. the base64 payload of the data
                    // URI.
                    byte[] imageBytes = Convert.FromBase64String(imageSource.Split(',')[1]);

                    File.WriteAllBytes(filePath, imageBytes);
                    return;
                }

                using (WebClient webClient = new WebClient())
                {
                    webClient.DownloadFile(imageSource, filePath);
                }
            }
        }

        /// <summary>
        /// Non-item links and items that fail to open return false. True is returned only after the
        /// default action ran, and the finally block closes the item if it is still open.
        /// </summary>
        private bool OpenDocument(string linkSource)
        {
            if (BusinessItemLink.IsBusinessItemLinkUri(linkSource) == false)
            {
                return false;
            }

            BusinessItemLink businessItemLink = BusinessItemLink.Parse(linkSource);

            BusinessItem businessItem = DataProvider.Portal.OpenItem(businessItemLink.Id);

            if (businessItem == null)
            {
                return false;
            }

            try
            {
                businessItem.InvokeDefaultAction();
                businessItem.Close();
                return true;
            }
            finally
            {
                if (businessItem.IsClosed == false)
                {
                    businessItem.Close();
                }

            }
        }

        /// <summary>
        /// Same pattern as the other link actions: reject links that are not item links, parse the
        /// id and hand it to DataProvider; false is returned after the call as well.
        /// </summary>
        private bool SaveDocument(string linkSource)
        {
            if (BusinessItemLink.IsBusinessItemLinkUri(linkSource) == false)
            {
                return false;
            }

            BusinessItemLink businessItemLink = BusinessItemLink.Parse(linkSource);

            DataProvider.SaveDocumentAsCopy(businessItemLink.Id);

            return false;
        }

        private bool PrintDocument(string linkSource)
        {
            if (BusinessItemLink.IsBusinessItemLinkUri(linkSource) == false)
            {
                return false;
            }

            BusinessItemLink businessItemLink = BusinessItemLink.Parse(linkSource);

            DataProvider.PrintDocument(businessItemLink.Id);

            return false;
        }

        private bool SaveFileAsDocument(string linkSource)
        {
            if (BusinessItemLink.IsBusinessItemLinkUri(linkSource) == false)
            {
                return false;
            }

            BusinessItemLink businessItemLink = BusinessItemLink.Parse(linkSource);

			DataProvider.SaveFileAsDocument(businessItemLink.Id);

			return false;
        }

        private bool ImportICal(string linkSource)
        {
            if (BusinessItemLink.IsBusinessItemLinkUri(linkSource) == false)
            {
                return false;
            }

            BusinessItemLink businessItemLink = BusinessItemLink.Parse(linkSource);

            DataProvider.ShowICalImportWizard(businessItemLink.Id);

            return false;
        }

        /// <summary>
        /// For each URL prefix, finds img tags whose double-quoted src starts with
        /// ../&lt;prefix&gt;/ and captures the remainder as an attachment path. Because '.' does
        /// not cross newlines here, a tag split over lines is not matched. Each attachment's bytes
        /// are added under its path, and the HTML is then converted for CheckImages' file
        /// rewriting.
        /// </summary>
        private string CheckImages(string content, Dictionary<string, byte[]> images)
        {
            if (content.IsEmpty())
            {
                return content;
            }

            foreach (var imagesUrl in VNextHtmlToPrimeHtmlConvertService.ImageUrls)
            {
                string imageTagPattern = @"<img.*?src=""\.\./" + imagesUrl + @"/(.*?)""";
               
                foreach (Match match in Regex.Matches(content, imageTagPattern, RegexOptions.IgnoreCase))
                {
                    if (match.Success)
                    {
                        string path = match.Groups[1].Value;

                        OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem = null;
                        try
                        {
                            // The as cast yields null for items that are not AttachmentItem, so
                            // those are skipped.
                            businessItem = (BusinessItem)(DataProvider.Portal.OpenItem(path, BusinessItem.OpenStyle.Normal) as AttachmentItem);

                            if (businessItem != null)
                            {
                                // A path that appears twice makes Add throw on the duplicate key;
                                // the catch logs it and the first entry stays.
                                images.Add(path, ((AttachmentItem)businessItem).GetBytes());
                            }
                        }
                        catch (Exception exception)
                        {
                            DataProvider.PreviewTrace.Error1(exception, exception.Message);
                        }
                        finally
                        {
                            // Closes the item whether it loaded, failed or was skipped.
                            businessItem?.Close();
                        }

                    }
                }
            }

            return new VNextHtmlToPrimeHtmlConvertService().Convert(content);
        }
    }
}
