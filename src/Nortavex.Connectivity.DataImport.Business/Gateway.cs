/*
 * Imports business items from an XML document into the portal database: a header element names the
 * fields by position, and each item element supplies values in those same positions. Import parses
 * the header and checks that the key, required and prohibited fields fit the chosen ImportOption.
 * It then initializes the key resolver and walks the item elements, matching each one against
 * existing items to create, update or skip it. Changes are written into DBScript transactions that
 * run per batch or once at the end. Derived gateways hook in through virtual methods and a pending
 * GatewayObject; progress, errors and per-item outcomes go out through events.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using System.Diagnostics;
using System.Linq;
using System.Text;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class Gateway : IGateway
    {
        /// <summary>
        /// Shared by every gateway instance; TraceGatewayConfiguration writes the option and
        /// resolver setup here before each import.
        /// </summary>
        public static TraceSource ts = new TraceSource("Connectivity.Import");

        /// <summary>
        /// Container that derived gateways can fill while walking items and store in
        /// m_CurrentObject. ImportGatewayObject then hands it to the virtual per-object overload
        /// after the item loop. Lines holds child objects and Properties keeps values in insertion
        /// order.
        /// </summary>
        protected abstract class GatewayObject
        {
            protected string m_Key;
            public string Key
            {
                get
                {
                    return m_Key;
                }
            }
            public List<GatewayObject> Lines
            {
                get
                {
                    return m_Lines;
                }
            }
            public Hashtable Properties
            {
                get
                {
                    return m_Properties;
                }
            }

            protected Hashtable m_Properties = new OrderedHashtable();
            protected List<GatewayObject> m_Lines = new List<GatewayObject>();
        }

        /// <summary>
        /// Hashtable that also records keys in a list, so GetEnumerator yields entries in the order
        /// they were added rather than hash order.
        /// </summary>
        private class OrderedHashtable : Hashtable
        {
            /// <summary>
            /// Holds each key at most once: a duplicate Add throws in base.Add before the key
            /// reaches this list.
            /// </summary>
            private List<object> m_Keys = new List<object>();

            public override void Add(object key, object value)
            {
                base.Add(key, value);

                // Appended only after base.Add succeeds, so a rejected key never enters the order
                // list.
                m_Keys.Add(key);
            }

            public override void Clear()
            {
                base.Clear();

                m_Keys.Clear();
            }

            public override void Remove(object key)
            {
                base.Remove(key);

                // Removes the key's single list entry, keeping the list in step with the table.
                m_Keys.Remove(key);
            }

            public override IDictionaryEnumerator GetEnumerator()
            {
                // The enumerator gets this instance's key list itself, so keys added or removed
                // during enumeration are seen by it.
                return new OrderedHashtableEnumerator(m_Keys, this);
            }
        }

        /// <summary>
        /// Walks a key list by index and reads each value live from the hashtable, so values
        /// replaced after enumeration starts are returned as they are at read time.
        /// </summary>
        private class OrderedHashtableEnumerator : IDictionaryEnumerator
        {
            private int m_Index;
            private List<object> m_Keys;
            private readonly Hashtable m_Hashtable;

            public OrderedHashtableEnumerator(List<object> keys, Hashtable hashtable)
            {
                // Starts before the first key, so MoveNext must be called once before Entry, Key
                // or Value are read; reading earlier indexes the list at -1 and throws.
                m_Index = -1;
                m_Keys = keys;
                m_Hashtable = hashtable;
            }

            public DictionaryEntry Entry
            {
                get
                {
                    return new DictionaryEntry(m_Keys[m_Index], m_Hashtable[m_Keys[m_Index]]);
                }
            }

            public object Key
            {
                get
                {
                    return m_Keys[m_Index];
                }
            }

            public object Value
            {
                get
                {
                    return m_Hashtable[m_Keys[m_Index]];
                }
            }

            #region IEnumerator Members
            public object Current
            {
                get
                {
                    return Entry;
                }
            }

            public bool MoveNext()
            {
                // Advances first and then compares; with three keys, calls return true for indexes
                // 0, 1 and 2 and false when the index reaches 3.
                return (++m_Index < m_Keys.Count);
            }

            public void Reset()
            {
                m_Index = -1;
            }
            #endregion
        }


        /// <summary>
        /// m_BOGUID is read when checking required fields and when creating items, but it is not
        /// assigned in this class.
        /// </summary>
        public Gateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
        {
            m_Name = config.GatewayName;
            m_Portal = p;
            m_GatewayResolver = resolver;

            ActivationAfterImport = config.ActivationAfterImport;
            // Goes through the BatchSize setter, so a configured value of zero or less makes the
            // constructor throw ArgumentOutOfRangeException.
            BatchSize = config.BatchSize;
            CancelOnError = config.CancelOnError;
            SingleTransaction = config.SingleTransaction;
            ImportOption = config.Option;

            XElement skip = config.GatewayElement.Element("SkipRequiredFieldCheck");
            if (skip != null)
            {
                // Convert.ToBoolean accepts only "true" or "false" text, ignoring case; any other
                // element content throws FormatException here.
                m_SkipRequiredFieldCheck = Convert.ToBoolean(skip.Value);
            }
            else
            {
                m_SkipRequiredFieldCheck = false;
            }
            m_ItemResolver = itemResolver;
        }

        /// <summary>
        /// Check if fields transferred in XML have all required fields to create an object
        /// </summary>
        protected virtual void CheckFields()
        {
            // Runs before the prohibited-field check so that a missing item resolver or key field
            // is reported first, even when the required-field check is skipped.
            CheckUpdateFields();

            if (m_ProhibitedFields != null)
            {
                foreach (string prohibitedField in m_ProhibitedFields)
                {
                    // Field names come from header attribute values in m_Fields, so a prohibited
                    // property is rejected as soon as any header column names it.
                    if (m_Fields.ContainsValue(prohibitedField))
                    {
                        throw new ArgumentException(
                            $"Propery [{prohibitedField}] cannot be directly modified by the import. It should retain values assigned by the business logic.");
                    }
                }
            }

            // Skip required fields check 
            if (m_SkipRequiredFieldCheck)
            {
                return;
            }

            var missedFields = new StringBuilder();

            // Both checks append to the same builder, so one exception lists every missing field,
            // one per line, instead of stopping at the first.
            CheckPropertyRequiredFields(m_BOGUID, missedFields);
            CheckSpecialRequiredFields(missedFields);

            if (missedFields.Length > 0)
            {
                throw new Exception(
                    $"Import impossible. Follow fields are missed:\n{missedFields.ToString()}");
            }
        }

        protected virtual void CheckUpdateFields()
        {
            // CreateAlways never looks up existing items, so it needs neither a resolver nor key
            // columns.
            if (ImportOption == ImportOption.CreateAlways)
            {
                return;
            }

            if (m_ItemResolver == null)
            {
                throw new InvalidOperationException($"Import option [{ImportOption}] requires a valid item resolver in" +
                                                    $" order to find existing items. Use option [{ImportOption.CreateAlways}] if the rules for identifying" +
                                                    " existing items are not defined.");
            }

            // Every key field must be a header column, because GetItemKeys reads key values from
            // each item by field name and ResolveID matches items on them.
            foreach (var keyField in m_ItemResolver.KeyFields)
            {
                if (!m_Fields.ContainsValue(keyField))
                {
                    throw new InvalidOperationException("Key field [" + keyField +
                                                        "] is not present in the data. It is not possible to check, if the imported item already exist");
                }
            }
        }

        protected virtual void CheckPropertyRequiredFields(string BOGUID, StringBuilder missedFields)
        {

            // This option only updates items that already exist, so properties required on
            // creation are never checked.
            if (ImportOption == ImportOption.OverrideOnlyExistingData)
            {
                return;
            }

            BusinessObjectInfo boInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos[BOGUID];
            //check required properties
            for (int i = 0; i < boInfo.PropertyInfos.Count; i++)
            {
                PropertyInfo propInfo = boInfo.PropertyInfos[i];

                // A property counts only when it requires a value, is not in m_IgnoredFields and
                // is not managed; the header then has to supply it unless a default exists.
                if (propInfo.RequiresValue && !CancelCheckProperty(propInfo.Name) && !propInfo.IsManaged)
                {
                    if (string.IsNullOrEmpty(propInfo.DefaultValue))
                    {
                        // A default can also come from the tbw2DefaultValues table for the
                        // property's BrowseGUID; single quotes in the GUID are doubled so the
                        // value stays inside the SQL string literal. Only when no such row exists
                        // does the header have to contain the property.
                        if (string.IsNullOrEmpty(propInfo.BrowseGUID) ||
                            Convert.ToInt64(
                                m_Portal.GetSQLValue(
                                    "SELECT COUNT(*) FROM tbw2DefaultValues WHERE DefaultValue_BusinessObject_Guid='" +
                                    propInfo.BrowseGUID.Replace("'", "''") + "'")) <= 0)
                        {
                            if (!m_Fields.ContainsValue(propInfo.Name))
                            {
                                missedFields.AppendLine(propInfo.Name);
                            }
                        }
                    }
                }
            }
        }

        protected virtual void CheckSpecialRequiredFields(StringBuilder missedFields)
        {
            // An empty list means the derived gateway adds no extra required fields beyond the
            // property metadata.
            if (m_RequiredFields.Count == 0)
            {
                return;
            }
            foreach (var requiredField in m_RequiredFields)
            {
                if (!m_Fields.ContainsValue(requiredField))
                {
                    missedFields.AppendLine(requiredField);
                }
            }
        }

        /// <summary>
        /// Lets m_IgnoredFields exempt a property from the required-field check by exact name
        /// match.
        /// </summary>
        private bool CancelCheckProperty(string name)
        {
            if (m_IgnoredFields.Count != 0)
            {
                if (m_IgnoredFields.Contains(name))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Detaches every item element taken so far from its parent in the XML document, then
        /// empties the list so a later call does not remove them again.
        /// </summary>
        protected void RemoveParsedElements()
        {
            foreach (var removeElement in m_RemoveList)
            {
                removeElement.Remove();
            }
            m_RemoveList.Clear();
        }

        /// <summary>
        /// Method parse Header. If we catch incorrect data then we raise Exception.
        /// </summary>
        public virtual void Import(XDocument XMLData)
        {
            // A gateway canceled before it starts returns without raising any event or touching
            // the document.
            if (Canceled)
            {
                return;
            }

            TraceGatewayConfiguration();

            m_XMLData = XMLData;

            double progress = 0.0;
            _OnProgress(progress, "Prepare to import items");
            _OnAction(this, $"Import of Business Items for {m_Name} starts");

            // Expects the header element directly under the root; when it is absent, ParseHeader
            // receives null and throws ArgumentException.
            ParseHeader(XMLData.Root.Element("header"));

            // Check header
            CheckFields();

            // Skipped for CreateAlways, which is the only option CheckUpdateFields lets through
            // without a resolver.
            if (ImportOption != ImportOption.CreateAlways)
            {
                m_ItemResolver.Initialize();
            }

            // Whole-file steps are done by now: fields are parsed and checked, and the resolver is
            // initialized.
            ImportItems(XMLData);

            if (Canceled)
            {
                _OnAction(this, "Import is canceled");
                // Thrown after ImportItems returns, so items already written into an executed
                // script stay imported.
                throw new DataImportCancelledException("Import has been cancelled");
            }
            _OnAction(this,
                $"Import of Business Items for {m_Name} complete");
        }

        private void TraceGatewayConfiguration()
        {
            // Resolver XML is read through null-conditionals, so a gateway without an item or
            // reference resolver traces empty sections instead of failing.
            String trace = $"[{GetType().Name}]: ImportOption [{ImportOption}], CancelOnError [{CancelOnError}]," +
                           $" BatchSize [{BatchSize}], SingleTransaction [{SingleTransaction}]\r\n" +
                           $"Item Resolver:\r\n{m_ItemResolver?.ConfigurationXml?.ToString()}" +
                           $"\r\nReference Resolvers:\r\n{m_GatewayResolver?.ConfigurationXml?.ToString()}";
            ts.Information0(trace);
        }

        protected virtual void ImportItems(XDocument XMLData)
        {
            // Items are found at any depth below the root, not only as direct children; this count
            // is the denominator for the progress percentage.
            int totalToProcess = XMLData.Root.Descendants("item").Count();
            int createdItems = 0;
            // Value of createdItems when the last batch script was executed; the gap between the
            // two decides when the next batch runs.
            int lastChunk = 0;

            int processedItems = 0;
            DBScript currentScript = null;

            try
            {
                foreach (var item in XMLData.Root.Descendants("item"))
                {
                    if (Canceled)
                    {
                        // Every element taken so far, imported or failed, is detached from the
                        // document. The code after the loop still imports the pending
                        // GatewayObject and runs the current script.
                        RemoveParsedElements();
                        break;
                    }

                    if (currentScript == null)
                    {
                        // A new script is opened lazily for the first item and again after each
                        // executed batch.
                        currentScript = CreateGatewayDBScript();
                    }

                    try
                    {
                        // Recorded before parsing, so an item that fails is also detached if the
                        // import is later canceled.
                        m_RemoveList.Add(item);

                        ParseItem(item);
                        processedItems++;

                        ImportElementItem(currentScript, ref createdItems);
                        // Truncated, not rounded: 3 of 7 items gives 42.857 and reports 42. The
                        // loop body never runs when the total is zero, so there is no division by
                        // zero.
                        double progress = Math.Truncate((double)processedItems / totalToProcess * 100);
                        _OnProgress(progress,
                            $"Parsing simple items: {processedItems}/{totalToProcess}. Imported objects: {createdItems}");

                        // If we use multiple transactions
                        if (!SingleTransaction && ((createdItems - lastChunk) == BatchSize))
                        {
                            currentScript.Execute();
                            // Disposed and cleared here so the next item opens a fresh script with
                            // its own transaction.
                            currentScript.Dispose();
                            currentScript = null;
                            lastChunk = createdItems;
                        }
                    }
                    catch (Exception ex)
                    {
                        // With CancelOnError set, the exception leaves the loop; the finally below
                        // disposes the open script without executing it, so items in the current
                        // batch are not written.
                        if (CancelOnError)
                        {
                            throw;
                        }

                        _OnError(this, ex.Message);

                        // m_Items still holds the failing item's values, or the partial result
                        // when ParseItem itself threw, so the key values identify the item in the
                        // OnMissItem event.
                        string[] itemKeys = GetItemKeys(m_Items);
                        var e = new ItemImportEventArgs(ex.Message, itemKeys);

                        _OnMissItem(m_Items, e);
                    }
                }

                // A script is needed for the pending GatewayObject even when the last batch has
                // just been executed.
                if (currentScript == null)
                {
                    currentScript = CreateGatewayDBScript();
                }
                ImportGatewayObject(currentScript, ref createdItems);

                // if has elements and something wasn't added to database
                if (currentScript != null && createdItems > 0)
                {
                    currentScript.Execute();
                }
            }
            finally
            {
                // Disposes whatever script is still open on every exit path, including exceptions
                // and canceled runs.
                if (currentScript != null)
                {
                    currentScript.Dispose();
                    currentScript = null;
                }
            }
        }

        protected DBScript CreateGatewayDBScript()
        {
            // Each gateway script opens a transaction, commits all transactions when executed and
            // suppresses server events while the items are saved.
            var result = m_Portal.CreateDBScript();
            result.AddBeginTransaction();
            result.AddCommitAllTransactionsOnExecute();
            result.SuppressServerEvents = true;
            return result;
        }

        protected virtual void ParseHeader(XElement header)
        {
            // Cleared so that a gateway reused for another document does not keep the previous
            // header's columns.
            m_Fields.Clear();
            int index = 0;
            if (header == null)
            {
                throw new ArgumentException("Gateway received data in unexpected format. Cannot retrieve field information.");
            }
            foreach (var f in header.Attributes())
            {
                // Whitespace-only names are rejected too, because the trimmed value is compared
                // with the empty string.
                if (f.Value.Trim() != "")
                {
                    // Columns are keyed by position: header attributes with values "Name" and
                    // "Code" become 0 to Name and 1 to Code. The attribute names themselves are
                    // not used.
                    m_Fields.Add(index++, f.Value);
                }
                else
                {
                    throw new ArgumentException("One of the field's name is empty");
                }
            }
        }

        protected void ParseItem(XElement item)
        {
            // m_Items is reused for each item, so it only ever holds the values of the item being
            // processed.
            m_Items.Clear();

            int index = 0;
            foreach (var a in item.Attributes())
            {
                // Values are matched to header columns by attribute position, not attribute name:
                // with header 0 to Name and 1 to Code, an item with values "Foo" and "42" yields
                // Name to Foo and Code to 42. An item with more attributes than the header throws
                // KeyNotFoundException, and a duplicate column name throws on the second Add.
                m_Items.Add(m_Fields[index++], a.Value);
            }
        }

        /// <summary>
        /// Scans the cached IDs of one business object in cache order. It compares each item's text
        /// in the given format with the search string, ignoring case, and returns the first match
        /// or 0 when nothing matches.
        /// </summary>
        protected long FindIDInner(long BOID, string find, string format)
        {
            foreach (long i in m_Portal.Cache.GetCachedIDs(BOID))
            {
                if (string.Compare(find, m_Portal.Cache.GetItemText(i, format), true) == 0)
                {
                    return i;
                }
            }
            return 0;
        }

        /// <summary>
        /// Resolves a GUID to an item ID by text. For a business object group it searches each
        /// member business object in the order of its comma-separated MembersID until one matches.
        /// For a single business object it searches that object only, and 0 means not found.
        /// </summary>
        protected long FindID(string GUID, string find, string format)
        {
            //find in cache
            if (m_Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(GUID))
            {
                // BOG
                string members = m_Portal.ConfigurationInfo.BusinessObjectGroupInfos[GUID].MembersID;

                if (members == "")
                {
                    return 0;
                }
                // Each member entry must be a numeric business object ID; Convert.ToInt64 throws
                // FormatException otherwise.
                string[] sMembers = members.Split(',');
                foreach (string s in sMembers)
                {
                    long ret = FindIDInner(System.Convert.ToInt64(s), find, format);
                    if (ret != 0)
                    {
                        return ret;
                    }
                }

            }
            else
            {
                // BO
                return FindIDInner(m_Portal.GetItemIDbyGUID(GUID), find, format);
            }
            return 0;
        }

        protected ItemUniqueId FindExistingItemID(Hashtable items)
        {
            string[] itemKeys = GetItemKeys(items);
            // The resolver receives the key values in the order of its KeyFields, read from the
            // given item values.
            return m_ItemResolver.ResolveID(itemKeys);
        }

        protected string[] GetItemKeys(Hashtable items)
        {
            if (m_ItemResolver == null)
            {
                // Without a resolver there are no key fields, so error events for CreateAlways
                // imports carry an empty key array.
                return new string[0];
            }

            // A key field missing from the values yields a null entry at its position instead of
            // an exception, because the Hashtable indexer returns null for an absent key.
            return (from string keyField in m_ItemResolver.KeyFields
                    select (string)items[keyField]).ToArray();
        }

        protected virtual bool GetBusinessItem(ref BusinessItem bItem)
        {
            return GetBusinessItem(ref bItem, m_Items);
        }

        protected virtual bool GetBusinessItem(ref BusinessItem bItem, Hashtable items)
        {
            long itemID = 0;

            if (ImportOption != ImportOption.CreateAlways)
            {
                // A null result means no match, and the item is treated as new. An ID of 0 means
                // the keys were registered by IsBusinessItemNew earlier in this run, so the second
                // occurrence of the same keys in a file is rejected.
                ItemUniqueId existingItemID = FindExistingItemID(items);
                if (existingItemID != null)
                {
                    if (existingItemID.Id != 0)
                    {
                        itemID = existingItemID.Id;
                    }
                    else
                    {
                        throw new InvalidOperationException("An item with this set of keys has already been created during the same import process. Creating multiple items with the same keys is not allowed");
                    }

                    // The ID is taken first, but a match the resolver reports as Changed is still
                    // rejected, which stops the same existing item from being updated twice in one
                    // run.
                    if (existingItemID.Changed)
                    {
                        throw new InvalidOperationException("An item with this set of keys has already been imported during the same import process. Importing multiple items with the same keys is not allowed");
                    }
                }
            }

            bItem = null;
            return IsBusinessItemNew(ref bItem, items, itemID);
        }

        /// <summary>
        /// Returns true only when a new item was created; bItem stays null when an existing item is
        /// skipped under IgnoreExistingData or an unknown item is skipped under
        /// OverrideOnlyExistingData, and the caller reports it as ignored.
        /// </summary>
        protected bool IsBusinessItemNew(ref BusinessItem bItem, Hashtable items, long id)
        {
            if (id == 0)
            {
                if (ImportOption != ImportOption.OverrideOnlyExistingData)
                {
                    // A new item is created for m_BOGUID under CreateAlways, IgnoreExistingData
                    // and OverrideExistingData; under OverrideOnlyExistingData, unknown keys fall
                    // through and return null.
                    bItem = m_Portal.CreateItem(m_BOGUID, false);

                    if (ImportOption != ImportOption.CreateAlways)
                    {
                        string[] itemKeys = GetItemKeys(items);
                        // Registered with ID 0 so that a later item with the same keys resolves to
                        // ID 0, which GetBusinessItem rejects as a duplicate within the run.
                        m_ItemResolver.RegisterItem(0, itemKeys);
                    }
                    return true;
                }
            }
            else if ((ImportOption == ImportOption.OverrideExistingData) || (ImportOption == ImportOption.OverrideOnlyExistingData))
            {
                // Only the two override options open an existing item for writing; it still
                // returns false because the item is not new.
                bItem = m_Portal.OpenItem(id, BusinessItem.OpenStyle.OpenForWrite, null);
                return false;
            }

            return false;
        }

        protected void ResolveValueByID(BusinessItem bItem, PropertyInfo prop, string value)
        {
            m_GatewayResolver.ResolveID(bItem, prop, value);
        }

        protected virtual void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
        {
            // BeforeSetProperty can set cancel to skip the assignment; AfterSetProperty runs in
            // both cases.
            bool cancel = false;
            BeforeSetProperty(bItem, prop, value, ref cancel);

            if (!cancel)
            {
                switch (prop.DataType)
                {
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean:
                        // Integers are tried first: "0" gives false and any other integer, such as
                        // "2", gives true. Then "true" or "false" in any case; empty text gives
                        // false and anything else throws.
                        if (int.TryParse(value, out int parseResult))
                        {
                            bItem.Properties[prop.Name].ManagedValue = Convert.ToBoolean(parseResult);
                        }
                        else if (bool.TryParse(value, out bool booleanParseResult))
                        {
                            bItem.Properties[prop.Name].ManagedValue = booleanParseResult;
                        }
                        else if (string.IsNullOrEmpty(value))
                        {
                            bItem.Properties[prop.Name].ManagedValue = false;
                        }
                        else
                        {
                            throw new ArgumentException(
                                $"Unable to assign value [{value}] to property [{prop.Name}]. The value cannot be converted to type boolean.");
                        }
                    break;
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tDate:
                        // Empty text and "0" leave the date property unchanged instead of clearing
                        // it.
                        if (value != "" && value != "0")                            
                        {
                            if (int.TryParse(value, out parseResult))
                            {
                                // A plain integer is taken as DateTime ticks, so "5" becomes five
                                // ticks after midnight of 1 January 0001, not a year or a day
                                // count.
                                bItem.Properties[prop.Name].ManagedValue = new DateTime(parseResult);
                            }
                            else
                            {
                                // The three exact formats use the invariant culture and are tried
                                // one after another, each overwriting the value on success.
                                if (DateTime.TryParseExact(value, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime dateTimeResult))
                                {
                                    bItem.Properties[prop.Name].ManagedValue = dateTimeResult;
                                }
                                if (DateTime.TryParseExact(value, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dateTimeResult))
                                {
                                    bItem.Properties[prop.Name].ManagedValue = dateTimeResult;
                                }
                                // Whether this last exact format matches decides the outcome: if
                                // it does not, the value is parsed with the current culture, and
                                // if that fails too, the method throws.
                                if (DateTime.TryParseExact(value, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dateTimeResult))
                                {
                                    bItem.Properties[prop.Name].ManagedValue = dateTimeResult;
                                }
                                else if (DateTime.TryParse(value, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, out dateTimeResult))
                                {
                                    bItem.Properties[prop.Name].ManagedValue = dateTimeResult;
                                }
                                else
                                {
                                    throw new ArgumentException(
                                        $"Unable to assign value [{value}] to property [{prop.Name}]. The value cannot be converted to type datetime.");
                                }
                            }
                        }
                    break;
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tID:
                        if (value != "")
                        {
                            // Reference values go to the reference resolver, which sets the
                            // property on the item; empty text leaves the property untouched.
                            ResolveValueByID(bItem, prop, value);
                        }
                    break;
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal:
                        if (value.Trim() != "")
                        {
                            // Parsing uses the current culture, so "1,5" reads as one and a half
                            // under a comma-decimal culture but not under the invariant culture.
                            if (decimal.TryParse(value, out decimal doubleParseResult))
                            {
                                bItem.Properties[prop.Name].Value = doubleParseResult;
                            }
                            else
                            {
                                throw new ArgumentException(
                                    $"Unable to assign value [{value}] to property [{prop.Name}]. The value cannot be converted to type decimal with the current culture settings.");
                            }
                        }
                        else
                        {
                            // Blank or whitespace-only text sets the property to zero through
                            // Value rather than ManagedValue.
                            bItem.Properties[prop.Name].Value=0.0;
                        }
                    break;
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger:
                        if (value.Trim() != "")
                        {
                            if (long.TryParse(value, out long integerParseResult))
                            {
                                bItem.Properties[prop.Name].ManagedValue = integerParseResult;
                            }
                            else
                            {
                                throw new ArgumentException(
                                    $"Unable to assign value [{value}] to property [{prop.Name}]. The value cannot be converted to type int64 with the current culture settings.");
                            }
                        }
                        else
                        {
                            // Blank text sets zero; non-blank text must parse as a 64-bit integer
                            // or the method throws.
                            bItem.Properties[prop.Name].ManagedValue=0L;
                        }
                    break;
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID:
                        if (value != "" && value != "0")
                        {
                            try
                            {
                                // Constructing a Guid only checks the format; the original text,
                                // not a normalized Guid, is what gets stored.
                                var guidTest = new System.Guid(value);
                                bItem.Properties[prop.Name].ManagedValue = value;
                            }
                            catch
                            {
                                throw new ArgumentException(
                                    $"Unable to assign value [{value}] to property [{prop.Name}]. The value cannot be converted to guid.");
                            }
                        }
                    break;
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tString:
                        // Strings are stored unchanged, including empty text.
                        bItem.Properties[prop.Name].ManagedValue = value;
                    break;
                    // Any other property data type stops the item with an exception instead of
                    // silently skipping the column.
                    default:
                        throw new ArgumentException(
                            $"Unable to assign value [{value}] to property [{prop.Name}]. Propery type [{prop.DataType}] is not supported.");
                }
            }

            AfterSetProperty(bItem, prop);
        }

        protected virtual void ImportBusinessItem(Hashtable items, DBScript dbs)
        {
            BusinessItem bitem = null;

            try
            {
                // When no item comes back, the item is skipped: either an existing item under
                // IgnoreExistingData or an unknown item under OverrideOnlyExistingData.
                bool isNew = GetBusinessItem(ref bitem, items);
                if (bitem != null)
                {
                    ImportItem(bitem, items, dbs);
                    // The item is saved into the script by ImportItem and then closed into the
                    // same script, so nothing reaches the database until that script is executed.
                    bitem.CloseToDBScript(dbs);

                    if (isNew)
                    {
                        _OnCreateItem(bitem, null);
                    }
                    else
                    {
                        _OnUpdateItem(bitem, null);
                    }
                }
                else
                {
                    // Ignored items are reported with the value hashtable as sender, not a
                    // business item.
                    _OnIgnoreItem(items, null);
                }
            }
            finally
            {
                if (bitem != null)
                {
                    // Runs on every exit path; after an exception the item may still be open, and
                    // it is closed here without being written to the script.
                    if (!bitem.IsClosed)
                    {
                        bitem.Close();
                    }
                }
            }
        }

        protected virtual void SetAdditionalProperties(BusinessItem bitem)
        {
        }

        protected virtual void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // Column values are applied first, then the SetAdditionalProperties hook, so the hook
            // can override imported values before the item is saved into the script.
            ImportItemValues(bItem, values);
            SetAdditionalProperties(bItem);
            bItem.SaveToDBScript(dbs, false);
        }

        protected void ImportItemValues(BusinessItem bItem, Hashtable values)
        {
            foreach (DictionaryEntry e in values)
            {
                // Header columns that do not name a property of the item's business object are
                // skipped without error.
                if (bItem.Properties.Exists(e.Key.ToString()))
                {
                    // if exists in class
                    PropertyInfo prop = bItem.BusinessObject.PropertyInfos[e.Key.ToString()];

                    SetProperty(bItem, prop, e.Value.ToString());
                }
            }
        }

        protected string GetValue(string fieldName)
        {
            return GetValue(fieldName, m_Items);
        }

        protected string GetValue(string fieldName, Hashtable items)
        {
            // A missing field yields an empty string, so callers cannot tell a missing column from
            // an empty value.
            var result = "";
            if (items.ContainsKey(fieldName))
            {
                result = items[fieldName].ToString();
            }
            return result;
        }

        protected virtual void BeforeSetProperty(BusinessItem bItem, PropertyInfo prop, string value, ref bool cancel)
        {
        }
        protected virtual void AfterSetProperty(BusinessItem bItem, PropertyInfo prop)
        {
        }

        protected void ImportGatewayObject(DBScript dbs, ref int importedCount)
        {
            if (m_CurrentObject != null)
            {
                // The gateway object is built in its own sub-script with automatic cache updates
                // and server events turned off. Only after that succeeds is it appended to the
                // caller's script.
                DBScript d = m_Portal.CreateDBScript();
                d.AutomaticCacheUpdate = false;
                d.SuppressServerEvents = true;
                try
                {
                    ImportGatewayObject(m_CurrentObject, d);
                    dbs.AddScript(d);
                    // A gateway object counts as one imported unit, so it alone is enough to make
                    // ImportItems execute the final script.
                    importedCount++;
                }
                catch (Exception e)
                {
                    if (CancelOnError)
                    {
                        throw;
                    }

                    _OnError(this, e.Message);
                    // The key values come from m_Items, which at this point still holds the last
                    // item parsed in the loop.
                    string[] itemKeys = GetItemKeys(m_Items);
                    var evntArg = new ItemImportEventArgs(e.Message, itemKeys);
                    _OnMissItem(m_Items, evntArg);
                }
                finally
                {
                    // Cleared on success and on failure alike, so a failed object is not retried
                    // by a later call.
                    m_CurrentObject = null;
                    d = null;
                }
            }
        }

        protected virtual void ImportGatewayObject(GatewayObject gwObject, DBScript dbs)
        {
        }

        protected virtual void ImportElementItem(DBScript dbs, ref int importedCount)
        {
            ImportBusinessItem(m_Items, dbs);
            // Counts every item that finishes without an exception, including skipped ones; this
            // is the count that batching and the final execute rely on.
            importedCount++;
        }

        protected string TryGetValue(Hashtable values, string key)
        {
            if (values.ContainsKey(key))
            {
                // Returns null both for a missing key and for a value that is not a string.
                return values[key] as string;
            }
            return null;
        }

        protected bool GetBooleanValueOrDefault(DataImportConfig config, string elementName, bool defaultValue)
        {
            XElement overwriteConfig = config.GatewayElement.Element(elementName);
            // A missing element gives the default; a present one must hold "true" or "false", or
            // Convert.ToBoolean throws FormatException.
            return overwriteConfig != null ? Convert.ToBoolean(overwriteConfig.Value) : defaultValue;
        }

        protected void AssignIdentifiersToDBScript(BusinessItem bItem, string codes, bool overwrite, IdentifierAssignmentHelper helper, DBScript dbs)
        {
            if (!string.IsNullOrEmpty(codes))
            {
                var itemId = new ItemUniqueId(bItem.ID, bItem.BusinessObject.ID, bItem.GUID);
                // Codes may be separated by commas or semicolons, so "A,B;C" gives three codes;
                // "A,,B" keeps an empty code between them.
                string[] cArray = codes.Split(',', ';');
                // Overwrite hands the codes to the helper's overwrite method, otherwise to its
                // create method; both add to the given script rather than writing directly.
                if (overwrite)
                {
                    helper.OverwriteAssignmentsToDBScript(itemId, cArray, dbs);
                }
                else
                {
                    helper.CreateAssignmentsToDBScript(itemId, cArray, dbs);
                }
            }
        }


        #region Events
        public event ImportEventHandler OnError;
        /// <summary>
        /// Each raiser checks for subscribers first, so a gateway with no handlers attached runs
        /// without events.
        /// </summary>
        protected void _OnAction(object sender, string msg)
        {
            if (OnAction != null)
            {
                OnAction(sender, msg);
            }
        }
        protected void _OnError(object sender, string msg)
        {
            if (OnError != null)
            {
                OnError(sender, msg);
            }
        }
        public event ImportEventHandler OnAction;
        public event ImportProgressEventHandler OnProgress;
        protected void _OnProgress(double progress, string msg)
        {
            if (OnProgress != null)
            {
                OnProgress(progress, msg);
            }
        }

        public event ItemProcessedEventHandler OnCreateItem;
        protected void _OnCreateItem(object sender, ItemImportEventArgs e)
        {
            if (OnCreateItem != null)
            {
                OnCreateItem(sender, e);
            }
        }
        public event ItemProcessedEventHandler OnUpdateItem;
        protected void _OnUpdateItem(object sender, ItemImportEventArgs e)
        {
            if (OnUpdateItem != null)
            {
                OnUpdateItem(sender, e);
            }
        }
        public event ItemProcessedEventHandler OnIgnoreItem;
        protected void _OnIgnoreItem(object sender, ItemImportEventArgs e)
        {
            if (OnIgnoreItem != null)
            {
                OnIgnoreItem(sender, e);
            }
        }
        public event ItemProcessedEventHandler OnMissItem;
        protected void _OnMissItem(object sender, ItemImportEventArgs e)
        {
            if (OnMissItem != null)
            {
                OnMissItem(sender, e);
            }
        }

        #endregion

        public virtual XElement ConfigurationXml
        {
            get
            {
                // The class is written as the full type name plus the assembly name, followed by
                // the item and reference resolver settings when present.
                var classTypeName = this.GetType().FullName + ", " + this.GetType().Assembly.GetName().Name;
                XElement gatewayElement = new XElement("Gateway",
                    new XAttribute("name", m_Name),
                    new XAttribute("class", classTypeName));

                if (m_ItemResolver != null)
                {
                    gatewayElement.Add(m_ItemResolver.ConfigurationXml);
                }
                if (m_GatewayResolver != null)
                {
                    gatewayElement.Add(m_GatewayResolver.ConfigurationXml);
                }

                gatewayElement.Add(new XElement("SkipRequiredFieldCheck", m_SkipRequiredFieldCheck));

                // Derived gateways add their own settings after the common ones through this hook.
                AddSpecificConfigurationSettings(gatewayElement);

                return gatewayElement;
            }
        }

        protected virtual void AddSpecificConfigurationSettings(XElement gatewayElement)
        {
        }

        /// <summary>
        /// Extra field names a derived gateway requires in the header, checked by
        /// CheckSpecialRequiredFields.
        /// </summary>
        protected List<string> m_RequiredFields = new List<string>();
        /// <summary>
        /// Property names exempted from the required-property check.
        /// </summary>
        protected List<string> m_IgnoredFields = new List<string>();
        /// <summary>
        /// Field names that must not appear in the header; CheckFields rejects the whole import if
        /// one does.
        /// </summary>
        protected List<string> m_ProhibitedFields = new List<string>();

        /// <summary>
        /// Header column position mapped to field name, filled by ParseHeader and used by ParseItem
        /// to name item values.
        /// </summary>
        protected Dictionary<int, string> m_Fields = new Dictionary<int, string>();

        /// <summary>
        /// Field name to value for the item being processed, replaced by each ParseItem call.
        /// </summary>
        protected Hashtable m_Items = new OrderedHashtable();

        /// <summary>
        /// Item elements taken so far, detached from the document by RemoveParsedElements when the
        /// import is canceled.
        /// </summary>
        protected List<XElement> m_RemoveList = new List<XElement>();

        public bool CancelOnError { get; set; }

        public bool ActivationAfterImport { get; set; }

        public bool SingleTransaction { get; set; }

        public int BatchSize
        {
            get
            {
                return m_BatchSize;
            }
            set
            {
                // Zero or negative sizes are rejected because batching executes when the gap since
                // the last batch equals BatchSize exactly.
                if (value <= 0)
                {
                    throw new ArgumentOutOfRangeException("Batch size should be a positive integer");
                }
                m_BatchSize = value;
            }
        }

        /// <summary>
        /// Checked before each item and after the loop; setting it during ImportItems stops the
        /// loop at the next item.
        /// </summary>
        public bool Canceled { get; set; }

        public ImportOption ImportOption { get; set; }

        protected string m_BOGUID;
        protected Portal m_Portal;
        protected string m_Name;
        protected bool m_SkipRequiredFieldCheck;
        protected GatewayObject m_CurrentObject = null;
        protected KeyFieldResolver m_ItemResolver;
        protected IGatewayResolver m_GatewayResolver;
        private int m_BatchSize;

        protected XDocument m_XMLData;
    }
}
