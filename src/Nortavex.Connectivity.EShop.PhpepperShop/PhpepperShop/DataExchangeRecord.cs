/*
 * Keeps one row of terpShopDataExchange per connector and object type in memory and writes its
 * state, progress counters and payload back. Create finds the active row or inserts one in a
 * single transactional script, and Open loads a row by id. Both pass the result to the private
 * Create, which reads the columns and unpacks the GZip-compressed payload. SaveData or
 * SaveManualCorrection compress and store a payload and move the state to DataRetrieved, while
 * Save writes only the state and counters. CreateNext asks again for the active row of the same
 * connector and type.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    //This class handles database object ShopDataExchange. This class has support for oppening the record, saving results to compressed database fileds, updating existing record in db.
    public class DataExchangeRecord
    {
        public DataExchangeState State { get; set; }
        private Portal m_Portal;
        public int TotalCount { get; set; }
        public int CurrentPosition { get; set; }
        private long m_Id;
        private long m_ConnectorId;
        private int m_ObjectType;
        /// <summary>
        /// Payload in uncompressed form; the database column holds the GZip form.
        /// </summary>
        private byte[] m_Data;
        /// <summary>
        /// False both when there is no payload and when the payload is empty.
        /// </summary>
        public bool HasData => m_Data != null && m_Data.Length > 0;
        public ShopObjectType ObjectType => (ShopObjectType)m_ObjectType;
        private DateTime m_DataDate;
        public DateTime DataDate => m_DataDate;
        public DateTime OriginalDataDate { get; private set; }

        private DataExchangeRecord(Portal p, long connectorId, int objectType)
        {
            m_Portal = p;
            m_ConnectorId = connectorId;
            m_ObjectType = objectType;
        }

        //This method creates a DataExhangeRecord record. The insert is executed only if there is no active record with the same object type otherwise the state is retrieved from database.
        public static DataExchangeRecord Create(Portal p, long connectorId, int objectType)
        {
            DataExchangeRecord record;
            using (var s = p.CreateDBScript())
            {
                s.AddBeginTransaction();
                s.AddCommitAllTransactionsOnExecute();
                var sb = new StringBuilder();
                // Selects rows of this connector and object type whose state is below 3. The same
                // text is reused after the insert, so both branches return identical columns.
                sb.Append("SELECT ShopDataExchange_ID, ShopDataExchange_DataExchangeDate, ShopDataExchange_OriginalDataDate\r\n, ShopDataExchange_TotalCount, ShopDataExchange_CurrentPosition\r\n, ShopDataExchange_State, ShopDataExchange_Data\r\n, ShopDataExchange_EShopConnector_ID, ShopDataExchange_ObjectType\r\nFROM terpShopDataExchange\r\nWHERE ShopDataExchange_EShopConnector_ID = ").Append(connectorId);
                sb.Append(" AND ShopDataExchange_ObjectType = ").Append(objectType);
                sb.Append(" AND ShopDataExchange_State < ").Append(3);
                s.AddSelect("activestate", sb.ToString());
                // The insert and its re-select run only when the first select found no row. A
                // second call while a row is active therefore returns that row instead of adding
                // another.
                s.AddIf(DBCondition.Empty, "activestate");
                s.AddSQL("INSERT INTO terpShopDataExchange (ShopDataExchange_EShopConnector_ID, ShopDataExchange_ObjectType) VALUES(@1, @2)", connectorId, objectType);
                s.AddSelect("insertedstate", sb.ToString());
                s.AddEndIf();

                var r = s.Execute();
                var resultTable = r.GetTable("activestate");
                // When a row already existed, "activestate" holds it; otherwise the freshly
                // inserted row is read from "insertedstate".
                if (resultTable == null || resultTable.RowCount == 0)
                {
                    resultTable = r.GetTable("insertedstate");
                }
                // More than one active row for the same connector and type also ends here, as does
                // an insert that produced no readable row.
                if (resultTable == null || resultTable.RowCount != 1)
                {
                    throw new InvalidOperationException("Connector state cannot be loaded");
                }
                record = Create(p, resultTable);
            }
            return record;
        }

        /// <summary>
        /// Loads the row with the given id whatever its state. Zero rows or several rows throw
        /// ArgumentException.
        /// </summary>
        public static DataExchangeRecord Open(Portal p, long id)
        {
            var sb = new StringBuilder();
            sb.Append("SELECT ShopDataExchange_ID, ShopDataExchange_DataExchangeDate, ShopDataExchange_OriginalDataDate\r\n, ShopDataExchange_TotalCount, ShopDataExchange_CurrentPosition\r\n, ShopDataExchange_State, ShopDataExchange_Data\r\n, ShopDataExchange_EShopConnector_ID, ShopDataExchange_ObjectType\r\nFROM terpShopDataExchange\r\nWHERE ShopDataExchange_ID = ").Append(id);
            var t = p.GetTable(sb.ToString());
            if (t.RowCount != 1)
            {
                throw new ArgumentException($"Not exiting shop data exchange record: {id}");
            }
            return Create(p, t);
        }

        /// <summary>
        /// Reads only row 0, by column name. The payload is unpacked at once, so m_Data holds plain
        /// bytes, or null or empty as stored.
        /// </summary>
        private static DataExchangeRecord Create(Portal p, Table t)
        {
            var connectorId = Convert.ToInt64(t.GetValue(0, "ShopDataExchange_EShopConnector_ID"));
            var objectType = Convert.ToInt32(t.GetValue(0, "ShopDataExchange_ObjectType"));
            return new DataExchangeRecord(p, connectorId, objectType) {
                m_Id = Convert.ToInt64(t.GetValue(0, "ShopDataExchange_ID")),
                State = (DataExchangeState)Convert.ToInt32(t.GetValue(0, "ShopDataExchange_State")),
                m_DataDate = Convert.ToDateTime(t.GetValue(0, "ShopDataExchange_DataExchangeDate")),
                OriginalDataDate = Convert.ToDateTime(t.GetValue(0, "ShopDataExchange_OriginalDataDate")),
                m_Data = DecompressData((byte[])t.GetValue(0, "ShopDataExchange_Data"))
            };
        }

        private static byte[] DecompressData(byte[] compressedData)
        {
            // Null and empty payloads pass through unchanged, matching CompressAndSaveData, which
            // stores an empty array without compressing it.
            if (compressedData == null || compressedData.Length == 0)
            {
                return compressedData;
            }
            using (var output = new MemoryStream())
            {
                using (var compressionStream = new MemoryStream(compressedData))
                using (var dstream = new GZipStream(compressionStream, CompressionMode.Decompress))
                {
                    // Decompression finishes when the inner streams are disposed; output is read
                    // only after that block ends.
                    dstream.CopyTo(output);
                }

                return output.ToArray();
            }
        }

        /// <summary>
        /// Writes state and progress counters and stamps LastProcessingDate with the server time;
        /// the payload is left untouched.
        /// </summary>
        public void Save()
        {
            using (var s = m_Portal.CreateDBScript())
            {
                s.AddBeginTransaction();
                s.AddCommitAllTransactionsOnExecute();
                s.AddSQL("UPDATE terpShopDataExchange SET ShopDataExchange_State = @1, ShopDataExchange_LastProcessingDate = GETDATE()\r\n, ShopDataExchange_TotalCount = @2, ShopDataExchange_CurrentPosition = @3 WHERE ShopDataExchange_ID = @4", (int)State, TotalCount, CurrentPosition, m_Id);
                s.Execute();
            }
        }

        public void SaveData(byte[] data)
        {
            // A payload can be set only once through this path; a record that already holds data
            // needs SaveManualCorrection instead.
            if (HasData)
            {
                throw new InvalidOperationException("It is not allowed to override existing data");
            }
            CompressAndSaveData(data);
        }

        public void SaveManualCorrection(byte[] data)
        {
            using (var s = m_Portal.CreateDBScript())
            {
                s.AddBeginTransaction();
                s.AddCommitAllTransactionsOnExecute();
                // Copies the stored payload to OriginalData only while OriginalData is still NULL.
                // After several corrections it therefore keeps the first payload, not the previous
                // one.
                s.AddSQL("UPDATE terpShopDataExchange SET ShopDataExchange_OriginalData = ShopDataExchange_Data\r\n, ShopDataExchange_OriginalDataDate = GETDATE()\r\nWHERE ShopDataExchange_ID = @1 AND ShopDataExchange_OriginalData IS NULL", m_Id);
                s.Execute();
            }
            CompressAndSaveData(data);
        }

        private void CompressAndSaveData(byte[] data)
        {
            // Null is rejected, but an empty array is accepted and stored as it is.
            if (data == null)
            {
                throw new ArgumentException("Cannot save null as data exchange state data");
            }
            m_Data = data;
            byte[] compressed;
            if (m_Data.Length > 0)
            {
                var output = new MemoryStream();
                // The GZip stream must be disposed before output.ToArray so the final block and
                // trailer are written. Reading the array inside the using would give a truncated
                // stream.
                using (var dstream = new GZipStream(output, CompressionMode.Compress))
                {
                    dstream.Write(m_Data, 0, m_Data.Length);
                }
                compressed = output.ToArray();
            }
            else
            {
                compressed = m_Data;
            }
            using (var s = m_Portal.CreateDBScript())
            {
                s.AddBeginTransaction();
                s.AddCommitAllTransactionsOnExecute();
                // Storing the payload also sets the state to DataRetrieved and stamps
                // DataExchangeDate with the server time; the in-memory State is updated after the
                // update runs.
                s.AddSQL("UPDATE terpShopDataExchange SET ShopDataExchange_Data = @1, ShopDataExchange_State = @2\r\n, ShopDataExchange_DataExchangeDate = GETDATE() WHERE ShopDataExchange_ID = @3", compressed, (int)DataExchangeState.DataRetrieved, m_Id);
                s.Execute();
            }
            State = DataExchangeState.DataRetrieved;
        }

        public byte[] LoadData()
        {
            // Returns the payload read at load time or set by the last save, without any database
            // access.
            return m_Data;
        }

        public byte[] LoadOriginalData()
        {
            // Reads the original payload from the database on each call, unlike LoadData, and
            // decompresses it; this assumes the row still exists.
            return DecompressData((byte[])m_Portal.GetTable("SELECT ShopDataExchange_OriginalData\r\nFROM terpShopDataExchange\r\nWHERE ShopDataExchange_ID = " + m_Id).GetValue(0, "ShopDataExchange_OriginalData"));
        }

        public DataExchangeRecord CreateNext()
        {
            // Goes through the same find-or-insert as the public Create. While this row's state is
            // still below 3, the same row comes back as a new object; a new row is inserted only
            // once no active row remains.
            return Create(m_Portal, m_ConnectorId, m_ObjectType);
        }
    }
}
