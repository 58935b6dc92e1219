/*
 * Loads the first worksheet of an Excel file into a DataSet through the ACE OLE DB provider and
 * delivers the whole sheet as a single block. Open runs the base file handling, including any
 * rename, and then connects to the file by its possibly renamed path. The first ReadNext fills the
 * DataSet, marks end of data and closes the connection.
 */
using System;
using System.Data;
using System.Data.OleDb;

namespace Nortavex.Connectivity.DataImport
{
    public class ExcelFileReader : FileReader, IDisposable
    {
        private OleDbConnection m_OleDbConnection;

        public ExcelFileReader(DataImportConfig config) : base(config)
        {
        }

        public override void Open()
        {
            base.Open();

            _OnProgress(0, "Opening Excel file");

            // HDR=YES makes the sheet's first row supply the column names, which ExecuteConvert in
            // ExcelConversion then uses as headers.
            string connectionString = string.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=\"Excel 12.0;HDR=YES\"", m_TemporaryFileName);

            m_OleDbConnection = new OleDbConnection(connectionString);
            m_OleDbConnection.Open();

            _OnProgress(100, "Opening Excel file");
            _OnAction(this, string.Format("File '{0}' is open for read", m_Filename));
        }

        public override bool ReadNext()
        {
            // A positive m_ReadCount means the sheet was already read. A sheet with no data rows
            // leaves it at 0, so this call returns false.
            var prevReadCount = m_ReadCount;
            if (prevReadCount > 0)
            {
                return false;
            }

            DataTable sheet = m_OleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
            // Takes the first row of the tables schema as the first sheet; its third column holds
            // the table name.
            string firstSheetName = (string)sheet.Rows[0].ItemArray[2];

            OleDbDataAdapter excelDataAdapter = new OleDbDataAdapter(string.Format("SELECT * FROM [{0}]", firstSheetName), m_OleDbConnection);
            var dataSet = new DataSet();
            excelDataAdapter.Fill(dataSet);
            
            m_ReadCount = dataSet.Tables[0].Rows.Count;
            m_Data = dataSet;
            m_EndOfData = true;

            // Closing here makes Opened false, so FileReader.Confirm can move the file without the
            // connection holding it.
            Close();

            return m_ReadCount > prevReadCount; ;
        }

        public override bool Opened => (m_OleDbConnection != null);

        public override void Close()
        {
            if (m_OleDbConnection != null)
            {
                m_OleDbConnection.Dispose();
                m_OleDbConnection = null;
            }
        }
    }
}
