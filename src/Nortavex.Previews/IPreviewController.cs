/*
 * Declares the contracts for item previews: a data provider that runs SQL and supplies layout, the
 * selected item and item commands; a manager that receives layout and lifecycle events for the
 * whole preview area; and previewers that each show one configured view as a Windows Forms
 * control. The manager and each previewer receive the same IPreviewDataProvider through Init, and
 * a previewer also receives the PreviewInfo that holds its view type. The manager exposes its
 * previewers both as a collection and through a string indexer. Previewer Refresh returns a Task,
 * while manager Refresh does not.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Previews.Models;

namespace Nortavex.Previews
{
    public interface IPreviewDataProvider : IControlDataProvider
    {
        Task<IDictionary<string, IEnumerable<ITableRow>>> GetTableRowsAsync(IDictionary<string, string> sqls);

        Task<Table> GetTableAsync(string sql);

        Task<IDictionary<string, Table>> GetTablesAsync(IDictionary<string, string> sqls);

        LayoutInfo GetLayoutConfig();

        string GetTemplateLayoutSource(ViewTemplateInfo viewTemplate);

        ItemUniqueId SelectedItem { get; }


        /// <summary>
        /// Selected item Id
        /// </summary>
        long BOID { get; }

        /// <summary>
        /// Gets the embedded images binding to the item property.
        /// </summary>
        /// <param name="propertyName">The name of the item property.</param>
        Dictionary<string, byte[]> GetEmbeddedImages(string propertyName);

        void SaveDocumentAsCopy(long id);

        void PrintDocument(long id);

        void SaveFileAsDocument(long id);

        void ShowICalImportWizard(long id);

        TraceSource PreviewTrace { get; }

        /// <summary>
        /// Takes the abstract SQL description, so an SQLInfo, CustomSQLInfo or TemplateSQLInfo can
        /// be passed.
        /// </summary>
        string GetSQL(SQLBaseInfo info);

        Task OnAfterReadAction(ItemUniqueId item);

        int DeleySecondsForAfterUpdateContentAction { get; }

        Task OnAfterUpdateContent(ItemUniqueId item, string previewName);
    }

    public interface IPreviewManager : IPreview
    {
        void Init(IPreviewDataProvider dataProvider);

        void OnLayout(LayoutTypeEnum layoutType);

        void OnLayoutComplete();

        void OnClose(ref bool cancel);

        void OnHide();

        void Refresh(bool isUpdated);

        ICollection<IPreviewer> GetPreviewers();

        IPreviewer this[string name] { get; }
    }

    public interface IPreviewer : IPreview
    {
        void Init(IPreviewDataProvider dataProvider, PreviewInfo preview);

        PreviewInfo Preview { get; }

        System.Windows.Forms.Control GetControl(System.Drawing.Color backColor);

        Task Refresh(bool isUpdated);

        void OnClose();

        void OnSaveLayout();
    }

    public interface IPreviewer<TViewType> : IPreviewer
        where TViewType : ViewTypeBaseInfo
    {
        TViewType ViewType { get; }
    }
}
