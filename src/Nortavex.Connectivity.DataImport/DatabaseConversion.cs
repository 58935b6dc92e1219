namespace Nortavex.Connectivity.DataImport
{
    using System;
    using System.Data.SqlClient;

    public class DatabaseConversion : Conversion
    {
        private SqlDataReader m_Reader;

        public DatabaseConversion(DataImportConfig config) : base(config)
        {
        }

        public override void SetInputData(object data)
        {
            m_Reader = data as SqlDataReader;
        }

        /// <summary>
        /// Expects SetInputData to have been given an open SqlDataReader; unlike the other
        /// converters there is no null check.
        /// </summary>
        protected override bool ExecuteConvert()
        {
            _OnProgress(0, "Conversion");
            
            // read headers
            var fields = new string[m_Reader.FieldCount];
            for (var i = 0; i < m_Reader.FieldCount; i++)
            {
                fields[i] = m_Reader.GetName(i);
            }
            AddHeader(fields);
            WriteHeader();

            var index = 0;
            while (m_Reader.Read())
            {
                if (Canceled)
                {
                    _OnAction(this, "Conversion is canceled");
                    return false;
                }

                for (var j = 0; j < m_Reader.FieldCount; j++)
                {
                    // Values of any column type are read as text and nulls become empty strings.
                    // The same array is reused per row, so values are copied only by
                    // Write.
                    fields[j] = m_Reader.IsDBNull(j) ? string.Empty : System.Convert.ToString(m_Reader.GetValue(j)).Trim(); //remove the trailing space from data
                }
                AddItem(fields);
                WriteItem();

                // Progress here is the running row count, not a percentage.
                _OnProgress(m_RecordCount, "Conversion");

                index = index + 1;
            }
            
            return (index > 0);
        }
    }
}
