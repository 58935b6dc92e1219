/*
 * Converts the first table of a DataSet into the base class's XML document. On the first call it
 * takes the column names as headers. It skips rows whose concatenated values are empty and reports
 * progress every hundred rows as records written over total rows.
 */
namespace Nortavex.Connectivity.DataImport
{
    using System;
    using System.Data;

    public class ExcelConversion : Conversion
    {
        private DataSet m_DataSet;
        private DataTable m_DataTable;

        public ExcelConversion(DataImportConfig config) : base(config)
        {
        }

        public override void SetInputData(object data)
        {
            m_DataSet = data as DataSet;
        }

        protected override bool ExecuteConvert()
        {
            if (m_DataSet == null)
            {
                return false;
            }

            _OnProgress(0, "Data conversion");

            var table = m_DataSet.Tables[0];

            string[] fields;
            // Headers are captured only on the first call, so later DataSets reuse the first
            // column names.
            if (m_Headers == null)
            {
                fields = new string[table.Columns.Count]; //zero based.
                for (var i = 0; i < table.Columns.Count; i++)
                {
                    fields[i] = table.Columns[i].ColumnName;
                }
                AddHeader(fields);
            }
            WriteHeader();

            var index = 0;
            for (var i = 0; i < table.Rows.Count; i++)
            {
                if (Canceled)
                {
                    _OnAction(this, "Conversion is canceled");
                    return false;
                }

                // Each value goes through ToString, so DBNull becomes "" and numbers and dates use
                // the current culture's formatting.
                fields = new string[table.Rows[i].ItemArray.Length];
                var keyFields = "";
                for (var j = 0; j < table.Rows[i].ItemArray.Length; j++)
                {
                    fields[j] = table.Rows[i].ItemArray[j].ToString();
                    keyFields = keyFields + fields[j];
                }
                // A row whose values concatenate to "", such as all DBNull, is skipped but still
                // advances index.
                if (keyFields != "")
                {
                    AddItem(fields);
                    WriteItem();
                }
                if ((index % 100) == 0)
                {
                    // Uses integer division: 250 records of 1,000 rows gives 25, and fractions
                    // truncate.
                    _OnProgress((m_RecordCount * 100) / table.Rows.Count, "Convert");
                }

                index = index + 1;
            }

            m_DataSet = null;   //try to free the occupied memory
            
            // Because index counts skipped blank rows too, a sheet containing only blank rows
            // still returns true.
            return (index > 0); //returns false if the sheet has no rows.
        }
    }
}
