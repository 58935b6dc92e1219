using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls.Explorer;
using Nortavex.ObjectModel;

namespace Nortavex.Controls.CRM.Documents
{
	/// <summary>
	/// Document exproler view controller.
	/// </summary>
	public interface IDocumentExplorerViewController
    {
		/// <summary>
		/// Gets the view data.
		/// </summary>
		/// <param name="i">The interactive.</param>
		/// <param name="currentFolderText">Folder text.</param>
		/// <param name="hostFolderSQL">Host folder filter.</param>
		/// <param name="folderList">Cyrivo navigation folders list.</param>
		/// <param name="rootFolders">Cyrivo root folders.</param>
		/// <param name="isInitialization">Is initialization.</param>
		/// <returns>The document explorer data.</returns>
		System.Threading.Tasks.Task<List<DocumentItemInfo>> GetViewData(IInteractive i, string currentFolderText, string hostFolderSQL, NavigationItemFolderList folderList, IEnumerable<NavigationItemFolderInfo> rootFolders, bool isInitialization);

		/// <summary>
		/// Determines whether [is menu item available] [the specified menu key].
		/// </summary>
		/// <param name="menuKey">The menu key.</param>
		/// <returns></returns>
		bool CanMenuItemBeAdded(string menuKey);

		/// <summary>
		/// Shows the document wizard.
		/// </summary>
		/// <param name="i"></param>
		System.Threading.Tasks.Task ShowDocumentWizard(IInteractive i);

		/// <summary>
		/// Selecteds the item changed.
		/// </summary>
		/// <param name="itemUID"></param>
		void SelectedItemChanged(DocumentItemInfo itemUID);

		/// <summary>
		/// Clears the selected folder.
		/// </summary>
		void ClearSelectedFolder();

		/// <summary>
		/// Saves the droped documents.
		/// </summary>
		/// <param name="interactive"></param>
		/// <param name="filesPathes"> The file pathes.</param>
		System.Threading.Tasks.Task SaveDropedDocuments(IInteractive interactive, IEnumerable<string> filesPathes);

		/// <summary>
		/// Gets the portal document data object.
		/// </summary>
		/// <param name="selectedFiles"></param>
		/// <returns></returns>
		PortalDocumentDataObject GetPortalDocumentDataObject(IEnumerable<DocumentItemInfo> selectedFiles);

		/// <summary>
		/// Sets the items folder.
		/// </summary>
		/// <param name="interactive">The interactive.</param>
		/// <param name="selectedDocumentsIds"> Ids collection for the selected items.</param>
		/// <param name="folderId">folder id</param>
		System.Threading.Tasks.Task SetItemsFolder(IInteractive interactive, IEnumerable<ItemUniqueId> selectedDocumentsIds, long folderId);

		/// <summary>
		/// Saves the user settings.
		/// </summary>
		/// <param name="documentExplorerSettings"></param>
		void SaveUserSettings(DocumentExplorerUserSettingsInfo documentExplorerSettings);

		/// <summary>
		/// Gets the actions object information.
		/// </summary>
		/// <param name="i"></param>
		/// <param name="item"></param>
		ActionsObjectInfo GetActionsObjectInfo(IInteractive i, ItemUniqueId item);

		/// <summary>
		/// Deletes the item.
		/// </summary>
		/// <param name="i"></param>
		System.Threading.Tasks.Task DeleteItem(IInteractive i);

		/// <summary>
		/// Users the has permission.
		/// </summary>
		/// <param name="i"></param>
		/// <param name="securityGroupGUID"></param>
		/// <param name="create"></param>
		/// <param name="businessObjectInfo"></param>
		bool UserHasPermission(IInteractive i, string securityGroupGUID, Nortavex.ObjectModel.ItemPermission create, BusinessObjectInfo businessObjectInfo);

		/// <summary>
		/// Gets the business object information.
		/// </summary>
		/// <param name="interactive">The interactive.</param>
		/// <param name="key">Item key.</param>
		/// <returns></returns>
		BusinessObjectInfo GetBusinessObjectInfo(IInteractive interactive, string key);

		/// <summary>
		/// Receives the popup menu images keyed by string for processing.
		/// </summary>
		void PopupMenuImagesProcessing(IDictionary<string, System.Drawing.Image> imgDic);

		/// <summary>
		/// Invokes the popup menu action on the window.
		/// </summary>
		/// <param name="i"></param>
		/// <param name="actionName">Name of the action.</param>
		/// <param name="selectedItemId"></param>
		System.Threading.Tasks.Task InvokeMenuAction(IInteractive i, string actionName, ItemUniqueId selectedItemId);

		/// <summary>
		/// Adds the object actions.
		/// </summary>
		/// <param name="actionsObjectInfo"></param>
		/// <param name="mi">MenuItem</param>
		void AddObjectActions(ActionsObjectInfo actionsObjectInfo,MenuItem mi);

		/// <summary>
		/// Processes selected document records
		/// </summary>
		/// <param name="tableRows">Data table row</param>
		/// <returns></returns>
		List<DocumentItemInfo> ProcessDocumentData(List<System.Data.DataRow> tableRows);
    }
}
