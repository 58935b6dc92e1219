/*
 * Stores and reads e-billing service invoice records in the terpEBillServiceInvoices table through
 * the portal captured at construction. Readers run SELECTs through GetTableNoCacheUpdate and turn
 * the row count into a result, a 0, or an EBillerException. Writers build a DBScript that begins a
 * transaction, adds the statement, passes the same script to PostServerEvent for an update event,
 * and only then calls Execute. Updates find a record by identifier plus biller company ID, while
 * one sales document (invoice ID) can have several identifiers. LockService and UnLockService wrap
 * the portal's item lock and unlock on a given item ID.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using Nortavex.Connectivity.eBilling;

namespace Nortavex.Business.eBilling
{
    [Obsolete("CR 41494")]
    public class EBillPrimeProtocol : IEBillServiceDataProtocol
    {
        /// <summary>
        /// Set once in the constructor, so every query and script of an instance goes through the
        /// portal that was current when it was created.
        /// </summary>
        private Portal m_Portal;
        public EBillPrimeProtocol()
        {
            m_Portal = Portal.CurrentInstance;
        }

        /// <summary>
        /// Returns every identifier recorded for one sales document, one per row; for example, a
        /// document with three submissions yields three strings. No rows throws instead of
        /// returning an empty array.
        /// </summary>
        public string[] GetAllIdentifiers(long invoiceID)
        {
            OblaTec.BW2Browser.Tools.Table ResultsTable = m_Portal.GetTableNoCacheUpdate("SELECT [EBillServiceInvoice_Identifier] FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_SalesDocument_ID] = " + BW2GlobalModule.CDBStr(invoiceID));
            if (0 == ResultsTable.RowCount)
            {
                throw new EBillerException("There are no records with such invoiceID");
            }
            string[] result = new string[ResultsTable.RowCount];
            for (var i = 0; i < ResultsTable.RowCount; i++)
            {
                result[i] = (string)ResultsTable.GetValue(i, "EBillServiceInvoice_Identifier");
            }
            return result;
        }

        /// <summary>
        /// Expects the identifier and biller company pair to match exactly one record: zero or
        /// several matches both throw.
        /// </summary>
        public EBillInvoice GetInvoice(long companyId, string identifier)
        {
            OblaTec.BW2Browser.Tools.Table ResultsTable = m_Portal.GetTableNoCacheUpdate("SELECT * FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_Identifier] = " + BW2GlobalModule.CDBStr(identifier) + " AND [EBillServiceInvoice_Biller_Company_ID] = " + BW2GlobalModule.CDBStr(companyId));
            {
                if (0 == ResultsTable.RowCount)
                {
                    throw new EBillerException("There are no records with such identifier and companyId");
                }
                else if (ResultsTable.RowCount > 1)
                {
                    throw new EBillerException("There are multiple records with such identifier and companyId");
                }

                // GetValue without a row index reads the single row confirmed above; the date
                // becomes ticks for the constructor, and the status byte is cast back to
                // InvoiceStatus.
                var ebillInvoice = new EBillInvoice(((System.DateTime)ResultsTable.GetValue("EBillServiceInvoice_Date")).Ticks)
                {
                    companyId = companyId,
                    identifier = identifier,
                    invoiceID = Convert.ToInt64(ResultsTable.GetValue("EBillServiceInvoice_SalesDocument_ID")),
                    status = (InvoiceStatus)Convert.ToByte(ResultsTable.GetValue("EBillServiceInvoice_Status")),
                    data = (byte[])ResultsTable.GetValue("EBillServiceInvoice_Data")
                };

                return ebillInvoice;
            }
        }

        /// <summary>
        /// Retrieves the last invoiceid for a company and identifier
        /// If not found returns 0.
        /// </summary>
        public long GetInvoiceIDByIdentifier(long companyId, string identifier)
        {
            // Unlike GetInvoice, no match is not an exception: it is traced as an error with event
            // id 1000 and returns 0, so callers must treat 0 as not found. Several matches still
            // throw.
            OblaTec.BW2Browser.Tools.Table ResultsTable = m_Portal.GetTableNoCacheUpdate("SELECT [EBillServiceInvoice_SalesDocument_ID] FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_Identifier] = " + BW2GlobalModule.CDBStr(identifier) + " AND [EBillServiceInvoice_Biller_Company_ID] = " + BW2GlobalModule.CDBStr(companyId));
            if (0 == ResultsTable.RowCount)
            {
                EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Error, 1000, "There are no records with such identifier and companyId");
                return 0;
            }
            else if (ResultsTable.RowCount > 1)
            {
                throw new EBillerException("There are multiple records with such identifier and companyId");
            }

            return Convert.ToInt64(ResultsTable.GetValue("EBillServiceInvoice_SalesDocument_ID"));
        }

        public string GetLastIdentifier(long invoiceID)
        {
            // The subquery finds the latest date for the sales document, and the outer query takes
            // the identifier of the record with that date, restricted to the same document.
            OblaTec.BW2Browser.Tools.Table ResultsTable = m_Portal.GetTableNoCacheUpdate("SELECT [EBillServiceInvoice_Identifier] FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_Date] = (SELECT max([EBillServiceInvoice_Date]) FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_SalesDocument_ID] = " + BW2GlobalModule.CDBStr(invoiceID) + ")AND [EBillServiceInvoice_SalesDocument_ID] = " + BW2GlobalModule.CDBStr(invoiceID));
            if (0 == ResultsTable.RowCount)
            {
                throw new EBillerException("There are no records with such invoiceID");
            }

            return (string)ResultsTable.GetValue("EBillServiceInvoice_Identifier");
        }

        /// <summary>
        /// Inserts a new record dated with the current local time, using a positional VALUES list,
        /// so it depends on the table's column order. The trailing NULLs fill the last columns.
        /// </summary>
        public void SaveInvoice(EBillInvoice invoiceData)
        {
            using (DBScript dbScript = m_Portal.CreateDBScript())
            {
                dbScript.AutomaticCacheUpdate = false;

                // The transaction is opened first and set to commit on Execute, so the insert and
                // the queued server event are committed as one unit.
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();
                // A null payload takes the branch that writes a literal NULL for the sixth column
                // instead of binding a null parameter.
                if (invoiceData.data == null)
                {
                    dbScript.AddSQL("INSERT INTO [terpEBillServiceInvoices] VALUES (@1, @2, @3, @4, @5, NULL, NULL, NULL)",
                            invoiceData.identifier, invoiceData.invoiceID, invoiceData.companyId, DateTime.Now, (byte)invoiceData.status);
                }
                else
                {
                    dbScript.AddSQL("INSERT INTO [terpEBillServiceInvoices] VALUES (@1, @2, @3, @4, @5, @6, NULL, NULL)",
                            invoiceData.identifier, invoiceData.invoiceID, invoiceData.companyId, DateTime.Now, (byte)invoiceData.status, invoiceData.data);
                }
                // Queues an update event for the sales document, with its business object ID and
                // the current user, on the same script before it runs.
                m_Portal.PostServerEvent(dbScript, ServerEventEnum.UpdateEvent, invoiceData.invoiceID, m_Portal.GetItemBOID(invoiceData.invoiceID), OblaTec.BW2Browser.Portal.CurrentInstance.User.ID, long.MaxValue, "", "");

                dbScript.Execute();
            }
        }

        /// <summary>
        /// Rewrites the record found by the old identifier and company, and newData may change the
        /// identifier, document or company itself. An invoiceID of 0 skips the database entirely
        /// and only writes an information trace.
        /// </summary>
        public void UpdateInvoice(long companyId, string identifier, EBillInvoice newData)
        {
            if (0 != newData.invoiceID)
            {
                using (DBScript dbScript = m_Portal.CreateDBScript())
                {
                    dbScript.AutomaticCacheUpdate = false;

                    dbScript.AddBeginTransaction();
                    dbScript.AddCommitAllTransactionsOnExecute();

                    string dateSql;
                    object[] sqlValues;
                    // Read on every call. When the flag is set, an update that carries response
                    // data leaves the stored data column untouched.
                    bool ebillStateMachine = OblaTec.BW2Browser.Portal.CurrentInstance.RegistryEntryBoolean("1a6410e5-e1d7-4ac0-ac7f-eaafedf52be6");

                    // Three shapes are possible. With no response and no data, only the keys and
                    // the status change (four parameters). With no response but with data, the
                    // data is also replaced and the date is reset to now. With a response, the
                    // response data and response date are written, and the data column is also
                    // cleared unless the flag is set.
                    if (newData.responseData == null)
                    {
                        if (newData.data == null)
                        {
                            dateSql = "";
                            sqlValues = new object[] { newData.identifier, newData.invoiceID, newData.companyId, (byte)newData.status };
                        }
                        else
                        {
                            dateSql = ", [EBillServiceInvoice_Data] = @5, [EBillServiceInvoice_Date] = @6";
                            sqlValues = new object[] { newData.identifier, newData.invoiceID, newData.companyId, (byte)newData.status, newData.data, DateTime.Now };
                        }
                        // The @n placeholders bind positionally to sqlValues, so each array must
                        // follow the order of the SET clause.
                        dbScript.AddSQL("UPDATE [terpEBillServiceInvoices] SET [EBillServiceInvoice_Identifier] = @1, [EBillServiceInvoice_SalesDocument_ID] = @2, [EBillServiceInvoice_Biller_Company_ID] = @3, [EBillServiceInvoice_Status] = @4" + dateSql
                            + " WHERE [EBillServiceInvoice_Identifier] = " + BW2GlobalModule.CDBStr(identifier) + " AND [EBillServiceInvoice_Biller_Company_ID] = " + BW2GlobalModule.CDBStr(companyId), sqlValues);
                    }
                    else
                    {
                        if (ebillStateMachine)
                        {
                            dateSql = "";
                        }
                        else
                        {
                            dateSql = ", [EBillServiceInvoice_Data] = NULL";
                        }
                        sqlValues = new object[] { newData.identifier, newData.invoiceID, newData.companyId, (byte)newData.status, newData.responseData, DateTime.Now };
                        dbScript.AddSQL("UPDATE [terpEBillServiceInvoices] SET [EBillServiceInvoice_Identifier] = @1, [EBillServiceInvoice_SalesDocument_ID] = @2, [EBillServiceInvoice_Biller_Company_ID] = @3, [EBillServiceInvoice_Status] = @4, [EBillServiceInvoice_ResponseData] = @5, [EBillServiceInvoice_ResponseDate] = @6" + dateSql
                            + " WHERE [EBillServiceInvoice_Identifier] = " + BW2GlobalModule.CDBStr(identifier) + " AND [EBillServiceInvoice_Biller_Company_ID] = " + BW2GlobalModule.CDBStr(companyId), sqlValues);
                    }
                    m_Portal.PostServerEvent(dbScript, ServerEventEnum.UpdateEvent, newData.invoiceID, m_Portal.GetItemBOID(newData.invoiceID), OblaTec.BW2Browser.Portal.CurrentInstance.User.ID, long.MaxValue, "", "");

                    dbScript.Execute();
                }
            }
            else
            {
                EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "UpdateInvoice with invoiceId=0");
            }
        }
        /// <summary>
        /// Changes only the status byte, on every record that matches the identifier and the
        /// company.
        /// </summary>
        public void UpdateStatus(long companyId, string identifier, InvoiceStatus newStatus)
        {
            using (DBScript dbScript = m_Portal.CreateDBScript())
            {
                dbScript.AutomaticCacheUpdate = false;

                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();

                dbScript.AddSQL("UPDATE [terpEBillServiceInvoices] SET [EBillServiceInvoice_Status] = @1" +
                    " WHERE [EBillServiceInvoice_Identifier] = " + BW2GlobalModule.CDBStr(identifier) + " AND [EBillServiceInvoice_Biller_Company_ID] = " + BW2GlobalModule.CDBStr(companyId), (byte)newStatus);
                // The event item is given as a subquery that selects the sales document by
                // identifier alone, without the company. The business object ID comes from a fixed
                // GUID lookup, not from the item.
                m_Portal.PostServerEvent(dbScript, ServerEventEnum.UpdateEvent, "(SELECT [EBillServiceInvoice_SalesDocument_ID] FROM [terpEBillServiceInvoices] WHERE [EBillServiceInvoice_Identifier]=" + BW2GlobalModule.CDBStr(identifier) + ")", m_Portal.GetItemIDbyGUID("7265CC81-E817-4790-A3EB-3A7A048498CE").ToString(), OblaTec.BW2Browser.Portal.CurrentInstance.User.ID, long.MaxValue, "", "");

                dbScript.Execute();
            }
        }

        /// <summary>
        /// For each requested sales document, returns the status of its record with the highest
        /// EBillServiceInvoice_ID. That maximum is taken across all companies before the company
        /// filter, so a document whose highest-ID record belongs to another company is left out.
        /// Documents without any record are simply absent from the dictionary.
        /// </summary>
        public Dictionary<long, InvoiceStatus> GetLastInvoiceStatuses(long companyId, long[] invoiceIds)
        {
            OblaTec.BW2Browser.Tools.Table ResultsTable = m_Portal.GetTableNoCacheUpdate("select E.EBillServiceInvoice_SalesDocument_ID, EBillServiceInvoice_Status" +
                " FROM terpEBillServiceInvoices E" +
                " INNER JOIN (" +
                        " SELECT EBillServiceInvoice_SalesDocument_ID, MAX(EBillServiceInvoice_ID) AS EBillServiceInvoice_ID" +
                        " FROM terpEBillServiceInvoices GROUP BY EBillServiceInvoice_SalesDocument_ID" +
                " ) viewEBillServiceInvoices ON viewEBillServiceInvoices.EBillServiceInvoice_ID = E.EBillServiceInvoice_ID" +
                " WHERE E.EBillServiceInvoice_SalesDocument_ID in (" + String.Join(", ", invoiceIds) + ")"
                + " AND [EBillServiceInvoice_Biller_Company_ID] = " + BW2GlobalModule.CDBStr(companyId));
            {
                var results = new Dictionary<long, InvoiceStatus>(ResultsTable.RowCount);
                for (var i = 0; i < ResultsTable.RowCount; i++)
                {
                    var salesDocId = Convert.ToInt64(ResultsTable.GetValue(i, "EBillServiceInvoice_SalesDocument_ID"));
                    var eBillServiceInvoiceStatus = (InvoiceStatus)Convert.ToByte(ResultsTable.GetValue(i, "EBillServiceInvoice_Status"));
                    // Add throws on a duplicate key, but the join yields one row per document
                    // because each document has one maximum ID.
                    results.Add(salesDocId, eBillServiceInvoiceStatus);
                }

                return results;
            }
        }


        /// <summary>
        /// Always reports the invoice as locked.
        /// </summary>
        public bool IsInvoiceLocked(long invoiceId)
        {
            return true;
        }

        /// <summary>
        /// Lock the service for a particular invoice
        /// </summary>
        public bool LockService(long ServiceLockId)
        {
            // Any exception from Execute is turned into false, so a lock that cannot be taken is
            // reported to the caller rather than thrown.
            using (DBScript dbscript = m_Portal.CreateDBScript())
            {
                dbscript.AddLockItem(ServiceLockId, m_Portal.GetItemBOID(ServiceLockId));

                try
                {
                    dbscript.Execute();
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Release the EBillPrime lock on an invoice
        /// </summary>
        public void UnLockService(long ServiceLockId)
        {
            using (DBScript dbscript = m_Portal.CreateDBScript())
            {
                // Unlike LockService, failures here propagate to the caller.
                dbscript.AddUnlockItem(ServiceLockId, m_Portal.GetItemBOID(ServiceLockId));
                dbscript.Execute();
            }
        }
    }

}
