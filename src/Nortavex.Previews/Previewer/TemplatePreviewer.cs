/*
 * Previewer whose real view is picked at run time from a template layout. Init fetches the layout
 * XML, applies an optional XML transformation, deserializes it and asks the factory for a
 * previewer by the layout view type's class name. The inner previewer is initialized with a copy
 * of the preview info, and every other member forwards to it, so Init must run first.
 */
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Nortavex.Previews.Models;
using System;
using System.Xml;
using Nortavex.Utils;
using Microsoft.Web.XmlTransform;
using OblaTec.BW2Browser;

namespace Nortavex.Previews.Previewer
{
    public interface ITemplatePreviewer : IPreviewer<ViewTemplateInfo>
    {

    }

    class TemplatePreviewer: ITemplatePreviewer
    {
        private readonly Func<string, IPreviewer> previewerFactory;
        private IPreviewer previewer;

        public PreviewInfo Preview { get; private set; }
        public ViewTemplateInfo ViewType { get => Preview?.ViewType as ViewTemplateInfo; }

        public TemplatePreviewer(Func<string, IPreviewer> previewerFactory)
        {
            this.previewerFactory = previewerFactory;
        }

        public System.Windows.Forms.Control GetControl(System.Drawing.Color backColor)
        {
            return previewer.GetControl(backColor);
        }

        public async Task Refresh(bool isUpdated)
        {
            await previewer.Refresh(isUpdated);
        }

        public void OnClose()
        {
            previewer.OnClose();
        }

        public void OnSaveLayout()
        {
            previewer.OnSaveLayout();
        }

        public void Init(IPreviewDataProvider dataProvider, PreviewInfo preview)
        {
            this.Preview = preview;
            string templateLayoutSource = dataProvider.GetTemplateLayoutSource(this.ViewType);

            if (ViewType.TransformationInfo != null)
            {
                templateLayoutSource = this.ApplyTransformation(templateLayoutSource, ViewType.TransformationInfo.OuterXml);
            }

            TemplateLayoutInfo templateLayoutInfo = XmlSerializationExtensions.Deserialize<TemplateLayoutInfo>(templateLayoutSource);
            // The factory key is the runtime class name of the layout's view type.
            previewer = previewerFactory(templateLayoutInfo.ViewType.GetType().Name);

            // Keeps name, caption and image but carries the layout's view type, so the inner
            // previewer's ViewType cast matches its own type.
            var layoutPreview = new PreviewInfo
            {
                Name = preview.Name,
                CaptionKey = preview.CaptionKey,
                ImageName = preview.ImageName,
                ViewType = templateLayoutInfo.ViewType
            };

            previewer.Init(dataProvider, layoutPreview);
        }

        /// <summary>
        /// Reads the transformation text as UTF-8, applies it in place to the loaded layout
        /// document through XmlTransformation with no logger, and returns the resulting XML.
        /// </summary>
        private string ApplyTransformation(string templateLayoutSource, string transformationInfo)
        {
            XmlDocument layoutDocument = new XmlDocument();
            layoutDocument.LoadXml(templateLayoutSource);

            using (MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(transformationInfo)))
            using (XmlTransformation transformation = new XmlTransformation(stream,null))
            {
                transformation.Apply(layoutDocument);
            }

            return layoutDocument.OuterXml;
        }
    }
}
