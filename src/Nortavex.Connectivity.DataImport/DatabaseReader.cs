/*
 * Reads a whole SQL Server table as one SqlDataReader for conversion. The constructor requires
 * non-empty ConnectionString and Table elements in the reader configuration. Read opens a
 * connection, runs SELECT * over the quoted table name, and leaves both the connection and the
 * reader open for the caller. Close, also reached through Dispose, releases both.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Linq;


namespace Nortavex.Connectivity.DataImport
{
    public abstract class DatabaseReader : Reader, IDisposable
    {
        private SqlConnection m_Connection;
        private SqlDataReader m_Reader;
        private string m_ConnectionString;
        private string m_TableName;

        /// <summary>
        /// A missing element and an empty one both throw the same ArgumentException, before any
        /// connection is attempted.
        /// </summary>
        public DatabaseReader(DataImportConfig config) : base(config)
        {
            XElement x = config.ReaderElement.Element("ConnectionString");
            if (x != null)
            {
                if (string.IsNullOrEmpty(x.Value))
                {
                    throw new ArgumentException("Database reader requires a valid connection string");
                }
                else
                {
                    m_ConnectionString = x.Value;
                }
            }
            else
            {
                throw new ArgumentException("Database reader requires a valid connection string");
            }
            
            x = config.ReaderElement.Element("Table");
            if (x != null)
            {
                if (string.IsNullOrEmpty(x.Value))
                {
                    throw new ArgumentException("Database reader requires a valid table name");
                }
                else
                {
                    m_TableName = x.Value;
                }
            }
            else
            {
                throw new ArgumentException("Database reader requires a valid table name");
            }
        }
        
        /// <summary>
        /// Disposes the reader before its connection. The action message fires only when a
        /// connection was open, so a repeated Close is silent.
        /// </summary>
        public override void Close()
        {
            if (m_Reader != null)
            {
                m_Reader.Dispose();
                m_Reader = null;
            }
            if (m_Connection != null)
            {
                m_Connection.Dispose();
                m_Connection = null;
                _OnAction(this, string.Format("Connection to database {0} is close", m_TableName));
            }
        }

        protected override void Dispose(bool disposing)
        {
            if(disposing)
            {
                Close();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The returned reader streams rows over the connection opened here and remains usable
        /// until Close.
        /// </summary>
        public object Read()
        {
            _OnProgress(0, "Opening database");

            m_Connection = new SqlConnection(m_ConnectionString);
            m_Connection.Open();

            using (var command = new SqlCommand("SELECT * FROM " + QuoteTableName(m_TableName), m_Connection))
            {
                m_Reader = command.ExecuteReader();
            }

            _OnProgress(0, "Opening database");
            _OnAction(this, string.Format("Database table {0} is open for read", m_TableName));

            return m_Reader;
        }

        /// <summary>
        /// Strips brackets from each dot-separated part and requotes it, so "dbo.[Sales]" becomes
        /// "[dbo].[Sales]". QuoteIdentifier also doubles any ']' inside a part, so a part cannot
        /// close its identifier early.
        /// </summary>
        private static string QuoteTableName(string tableName)
        {
            var builder = new SqlCommandBuilder();
            return string.Join(".", tableName.Split('.').Select(part => builder.QuoteIdentifier(part.Trim('[', ']'))));
        }
    }
}
