/*
 * Adds record-handling actions to a business item hosting a data-exchange tree grid: setting a
 * record's state, uploading a manual correction, and downloading its current or original data to a
 * folder. OnCreate registers five menu entries and, when ID is 0, seeds the connector
 * configuration from an embedded XML resource. When the grid asks for a context menu,
 * OnControlEvent attaches those entries. A left click then reaches OnMenuItemClick, which reads
 * the grid's selected record ID and dispatches on the menu key.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;


namespace Nortavex.Connectivity.EShop.PhpepperShop
{
	internal class EShopConnector : BusinessItem
	{
        #region [ -- Private members Attributes-- ]

        /// <summary>
        /// Resolves the grid by its child-control name on each access; yields null when there is no
        /// host or when the named control is not a TreeGrid.
        /// </summary>
        private TreeGrid DataExchangeRecordsTreeGrid
        {
            get
            {
                if (this.Host == null)
                    return null;
                return this.Host[DataExchangeRecordsTreeGridName] as TreeGrid;
            }
        }

        #endregion

        #region [ --Integration Actions order of creation-- ]

        /*  Do not change this values  */
        private const string SetStatusDataRetrievedActionKey = "SetStatusDataRetrieved";
        /// <summary>
        /// Each key is used both when registering the entry in OnCreate and when OnMenuItemClick
        /// matches the clicked key, so both sides must agree.
        /// </summary>
        private const string SetStatusCompleteActionKey = "SetStatusComplete";
        private const string UploadDataActionKey = "UploadData";
        private const string DownloadDataActionKey = "DownloadData";
        private const string DownloadOriginalDataActionKey = "DownloadOriginalData";



        /* Child controls unique names  */
        private const string DataExchangeRecordsTreeGridName = "TGDataExchange";

        #endregion

        #region [ -- Override methods - ]

        protected override void OnCreate()
        {
            base.OnCreate();

            //Add the proper tasks  
            this.Menus.Add(SetStatusDataRetrievedActionKey, "SetStatusInProcess", "undo", "");
            this.Menus.Add(SetStatusCompleteActionKey, "SetStatusCompleted", "checked", "");
            this.Menus.Add(UploadDataActionKey, "Upload", "containermoveup", "");
            this.Menus.Add(DownloadDataActionKey, "Download", "containermovedown", "");
            this.Menus.Add(DownloadOriginalDataActionKey, "DownloadOriginalDocument", "containermovedown", "");


            // The default configuration is loaded only when ID is 0, so items with a nonzero ID
            // keep whatever the property already holds.
            if (this.ID == 0)
            {
                string val = null;
                // GetManifestResourceStream(Type, string) prefixes the name with the type's
                // namespace, so the resource must be embedded under that full name; if it is
                // absent the stream is null and the StreamReader constructor throws.
                using (StreamReader reader = new StreamReader(
                    Assembly.GetExecutingAssembly().GetManifestResourceStream(
                        typeof(EShopConnector), "Mapping.Xml.DefaultConnectorConfiguration.xml")))
                {
                    val = reader.ReadToEnd();
                    reader.Close();
                }

                this.Properties["ExternalConnector_ConfigXML"].Value = val;
            }
        }


        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender.Name == DataExchangeRecordsTreeGridName)
            {
                if (e.Name == "OnShowContextMenu")
                {
                    // A fresh menu bar is built on every context-menu request, with the two state
                    // actions separated from the three file actions.
                    MenuBar bar = new MenuBar();
                    bar.Add(this.Menus[SetStatusDataRetrievedActionKey]);
                    bar.Add(this.Menus[SetStatusCompleteActionKey]);
                    bar.AddSeparator();
                    bar.Add(this.Menus[UploadDataActionKey]);
                    bar.Add(this.Menus[DownloadDataActionKey]);
                    bar.Add(this.Menus[DownloadOriginalDataActionKey]);

                    TreeGrid t = (TreeGrid)sender;
                    t.RowContextMenu = bar;

                    e.Handled = true;

                }

            }
        }



        protected override void OnMenuItemClick(string Key, System.Windows.Forms.MouseButtons button)
        {

            base.OnMenuItemClick(Key, button);

            // Only left clicks run an action; the selected row's ID is read at click time, and
            // each helper returns at once for an ID of 0.
            if (button == System.Windows.Forms.MouseButtons.Left)
            {
                var recordId = this.DataExchangeRecordsTreeGrid.SelectedItemID;

                if (Key == SetStatusDataRetrievedActionKey)
                {
                    SetDataExchangeRecordState(recordId, DataExchangeState.DataRetrieved);
                }
                else if (Key == SetStatusCompleteActionKey)
                {
                    SetDataExchangeRecordState(recordId, DataExchangeState.ProcessingComplete);
                }
                else if(Key == UploadDataActionKey)
                {
                    UploadData(recordId);
                }
                else if (Key == DownloadDataActionKey)
                {
                    // Current data is saved as <ObjectType>_<DataDate as yyyy-MM-dd_HHmmss>.txt;
                    // the original-data variant below inserts _Original and uses OriginalDataDate
                    // instead.
                    DownloadData(recordId, x => x.LoadData(),
                        x => $"{x.ObjectType}_{x.DataDate:yyyy-MM-dd_HHmmss}.txt");
                }
                else if (Key == DownloadOriginalDataActionKey)
                {
                    DownloadData(recordId, x => x.LoadOriginalData(),
                        x => $"{x.ObjectType}_Original_{x.OriginalDataDate:yyyy-MM-dd_HHmmss}.txt");
                }


            }
        }

        private void DownloadData(long recordId, Func<DataExchangeRecord, byte[]> getBytes, Func<DataExchangeRecord, string> getFileName)
        {
            if (recordId == 0)
                return;

            string downloadFolder = string.Empty;
            downloadFolder = FileDialog.ChooseFolder(downloadFolder, "Choose Folder", System.Environment.SpecialFolder.Desktop, true);

	        // A null or empty folder result ends the call before the record is opened or its data
	        // loaded.
	        if (string.IsNullOrEmpty(downloadFolder))
		        return;

			var item = DataExchangeRecord.Open(this.Portal, recordId);
            var bytes = getBytes(item);
            var fileName = getFileName(item);

            // A record without data still produces a file, just an empty one; File.WriteAllBytes
            // replaces any file of the same name in the folder.
            if (bytes == null)
                bytes = new byte[0];

            System.IO.File.WriteAllBytes(Path.Combine(downloadFolder, fileName), bytes);
        }




        private void UploadData(long recordId)
        {
            if (recordId == 0)
                return;

            var fileName = FileDialog.OpenFile("", null);
            // Nothing happens unless the dialog returns a path to an existing file; its raw bytes
            // are stored as the record's manual correction without conversion.
            if (!string.IsNullOrEmpty(fileName) && System.IO.File.Exists(fileName))
            {
                var item = DataExchangeRecord.Open(this.Portal, recordId);
                var bytes = System.IO.File.ReadAllBytes(fileName);

                item.SaveManualCorrection(bytes);
            }
        }

        private void SetDataExchangeRecordState(long recordId, DataExchangeState state)
        {
            if (recordId == 0)
                return;

            var item = DataExchangeRecord.Open(this.Portal, recordId);
            item.State = state;
            item.Save();

            this.DataExchangeRecordsTreeGrid.RefreshData();

        }
        #endregion


    }
}
