/*
 * Maps fixed GUID strings for business objects, groups, dimensions, registry entries, roles, views
 * and filters to typed handles, alongside plain string constants for column, control, event and
 * job names. Info stores a GUID and resolves it to the portal's database id through a thread-safe
 * Lazy on the first read of Id. Its subclasses add live reads of registry values (as bool, string,
 * int, decimal, DateTime or a referenced item id) and live group-membership queries, none of them
 * cached. Building the handles never touches the portal, but two static initialisers do:
 * Activities.AllowEmailStatusIdsForForward reads four dimension Ids, and Common.Relations reads a
 * registry string, so Portal.CurrentInstance must be usable when those classes are first used.
 * Several handles in different classes repeat one GUID; each copy keeps its own Lazy, so each does
 * its own lookup and they all resolve to the same id.
 */
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business
{
    /// <summary>
    /// Container for referencing BusinessObjects and their properties within C# code.
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// Named handle for one configured item: it holds the fixed GUID and resolves it to the
        /// database id of the running portal. Creating an instance never touches the portal; only
        /// the first read of Id does.
        /// </summary>
        public class Info
        {
            /// <summary>
            /// GUID for resolving the related item via <see cref="Portal.GetItemIDbyGUID"/>
            /// </summary>
            public readonly string Guid;
            /// <summary>
            /// Fixed at construction and never replaced, so the id is looked up at most once per
            /// instance for the life of the process.
            /// </summary>
            private System.Lazy<long> _id = null;
            /// <summary>
            /// Id of the BusinessObject (or BusinessObject group, registry entry, etc.) identified by the associated GUID.<br/>
            /// The Id is resolved via <see cref="Portal.GetItemIDbyGUID"/>
            /// </summary>
            public long Id { get { return _id.Value; } }

            /// <summary>
            /// Callers may pass upper- or lower-case GUID text (both styles appear below). The
            /// string is stored exactly as given.
            /// </summary>
            public Info(string guid)
            {
                // Guid is assigned before the Lazy is built, but the lambda captures the guid
                // parameter rather than the field. Both refer to the same string, so the later
                // lookup receives exactly the text passed in, with its case unchanged. The
                // registry subclasses read Guid and never Id, so for them this lookup stays
                // unevaluated unless a caller reads Id directly.
                Guid = guid;
                // The lookup runs on the first read of Id, not here. That lets the many static
                // fields below be built before any portal exists. With isThreadSafe true,
                // concurrent first reads run the lookup only once. An exception thrown by the
                // lookup is cached by Lazy and rethrown on every later read of Id from this
                // instance, so a failed first resolution does not retry.
                _id = new System.Lazy<long>(() => Portal.CurrentInstance.GetItemIDbyGUID(guid), true);
            }

            /// <summary>
            /// An overload taking a long, not an override of object.Equals. It compares against the
            /// resolved Id, so calling it forces the lazy lookup.
            /// </summary>
            public bool Equals(long id)
            {
                // Example: once Id has resolved to 42, Equals(42) returns true and Equals(0)
                // returns false. As an overload it leaves Equals(object) and GetHashCode with
                // reference semantics. Two Info objects built from the same GUID are therefore not
                // equal to each other, and an argument of type long? binds to Equals(object) and
                // returns false. If the lookup failed, this call rethrows that failure instead of
                // answering.
                return Id == id;
            }
        }

        /// <summary>
        /// A property of a business object (its column), by name.
        /// </summary>
        public class PropertyNameInfo
        {
            /// <summary>
            /// Assigned once and never checked, so a null or empty name is kept as given; readonly
            /// stops reassignment after construction.
            /// </summary>
            public readonly string Name;

            /// <summary>
            /// Equals is not overridden, so two PropertyNameInfo objects with the same Name compare
            /// by reference. Compare their Name strings to match properties.
            /// </summary>
            public PropertyNameInfo(string name)
            {
                Name = name;
            }
        }

        /// <summary>
        /// A translation key (a caption or message the portal's translations hold), by name.
        /// </summary>
        public class TranslationKeyInfo
        {
            /// <summary>
            /// Holds the key text only; nothing in this file translates the key or calls the portal
            /// with it.
            /// </summary>
            public readonly string Key;

            /// <summary>
            /// As with PropertyNameInfo, equality is by reference, so compare Key values when
            /// matching two translation keys.
            /// </summary>
            public TranslationKeyInfo(string key)
            {
                Key = key;
            }
        }

        /// <summary>
        /// Names of the images that preview columns show in their headers.
        /// </summary>
        public static class Preview
        {
            /// <summary>
            /// Images are named by text, not by GUID, so these values never pass through the
            /// portal's id lookup.
            /// </summary>
            public static class Images
            {
                /// <summary>
                /// Consumers match this as exact text; nothing here checks the name against the
                /// images that exist.
                /// </summary>
                public const string TableColumnHeaderPriority = "table_columnheader_priority";
                public const string TableColumnHeaderFlag = "table_columnheader_flag";
            }
        }

        /// <summary>
        /// Messages shared by all modules.
        /// </summary>
        public static class Shared
        {
            public static class Messages
            {
                /// <summary>
                /// Static readonly, so one shared object is created when Shared.Messages first
                /// initialises and every caller receives that same instance. Its Key is readonly,
                /// so the text can't be changed through it.
                /// </summary>
                public static readonly TranslationKeyInfo BW2ItemDeletePrompt = new TranslationKeyInfo("BW2ItemDeletePrompt");
                public static readonly TranslationKeyInfo BW2ItemsDeletePrompt = new TranslationKeyInfo("BW2ItemsDeletePrompt");
            }
        }

        /// <summary>
        /// Info for a BusinessObjectGroup. The membership queries read the portal's configuration
        /// on every call, so they are never cached here.
        /// </summary>
        public class BusinessObjectGroupInfo : Info
        {
            /// <summary>
            /// Only hands the GUID to Info. MemberIds and both IsMember overloads read Id when
            /// called, so whichever of them runs first also resolves the group's own id.
            /// </summary>
            public BusinessObjectGroupInfo(string guid) : base(guid) { }

            /// <summary>
            /// Returns the ids of the members of this BusinessObjectGroup.
            /// </summary>
            /// <returns>Ids of the members of this BusinessObjectGroup.</returns>
            public System.Collections.Generic.IEnumerable<long> MemberIds
            {
                // Returns a deferred LINQ query. Each enumeration reads the current group
                // configuration again, so results can differ between enumerations if the
                // configuration changes. Materialise the result to get a stable snapshot.
                get { return Portal.CurrentInstance.ConfigurationInfo.BusinessObjectGroupInfos[Id].Members().Select(x => x.ID); }
            }
            /// <summary>
            /// Returns whether the member with the given id belongs to this BusinessObjectGroup.
            /// </summary>
            /// <param name="id">Id of the BusinessObject to be checked</param>
            /// <returns>true if the BusinessObject is in the BusinessObjectGroup</returns>
            public bool IsMember(long id)
            {
                // Matches by database id. Reading Id here resolves the group's own GUID on first
                // use.
                return Portal.CurrentInstance.ConfigurationInfo.BusinessObjectGroupInfos[Id].Members().Any(x => x.ID == id);
            }
            /// <summary>
            /// Returns whether the member with the given guid belongs to this BusinessObjectGroup.
            /// </summary>
            /// <param name="guid">Guid of the BusinessObject to be checked</param>
            /// <returns>true if the BusinessObject is in the BusinessObjectGroup</returns>
            public bool IsMember(string guid)
            {
                // GUID text is compared ignoring case, so upper- and lower-case spellings of the
                // same GUID match. Surrounding braces or whitespace are not stripped.
                return Portal.CurrentInstance.ConfigurationInfo.BusinessObjectGroupInfos[Id].Members().Any(x => System.String.Equals(x.GUID, guid, System.StringComparison.InvariantCultureIgnoreCase));
            }
        }

        /// <summary>
        /// Registry setting read as a bool. Every access of Value goes to the portal; nothing is
        /// cached.
        /// </summary>
        public class RegistryInfoBoolean : Info
        {
            /// <summary>
            /// The base call only stores the GUID. Value below uses Guid, not Id, so reading the
            /// setting does not trigger the inherited lazy id lookup.
            /// </summary>
            public RegistryInfoBoolean(string guid) : base(guid) { }
            /// <summary>
            /// Returns the value of the Registry entry (bool)
            /// </summary>
            public bool Value
            {
                // Parsing and the result for an empty or missing entry are left to the portal's
                // typed boolean accessor. Any exception it throws reaches the caller unwrapped,
                // unlike the InvalidOperationException wrapping in the Int32, DateTime and Item
                // readers.
                get { return Portal.CurrentInstance.RegistryEntryBoolean(Guid); }
            }
        }

        /// <summary>
        /// Registry setting stored as text. Both get and set go straight to the portal registry
        /// under this GUID on every access.
        /// </summary>
        public class RegistryInfoString : Info
        {
            /// <summary>
            /// The only wrapper here with a setter, so code holding one of the static
            /// RegistryInfoString fields can change that shared setting for every later reader.
            /// </summary>
            public RegistryInfoString(string guid) : base(guid) { }
            /// <summary>
            /// Returns or sets the value of the Registry entry (string)
            /// </summary>
            public string Value
            {
                // Returns the stored text unchanged, which may be null or empty; the caller
                // decides what an unset entry means.
                get { return Portal.CurrentInstance.get_RegistryEntry(Guid); }
                // Writes straight through the portal with nothing cached locally. Any wrapper that
                // reads the same GUID parses the new text on its next read.
                set { Portal.CurrentInstance.set_RegistryEntry(Guid, value); }
            }
        }

        /// <summary>
        /// Registry setting stored as text and read as an int on every access. A missing or empty
        /// entry yields 0. Text that does not parse, including values beyond Int32 range such as
        /// "3000000000", raises InvalidOperationException.
        /// </summary>
        public class RegistryInfoInt32 : Info
        {
            /// <summary>
            /// Parsing happens on each read, so a registry edit takes effect on the next read
            /// without a restart, and a malformed edit starts throwing at that same point.
            /// </summary>
            public RegistryInfoInt32(string guid) : base(guid) { }
            /// <summary>
            /// Returns the value of the Registry entry (int)
            /// </summary>
            public int Value
            {
                get
                {
                    // 0 is the result when the entry is null or empty, so callers cannot tell an
                    // unset entry from an explicit 0.
                    int result = 0;
                    // Read once into a local so the emptiness check, the parse and the error
                    // message all work on the same text.
                    var strResult = Portal.CurrentInstance.get_RegistryEntry(Guid);
                    // Example: null or "" returns 0 without parsing; " 12 " returns 12; "-5"
                    // returns -5. A whitespace-only "   " is not empty, so it reaches Parse and
                    // throws.
                    if (!System.String.IsNullOrEmpty(strResult))
                    {
                        // Only the parse sits inside the try, so an exception from
                        // get_RegistryEntry passes through unwrapped. The catch does not attach
                        // the original FormatException or OverflowException as InnerException;
                        // only the message describes the failure.
                        try
                        {
                            // Int32.Parse uses the current culture. Surrounding whitespace and a
                            // leading sign are accepted; "1,000" and "12.5" are not.
                            result = System.Int32.Parse(strResult);
                        }
                        catch
                        {
                            // Any parse failure, whether format or overflow, is reported as this
                            // single exception type. The message carries the stored text and the
                            // registry GUID.
                            throw new System.InvalidOperationException($"Value [{strResult}] of registry entry [{Guid}] cannot be parsed to an integer");
                        }
                    }
                    // Either 0 for an empty entry or the parsed number. Negative values are
                    // returned as parsed, since nothing here checks a range.
                    return result;
                }
            }
        }

        /// <summary>
        /// Registry setting read as a decimal. Every access goes to the portal.
        /// </summary>
        public class RegistryInfoDecimal : Info
        {
            /// <summary>
            /// Parsing and empty-entry handling belong to RegistryEntryDecimal. A bad value
            /// therefore fails with whatever that method throws, not with the
            /// InvalidOperationException used by the Int32 and DateTime readers.
            /// </summary>
            public RegistryInfoDecimal(string guid) : base(guid) { }
            /// <summary>
            /// Returns the value of the Registry entry (decimal)
            /// </summary>
            public decimal Value
            {
                get { return Portal.CurrentInstance.RegistryEntryDecimal(Guid); }
            }
        }

        /// <summary>
        /// Registry setting stored as text and parsed to a DateTime on every access. A missing or
        /// empty entry yields DateTime.MinValue.
        /// </summary>
        public class RegistryInfoDateTime : Info
        {
            /// <summary>
            /// Same shape as RegistryInfoInt32: one read into a local, an emptiness check, then a
            /// guarded parse. DateTime.MinValue takes the place of 0 and DateTime.Parse takes the
            /// place of Int32.Parse.
            /// </summary>
            public RegistryInfoDateTime(string guid) : base(guid) { }
            /// <summary>
            /// Returns the value of the Registry entry (DateTime)
            /// </summary>
            public System.DateTime Value
            {
                get
                {
                    // DateTime.MinValue marks an unset entry, so date comparisons against an unset
                    // setting treat it as earlier than any real date.
                    System.DateTime result = System.DateTime.MinValue;
                    var strResult = Portal.CurrentInstance.get_RegistryEntry(Guid);
                    // Whitespace-only text is not empty, so it goes to Parse, which rejects it.
                    // Such an entry throws rather than reading as MinValue.
                    if (!System.String.IsNullOrEmpty(strResult))
                    {
                        // Only the parse is guarded, so a failure reading the registry passes
                        // through. The original FormatException is not kept as InnerException.
                        try
                        {
                            // DateTime.Parse uses the current culture, so a day-first string such
                            // as "03.04.2024" can read differently under another thread culture.
                            // The result's Kind is taken from the text.
                            result = System.DateTime.Parse(strResult);
                        }
                        catch
                        {
                            // Unparsable text becomes InvalidOperationException; the message
                            // carries the stored text and the registry GUID.
                            throw new System.InvalidOperationException($"Value [{strResult}] of registry entry [{Guid}] cannot be parsed to a datetime");
                        }
                    }
                    // Text ending in Z or carrying an offset is converted to local time and gets
                    // Kind Local; text with neither keeps Kind Unspecified. Comparisons against
                    // UTC values therefore depend on how the entry was written.
                    return result;
                }
            }
        }

        /// <summary>
        /// Registry setting whose value is itself the GUID of another item. ValueGuid returns the
        /// raw text; ValueId resolves that text to an id on every access, without caching.
        /// </summary>
        public class RegistryInfoItem : Info
        {
            /// <summary>
            /// The inherited Id resolves the GUID of this registry entry itself, while ValueId
            /// below resolves the GUID stored inside the entry. They are different ids, and code
            /// that wants the referenced item must use ValueId.
            /// </summary>
            public RegistryInfoItem(string guid) : base(guid) { }

            /// <summary>
            /// Returns the string stored in the Registry entry.
            /// Equivalent to Portal.CurrentInstance.RegistryEntry[GUID].
            /// </summary>
            public string ValueGuid
            {
                // The stored text is neither trimmed nor validated, so ValueId passes any
                // surrounding spaces or braces on to GetItemIDbyGUID unchanged.
                get { return Portal.CurrentInstance.get_RegistryEntry(Guid); }
            }

            /// <summary>
            /// The item id (of the BusinessObject) stored in the Registry.
            /// Resolved via Portal.CurrentInstance.GetItemIDbyGUID(ValueGuid).
            /// </summary>
            public long ValueId
            {
                get
                {
                    // 0 is returned when no GUID is stored. GetDefaultDocumentSecurityDimensionId
                    // relies on this 0 to detect an unset default.
                    long result = 0;
                    var strResult = ValueGuid;
                    // Example: an empty entry returns 0 with no lookup at all. A stored GUID costs
                    // one registry read and one lookup on every ValueId read, so two reads in a
                    // row cost two of each.
                    if (!System.String.IsNullOrEmpty(strResult))
                    {
                        try
                        {
                            // Resolved afresh on each read. Unlike Info.Id, this lookup is not
                            // lazily cached, because the stored GUID can change at run time.
                            result = Portal.CurrentInstance.GetItemIDbyGUID(strResult);
                        }
                        catch
                        {
                            // Any failure of the lookup is reported as InvalidOperationException
                            // naming the stored text and this registry entry.
                            throw new System.InvalidOperationException($"Value [{strResult}] of registry entry [{Guid}] cannot be resolved to a valid id");
                        }
                    }
                    // Callers that treat 0 as unset, such as
                    // GetDefaultDocumentSecurityDimensionId, treat any 0 from here that way,
                    // whether it came from an empty entry or from the lookup.
                    return result;
                }
            }
        }

        /// <summary>
        /// The value that stands for "no id" (a missing item reference).
        /// </summary>
        public static class Missing
        {
            /// <summary>
            /// Equal to the 0 that RegistryInfoItem.ValueId and RegistryInfoInt32.Value return for
            /// an empty entry, so comparing with this name or with 0L gives the same result.
            /// </summary>
            public const long Int64ZeroValue = 0L;
        }

        /// <summary>
        /// Cache formats of preview columns, by the name of their ItemCacheFormat member (the item
        /// text service reads such a name as that format).
        /// </summary>
        public static class CacheFormats
        {
            /// <summary>
            /// Plain strings; nothing here checks them against ItemCacheFormat, so a misspelt value
            /// is not detected in this file.
            /// </summary>
            public const string Short = "Short";
            public const string Medium = "Medium";
        }

        /// <summary>
        /// Event names of preview grid actions, as the rows previewer dispatches them.
        /// </summary>
        public static class Events
        {
            /// <summary>
            /// Each value equals its identifier; any code that matches an event by this text must
            /// use exactly the same spelling.
            /// </summary>
            public const string RowCellClickAction = "RowCellClickAction";
            public const string NewItem = "NewItem";
            public const string DeleteItem = "DeleteItem";
        }

        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Activities module.
        /// </summary>
        public static class Activities
        {
            /// <summary>
            /// Email status dimensions which allow forwarding of an email.
            /// </summary>
            public static readonly System.Collections.Generic.HashSet<long> AllowEmailStatusIdsForForward = new System.Collections.Generic.HashSet<long>
            {
                Dimensions.EmailStatusInbox.Id,
                Dimensions.EmailStatusInboxCompleted.Id,
                Dimensions.EmailStatusSent.Id,
                Dimensions.EmailStatusSentCompleted.Id
            };
            /// <summary>
            /// Property names of activities, as the tables name their columns.
            /// </summary>
            public static class Fields
            {
                /// <summary>
                /// Each value equals its identifier, but only the value is used at run time.
                /// Renaming an identifier alone leaves the column text unchanged, while changing a
                /// value alters the column every caller reads.
                /// </summary>
                public const string Activity_DateStart = "Activity_DateStart";
                public const string Activity_ID = "Activity_ID";
                public const string Activity_From = "Activity_From";
                public const string Activity_To = "Activity_To";
                public const string Activity_DateEnd = "Activity_DateEnd";
                public const string Activity_AssignedTo_Personnel_ID = "Activity_AssignedTo_Personnel_ID";
                public const string Activity_AssignedTo_Team_ID = "Activity_AssignedTo_Team_ID";
                public const string Activity_Project_ID = "Activity_Project_ID";
            }

            /// <summary>
            /// The appointments preview: its user settings key and the template of its details.
            /// </summary>
            public static class Appointments
            {
                /// <summary>
                /// Only a settings key string; nothing in this file reads or writes user settings
                /// with it.
                /// </summary>
                public const string WidgetUserSettingsKey = "AppointmentsWidgetUserSettingsKey";
                public const string ActivityDetailsPreviewTemplateCode = "ActivityDetails";
            }

            /// <summary>
            /// The string fields below are only identifiers; each resolves to an id on first use of
            /// its Id.
            /// </summary>
            public static class Objects
            {
                /// <summary>
                /// The first use of any field in Activities.Objects runs this class's initialiser,
                /// which builds every Info here without a portal call. After that, each field
                /// contacts the portal only when its own Id is first read.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Email = new Nortavex.Business.Constants.Info("25f94278-a862-405c-81ef-c1c8c59659b6");
                public static readonly Nortavex.Business.Constants.Info CalendarEmail = new Nortavex.Business.Constants.Info("3b9977a1-ed1c-439a-a8f0-8fbb303f70c8");
                public static readonly Nortavex.Business.Constants.Info SpamEmail = new Nortavex.Business.Constants.Info("8389cd57-a4a5-4b44-a135-62d6cb27e6ce");
                public static readonly Nortavex.Business.Constants.Info SpamWord = new Nortavex.Business.Constants.Info("0ce430cf-f766-40ed-b7de-fec8395e9d67");
                public static readonly Nortavex.Business.Constants.Info PersonalMailingList = new Nortavex.Business.Constants.Info("aa459556-f4c4-4d6a-817e-c85e4eb8ed4c");
                public static readonly Nortavex.Business.Constants.Info GlobalMailingList = new Nortavex.Business.Constants.Info("d4e4bb91-34c7-4b7f-aebe-5d2a7e36016d");
                public static readonly Nortavex.Business.Constants.Info EmailSignature = new Nortavex.Business.Constants.Info("a2f0988f-1600-4f9b-bb01-be1ff1bbeac5");
                public static readonly Nortavex.Business.Constants.Info EmailAccount = new Nortavex.Business.Constants.Info("63a64d54-52a0-4ef5-b103-4f155d84e205");
                public static readonly Nortavex.Business.Constants.Info EmailRule = new Nortavex.Business.Constants.Info("9eac4455-f96a-48c4-af97-ec2f0db4cb7f");
                public static readonly Nortavex.Business.Constants.Info Appointment = new Nortavex.Business.Constants.Info("7dd6f515-f455-4549-8a74-b4e4f8576d69");
                public static readonly Nortavex.Business.Constants.Info TaskRecurrence = new Nortavex.Business.Constants.Info("653c5400-e4a6-406e-bf4a-6f27ff0aa7fc");
                public static readonly Nortavex.Business.Constants.Info AppointmentRecurrence = new Nortavex.Business.Constants.Info("715f3444-2492-462c-8d94-c12272d21ca4");
                public static readonly Nortavex.Business.Constants.Info AppointmentRecurrenceAttendee = new Nortavex.Business.Constants.Info("4df7db14-645f-400b-87a1-c6bc2764291c");
                /// <summary>
                /// MeetingType further down repeats this GUID. The two fields hold separate Lazy
                /// values, so the first Id read on each does its own lookup, and both return the
                /// same id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info AppointmentType = new Nortavex.Business.Constants.Info("fae8f2bf-6ed4-4603-ba89-cde31666cf87");
                public static readonly Nortavex.Business.Constants.Info Task = new Nortavex.Business.Constants.Info("d0021790-25e9-4648-9ec2-884273394b9c");
                public static readonly Nortavex.Business.Constants.Info MyTasks = new Nortavex.Business.Constants.Info("d58b201f-75c6-40f4-8710-5dc54ad271e3");
                public static readonly Nortavex.Business.Constants.Info DelegatedTasks = new Nortavex.Business.Constants.Info("91d32886-4210-4dd8-85a5-bb11680efb8a");
                public static readonly Nortavex.Business.Constants.Info TelephoneCall = new Nortavex.Business.Constants.Info("bb6f9add-944b-4594-9981-5a297a986902");
                public static readonly Nortavex.Business.Constants.Info Note = new Nortavex.Business.Constants.Info("9e4acb02-542a-4531-b2f6-7762b97c9b6a");
                public static readonly Nortavex.Business.Constants.Info QuestionsAnswers = new Nortavex.Business.Constants.Info("f0562d95-227b-411a-8d7b-233d497d7f97");
                public static readonly Nortavex.Business.Constants.Info Question = new Nortavex.Business.Constants.Info("c87601bd-76d2-4798-9866-aadd45fdeb98");
                public static readonly Nortavex.Business.Constants.Info Sms = new Nortavex.Business.Constants.Info("fd529cc4-4fe7-46d9-9ca0-84e4cac94d4d");
                public static readonly Nortavex.Business.Constants.Info AppointmentExternalParticipant = new Nortavex.Business.Constants.Info("2c70f7cc-4751-46b2-90f2-82eab1f614b3");
                public static readonly Nortavex.Business.Constants.Info AppointmentResource = new Nortavex.Business.Constants.Info("53b6be2e-37b8-4dc3-b3eb-d0a19c0c4397");
                public static readonly Nortavex.Business.Constants.Info AppointmentRecurrenceResource = new Nortavex.Business.Constants.Info("8ea58b6f-9132-4893-83c4-534f06a516f2");
                public static readonly Nortavex.Business.Constants.Info Resource = new Nortavex.Business.Constants.Info("f0da2bb5-662c-4b48-80e4-9d72939ec7f9");
                public static readonly Nortavex.Business.Constants.Info EmailSearch = new Nortavex.Business.Constants.Info("1339099d-21c9-449b-b31d-09c93f2d7f07");
                public static readonly Nortavex.Business.Constants.Info EmailInbox = new Nortavex.Business.Constants.Info("d4fcb45d-c8f1-4212-abad-347fe44064df");
                public static readonly Nortavex.Business.Constants.Info EmailDrafts = new Nortavex.Business.Constants.Info("8a60a63b-5706-40bd-aadc-97bc627d21dd");
                public static readonly Nortavex.Business.Constants.Info EmailOutbox = new Nortavex.Business.Constants.Info("80f6fc1c-2f41-43fe-979b-8d871d4e96bc");
                public static readonly Nortavex.Business.Constants.Info EmailSent = new Nortavex.Business.Constants.Info("5d3196d5-8466-4349-8ae4-1842c48f8fb2");
                public static readonly Nortavex.Business.Constants.Info EmailSpam = new Nortavex.Business.Constants.Info("e95dd4e9-21a1-4743-b567-ba7d345b745c");
                public static readonly Nortavex.Business.Constants.Info TeamEmailInbox = new Nortavex.Business.Constants.Info("05c2dbd6-d83e-4e6f-a0e5-c3258b91f4cb");
                public static readonly Nortavex.Business.Constants.Info TeamEmailDrafts = new Nortavex.Business.Constants.Info("590f7df3-45df-4d60-9715-e20b6ace5287");
                public static readonly Nortavex.Business.Constants.Info TeamEmailOutbox = new Nortavex.Business.Constants.Info("2bd98649-b04d-42df-b93f-9aaccc3c6c00");
                public static readonly Nortavex.Business.Constants.Info TeamEmailSent = new Nortavex.Business.Constants.Info("7fe65783-38a9-412c-9d3f-1d24372b0400");
                public static readonly Nortavex.Business.Constants.Info TeamEmailSpam = new Nortavex.Business.Constants.Info("5e85ac15-49b3-4b03-b80a-7e2e3c4cc42c");
                /// <summary>
                /// These status objects have GUIDs different from the status values in
                /// Activities.Dimensions (for example EmailStatus versus EmailStatusInbox), so
                /// their ids are not interchangeable.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info AppointmentStatus = new Nortavex.Business.Constants.Info("7532db1c-53f9-47ea-bd9a-22eeed5aa93c");
                public static readonly Nortavex.Business.Constants.Info TaskStatus = new Nortavex.Business.Constants.Info("189c33c3-4ddb-489e-8aeb-40f703743c31");
                public static readonly Nortavex.Business.Constants.Info EmailStatus = new Nortavex.Business.Constants.Info("140693e1-ae26-4a62-b9ab-e3fc03d545ca");
                public static readonly Nortavex.Business.Constants.Info RecurrencePattern = new Nortavex.Business.Constants.Info("139a7b18-ba06-4330-a673-3fc0d7aa7685");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeek = new Nortavex.Business.Constants.Info("d3a77cc6-4c6f-47b3-a55f-d4c4b432e1c8");
                public static readonly Nortavex.Business.Constants.Info DayOfMonth = new Nortavex.Business.Constants.Info("fce6fc72-ac95-4297-9132-b3322e3c74b1");
                public static readonly Nortavex.Business.Constants.Info TemplateSelector = new Nortavex.Business.Constants.Info("da7d6a50-cbfd-4af4-8589-b6c1c24f9c9e");
                public static readonly Nortavex.Business.Constants.Info TemplateSelectorAssignment = new Nortavex.Business.Constants.Info("0704a93c-a62b-4394-b305-d708f77474c8");
                public static readonly Nortavex.Business.Constants.Info EmailTemplate = new Nortavex.Business.Constants.Info("4ee4a6b2-b419-4e94-85c0-210d7c367d40");
                public static readonly Nortavex.Business.Constants.Info DocumentTemplate = new Nortavex.Business.Constants.Info("856ead91-d193-4b17-84af-c4c1a2d47c62");
                public static readonly Nortavex.Business.Constants.Info PhoneCallTemplate = new Nortavex.Business.Constants.Info("eba1218d-4d90-4c36-a618-c48d89f997ae");
                public static readonly Nortavex.Business.Constants.Info TaskTemplate = new Nortavex.Business.Constants.Info("b98370f2-107e-4d80-a866-9d86a7920385");
                public static readonly Nortavex.Business.Constants.Info SmsTemplate = new Nortavex.Business.Constants.Info("649d03a2-cd49-421f-a9d2-936666222080");
                public static readonly Nortavex.Business.Constants.Info GenerateActivitiesWizard = new Nortavex.Business.Constants.Info("fff616b7-762f-48fe-a0c3-99fe5805613a");
                public static readonly Nortavex.Business.Constants.Info ImportAppointmentsWizard = new Nortavex.Business.Constants.Info("d9207601-d66a-459e-b662-04b7383a3b76");
                public static readonly Nortavex.Business.Constants.Info AppointmentAttendeeConflictWizard = new Nortavex.Business.Constants.Info("2563a75f-623b-4911-b3f8-c30b2431476b");
                public static readonly Nortavex.Business.Constants.Info OccurrenceUpdateModeDialog = new Nortavex.Business.Constants.Info("08907b7c-e9da-481b-bd87-b2e016cc9ce7");
                /// <summary>
                /// Uses the same GUID as AppointmentType, so both fields resolve to the same id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info MeetingType = new Nortavex.Business.Constants.Info("fae8f2bf-6ed4-4603-ba89-cde31666cf87");
                public static readonly Nortavex.Business.Constants.Info AppointmentInvitationStatus = new Nortavex.Business.Constants.Info("c862bdd9-0345-4f7b-a51c-fce2c520f7ad");
                public static readonly Nortavex.Business.Constants.Info AppointmentBookingType = new Nortavex.Business.Constants.Info("a8f8d24f-306b-4f11-bb5b-765eccd7c18f");
                public static readonly Nortavex.Business.Constants.Info EmailCertificate = new Nortavex.Business.Constants.Info("643a94d9-ea52-4ce3-81af-6f755a6e6e64");
                public static readonly Nortavex.Business.Constants.Info AutoReplyEmailWizard = new Nortavex.Business.Constants.Info("230f4d69-278f-43b6-95b1-5b190068e8aa");
            }
            /// <summary>
            /// Each group resolves its own id lazily. IsMember and MemberIds then index the
            /// portal's group configuration with that id on every call.
            /// </summary>
            public static class Groups
            {
                /// <summary>
                /// Group handles; membership is checked through BusinessObjectGroupInfo, which
                /// reads live configuration.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Activities = new Nortavex.Business.Constants.BusinessObjectGroupInfo("8544b007-0421-49f9-9944-8270b27ec42e");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Appointments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("b420f5b7-d1b0-4ea9-b324-e50f07ddab42");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo NonSpamEmails = new Nortavex.Business.Constants.BusinessObjectGroupInfo("679ffc6d-2263-4346-b247-635a25b0ce81");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ExternalParticipants = new Nortavex.Business.Constants.BusinessObjectGroupInfo("50e3780d-5df8-49ff-afd8-decc19a38b0b");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo AdditionalRelations = new Nortavex.Business.Constants.BusinessObjectGroupInfo("118481ae-ca71-450e-ba8c-af260897f873");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ActivityTemplates = new Nortavex.Business.Constants.BusinessObjectGroupInfo("c1b1bdfb-df1b-4ff9-b2dc-21d77d2b3471");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DocumentTemplates = new Nortavex.Business.Constants.BusinessObjectGroupInfo("02b2f964-fd4f-4235-a891-81b4f3bacf72");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Tasks = new Nortavex.Business.Constants.BusinessObjectGroupInfo("72d0170d-f277-411e-a305-d2d1ebd91cbd");
            }
            /// <summary>
            /// Dimension values. Each resolves lazily like any Info.
            /// </summary>
            public static class Dimensions
            {
                /// <summary>
                /// AllowEmailStatusIdsForForward reads the Id of this entry and of
                /// EmailStatusInboxCompleted, EmailStatusSent and EmailStatusSentCompleted while
                /// Activities initialises. These four are therefore resolved at that point even if
                /// nothing else has used them, and a failed lookup there surfaces as
                /// TypeInitializationException.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info EmailStatusInbox = new Nortavex.Business.Constants.Info("c2f12b89-4bb2-4dc4-aab8-e9a71289de19");
                public static readonly Nortavex.Business.Constants.Info EmailStatusInboxCompleted = new Nortavex.Business.Constants.Info("e8b8d56c-e651-48c8-9aa2-169380be1dc6");
                /// <summary>
                /// EmailStatusDraft and EmailStatusToBeSent are not in
                /// AllowEmailStatusIdsForForward, so Contains on that set returns false for their
                /// ids.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info EmailStatusDraft = new Nortavex.Business.Constants.Info("6bb33b56-32f7-423a-a16c-6fe3dd19bcc2");
                public static readonly Nortavex.Business.Constants.Info EmailStatusToBeSent = new Nortavex.Business.Constants.Info("b09720fc-5cf9-408b-9ee1-439de7820fab");
                public static readonly Nortavex.Business.Constants.Info EmailStatusSent = new Nortavex.Business.Constants.Info("d8a30cb3-446b-48b8-9b8e-b2cf3c5a3e82");
                public static readonly Nortavex.Business.Constants.Info EmailStatusSentCompleted = new Nortavex.Business.Constants.Info("bf9c5383-1cc9-4124-99e1-db4a65ec3fd5");
                public static readonly Nortavex.Business.Constants.Info EmailIconInbox = new Nortavex.Business.Constants.Info("e47fd727-44db-4a67-8178-af44fc32c7f3");
                public static readonly Nortavex.Business.Constants.Info EmailIconInboxUnread = new Nortavex.Business.Constants.Info("d32833c8-5b76-4947-a73a-56c9820384c2");
                public static readonly Nortavex.Business.Constants.Info EmailIconInboxRead = new Nortavex.Business.Constants.Info("1becb923-f4e1-4721-9d81-902b42fa424f");
                public static readonly Nortavex.Business.Constants.Info EmailIconDraft = new Nortavex.Business.Constants.Info("76599e4c-f68c-4a16-84ae-a44472280753");
                public static readonly Nortavex.Business.Constants.Info EmailIconError = new Nortavex.Business.Constants.Info("7ef3c118-519d-413f-9cb4-7053e3d312f4");
                public static readonly Nortavex.Business.Constants.Info EmailIconForwarded = new Nortavex.Business.Constants.Info("2a13a77f-3889-4e6a-a137-48c60e9382e3");
                public static readonly Nortavex.Business.Constants.Info EmailIconSentForwarded = new Nortavex.Business.Constants.Info("390e9162-620d-4fab-8ee3-813860699e55");
                public static readonly Nortavex.Business.Constants.Info EmailIconReplied = new Nortavex.Business.Constants.Info("f0fd7489-c6cd-40c4-849f-ef0a09e1a269");
                public static readonly Nortavex.Business.Constants.Info EmailIconSent = new Nortavex.Business.Constants.Info("b9d3d484-ace0-402f-baf9-8ae852484ac7");
                public static readonly Nortavex.Business.Constants.Info EmailIconOutbox = new Nortavex.Business.Constants.Info("2ccc6fb7-ceca-488b-bfe3-c23fc3b4d381");
                public static readonly Nortavex.Business.Constants.Info SmsIconDraft = new Nortavex.Business.Constants.Info("c2baf436-8880-4cb5-ae0b-1caf27c23d8e");
                public static readonly Nortavex.Business.Constants.Info SmsIconSent = new Nortavex.Business.Constants.Info("c3217ab1-9b63-402d-97ab-90aa40afb931");
                public static readonly Nortavex.Business.Constants.Info SmsIconError = new Nortavex.Business.Constants.Info("13b4794e-5ea3-4a5a-8793-25e5a84fcefe");
                public static readonly Nortavex.Business.Constants.Info SmsIconOutbox = new Nortavex.Business.Constants.Info("9eb49585-ac85-4cba-a987-b6f1938b9c62");
                public static readonly Nortavex.Business.Constants.Info EmailFolderArchive = new Nortavex.Business.Constants.Info("c0897dda-ec7a-42cd-b1d5-69c61332c554");
                public static readonly Nortavex.Business.Constants.Info AppointmentStatusPlanned = new Nortavex.Business.Constants.Info("42a35539-7888-4949-b726-01c0606317d9");
                public static readonly Nortavex.Business.Constants.Info AppointmentStatusCompleted = new Nortavex.Business.Constants.Info("4568db74-fcac-4b75-8192-aef727cc7367");
                public static readonly Nortavex.Business.Constants.Info AppointmentInvitationStatusPending = new Nortavex.Business.Constants.Info("66f4180d-0b74-4f18-b7e2-17765af0000c");
                public static readonly Nortavex.Business.Constants.Info AppointmentInvitationStatusAccepted = new Nortavex.Business.Constants.Info("73ea2467-004c-4928-b4df-24f5bc6fa118");
                public static readonly Nortavex.Business.Constants.Info AppointmentInvitationStatusTentative = new Nortavex.Business.Constants.Info("1aeee203-9b30-4ec4-aa4a-42bb7cb49b51");
                public static readonly Nortavex.Business.Constants.Info AppointmentInvitationStatusDeclined = new Nortavex.Business.Constants.Info("1297f901-adaf-4d2c-8bb7-76436b7674e4");
                public static readonly Nortavex.Business.Constants.Info AppointmentInvitationStatusFixedAppointment = new Nortavex.Business.Constants.Info("d21ea2f1-218d-47dd-822c-9fb4e70a260a");
                public static readonly Nortavex.Business.Constants.Info AppointmentShowAsNone = new Nortavex.Business.Constants.Info("175af1c0-58c1-4bb7-af50-bb17795ab947");
                public static readonly Nortavex.Business.Constants.Info AppointmentShowAsPrivate = new Nortavex.Business.Constants.Info("7a130ee1-6f0a-4acd-9aa3-bca50f8ce26b");
                public static readonly Nortavex.Business.Constants.Info AppointmentShowAsBusy = new Nortavex.Business.Constants.Info("87071ad1-b2df-4c2d-a232-2ab1858e8b1c");
                public static readonly Nortavex.Business.Constants.Info AppointmentShowAsFree = new Nortavex.Business.Constants.Info("94ab1b15-fd0f-430b-b55b-87f6257c4dce");
                public static readonly Nortavex.Business.Constants.Info AppointmentShowAsOutOfOffice = new Nortavex.Business.Constants.Info("1dd9347c-9050-49a7-a3c9-4d0d907cc05d");
                public static readonly Nortavex.Business.Constants.Info AppointmentShowAsTentative = new Nortavex.Business.Constants.Info("1a9be5e6-ee4f-414b-b6ac-df9ab0c1b348");
                public static readonly Nortavex.Business.Constants.Info RecurrencePatternDay = new Nortavex.Business.Constants.Info("055da0ac-22ce-4266-87e2-acdb8adaf6df");
                public static readonly Nortavex.Business.Constants.Info RecurrencePatternWeek = new Nortavex.Business.Constants.Info("fb89f815-8913-4254-afe7-84600ed9288b");
                public static readonly Nortavex.Business.Constants.Info RecurrencePatternMonth = new Nortavex.Business.Constants.Info("637a76a7-8bc5-434a-ae0e-fa827d08dc3c");
                public static readonly Nortavex.Business.Constants.Info RecurrencePatternYear = new Nortavex.Business.Constants.Info("7d568211-59c1-4f0e-9b52-254f512565c1");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekDay = new Nortavex.Business.Constants.Info("723f0e85-1010-4fea-8280-18c750495ccf");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekWeekday = new Nortavex.Business.Constants.Info("3147adf5-571a-4b5e-b90e-a3e55de0feb2");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekWeekendDay = new Nortavex.Business.Constants.Info("33a77391-a983-4e2a-b970-4fd9c0068dd6");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekMonday = new Nortavex.Business.Constants.Info("87f952d3-fe7a-418e-b1a2-3b07a9ff4ace");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekTuesday = new Nortavex.Business.Constants.Info("a68230fd-4439-4bdc-a30d-df0981ad03d7");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekWednesday = new Nortavex.Business.Constants.Info("62290f6f-c5a1-4ce0-975d-bbe2eabf8b75");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekThursday = new Nortavex.Business.Constants.Info("b54763c3-efb9-44f6-9359-e47fdd84b69f");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekFriday = new Nortavex.Business.Constants.Info("2d0156f7-ea12-46a9-922e-985eb14e3e87");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekSaturday = new Nortavex.Business.Constants.Info("6b138363-32a5-4931-8c2f-65ce533887a0");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekSunday = new Nortavex.Business.Constants.Info("5caeccb0-8747-4dbf-837a-23ad2e5f05b1");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekIndexFirst = new Nortavex.Business.Constants.Info("776318e5-52e8-4901-81ab-7c561fb5ad23");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekIndexSecond = new Nortavex.Business.Constants.Info("4a33026c-5e9f-4b42-babf-a9612cbcd37f");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekIndexThird = new Nortavex.Business.Constants.Info("86975d43-b825-4f22-880e-e2aeadb8eaac");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekIndexFourth = new Nortavex.Business.Constants.Info("6e083860-5384-4255-81a6-871843eeec57");
                public static readonly Nortavex.Business.Constants.Info DayOfTheWeekIndexLast = new Nortavex.Business.Constants.Info("6be59f51-37c6-4c31-b125-5769c8e76287");
                public static readonly Nortavex.Business.Constants.Info EmailLayoutPurposeNewEmail = new Nortavex.Business.Constants.Info("dec5ac42-b394-4deb-811c-f3268ea4d75a");
                public static readonly Nortavex.Business.Constants.Info EmailLayoutPurposeForwardAndReply = new Nortavex.Business.Constants.Info("85e0c503-e99d-439a-9e98-423cc1d0ce99");
                public static readonly Nortavex.Business.Constants.Info EmailSignaturePurposeNewEmail = new Nortavex.Business.Constants.Info("af41dceb-276f-4c3f-84bb-93d9a6b526c9");
                public static readonly Nortavex.Business.Constants.Info EmailSignaturePurposeForwardAndReply = new Nortavex.Business.Constants.Info("60a1a87d-f2e5-40bd-9836-76e62b62f3f7");
                public static readonly Nortavex.Business.Constants.Info EmailDoNotSendDeliveryNotification = new Nortavex.Business.Constants.Info("e091bbef-d8f0-439d-b02e-d65f9f8ee8e7");
                public static readonly Nortavex.Business.Constants.Info EmailAlwaysSendDeliveryNotification = new Nortavex.Business.Constants.Info("8119ed1b-dc77-4872-8141-2291e87894e0");
                public static readonly Nortavex.Business.Constants.Info EmailAskForSendingDeliveryNotification = new Nortavex.Business.Constants.Info("48764d38-babb-4e95-bb60-e638bcb39bf3");
                public static readonly Nortavex.Business.Constants.Info TaskStatusInbox = new Nortavex.Business.Constants.Info("37afb647-6329-4c8e-8964-fe32b33ce3d8");
                public static readonly Nortavex.Business.Constants.Info TaskStatusToday = new Nortavex.Business.Constants.Info("524f297d-c4cc-40f4-89b2-b4cfaa97e7fa");
                public static readonly Nortavex.Business.Constants.Info TaskStatusNext = new Nortavex.Business.Constants.Info("211c6e02-afa6-4da1-b487-3ac7e0081726");
                public static readonly Nortavex.Business.Constants.Info TaskStatusLater = new Nortavex.Business.Constants.Info("073f219b-7606-4e79-96b0-f05bb1d6146e");
                public static readonly Nortavex.Business.Constants.Info TaskStatusCompleted = new Nortavex.Business.Constants.Info("baeb2190-4cbb-493d-a1cc-d7d8103864a7");
                public static readonly Nortavex.Business.Constants.Info PhoneCallIconIncoming = new Nortavex.Business.Constants.Info("870d4e5b-22a4-4468-882b-060e7bf7d28a");
                public static readonly Nortavex.Business.Constants.Info Pop3AuthenticationMethodApop = new Nortavex.Business.Constants.Info("01321ac2-c915-4539-a91b-991f1a56798c");
                public static readonly Nortavex.Business.Constants.Info Pop3AuthenticationMethodPlain = new Nortavex.Business.Constants.Info("dd184f0a-ec86-438f-9fd4-06d4b6d193c5");
                public static readonly Nortavex.Business.Constants.Info Pop3AuthenticationMethodApopDegrade = new Nortavex.Business.Constants.Info("954dd06d-25e9-4501-9985-c42289ca76fc");
                public static readonly Nortavex.Business.Constants.Info Pop3AuthenticationMethodAuthLogin = new Nortavex.Business.Constants.Info("620fd181-d228-46c3-b977-bcd6e81f959f");
                public static readonly Nortavex.Business.Constants.Info Pop3AuthenticationMethodCramMD5 = new Nortavex.Business.Constants.Info("3c82c538-2330-4670-bff9-e7a6c443e7d1");
                public static readonly Nortavex.Business.Constants.Info Pop3AuthenticationMethodOAuth2 = new Nortavex.Business.Constants.Info("7e2fa108-a9f6-498d-8a1c-178d765e5db3");
                public static readonly Nortavex.Business.Constants.Info SmtpAuthenticationMethodNone = new Nortavex.Business.Constants.Info("06ec88da-8517-41ec-a61e-c98b7940116f");
                public static readonly Nortavex.Business.Constants.Info SmtpAuthenticationMethodAuthLogin = new Nortavex.Business.Constants.Info("35c9077a-a147-4b28-a5f4-3200e5add1ee");
                public static readonly Nortavex.Business.Constants.Info SmtpAuthenticationMethodCramMD5 = new Nortavex.Business.Constants.Info("8026e5cd-f523-45e2-86dc-b412abfb68d2");
                public static readonly Nortavex.Business.Constants.Info SmtpAuthenticationMethodPlain = new Nortavex.Business.Constants.Info("99ea87c9-6f73-48f4-91c2-18c39057b2f3");
                public static readonly Nortavex.Business.Constants.Info SmtpAuthenticationMethodOAuth2 = new Nortavex.Business.Constants.Info("887ee3de-7487-414f-be05-05edc4e217d1");
                public static readonly Nortavex.Business.Constants.Info ImapAuthenticationMethodPlain = new Nortavex.Business.Constants.Info("5df1bd28-c7a9-4852-b091-8a5f2efe498d");
                public static readonly Nortavex.Business.Constants.Info ImapAuthenticationMethodAuthLogin = new Nortavex.Business.Constants.Info("c2eb0f94-dd2c-486a-b564-f42ae7e348bb");
                public static readonly Nortavex.Business.Constants.Info ImapAuthenticationMethodCramMD5 = new Nortavex.Business.Constants.Info("bf5eb4b6-dce4-4cc7-9961-5948de197268");
                public static readonly Nortavex.Business.Constants.Info ImapAuthenticationMethodOAuth2 = new Nortavex.Business.Constants.Info("2626a1be-a506-488f-827e-b6c0ca928269");
            }
            /// <summary>
            /// Typed registry settings. Each Value access reads the portal, so repeated reads in a
            /// loop repeat the lookup.
            /// </summary>
            public static class Registry
            {
                /// <summary>
                /// Writable: assigning SalutationPlaceholder.Value stores the new text in the
                /// portal registry at once, and every later reader sees it.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString SalutationPlaceholder = new Nortavex.Business.Constants.RegistryInfoString("5d641507-bdd4-4088-b741-fd2571b151d2");
                /// <summary>
                /// 0 is returned if the entry is empty (see RegistryInfoInt32).
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MaxNumberOfEmailRecipients = new Nortavex.Business.Constants.RegistryInfoInt32("4241c66f-16be-4dfe-8081-e38e8bf963b1");
                /// <summary>
                /// A boolean read through RegistryEntryBoolean on every access; holding this field
                /// does not hold the value.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean RequireDeliveryNotificationForAllSentMails = new Nortavex.Business.Constants.RegistryInfoBoolean("f8f3d2ee-00c7-4e66-9e14-541524114fa2");
                /// <summary>
                /// Each ValueId read repeats both the registry read and the lookup, so read it once
                /// per operation when comparing it against several ids.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem SendDeliveryNotificationMode = new Nortavex.Business.Constants.RegistryInfoItem("94bf73d4-d777-4869-aca9-6ccedd52d613");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean SetEmailRelationsByHeaders = new Nortavex.Business.Constants.RegistryInfoBoolean("f571bd3b-aae3-4503-848e-594731a6840f");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean SpamWhiteListEnabled = new Nortavex.Business.Constants.RegistryInfoBoolean("bc05c41e-f554-4d2e-a04b-9922bdf4e74a");
                /// <summary>
                /// A path stored as text. Nothing here checks that it is non-empty or that it
                /// points anywhere; callers receive whatever is stored, possibly null or empty.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString EmailDropPath = new Nortavex.Business.Constants.RegistryInfoString("6ef2c4fd-33be-415b-a3fc-99e51ffb44f1");
                public static readonly Nortavex.Business.Constants.RegistryInfoString EmailBackupDirectory = new Nortavex.Business.Constants.RegistryInfoString("a96ae1d6-f463-4b18-be33-4b9d362b9b5d");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean BackupImportedEmails = new Nortavex.Business.Constants.RegistryInfoBoolean("20c45330-cd8e-407c-b939-7508fdc29fab");
                public static readonly Nortavex.Business.Constants.RegistryInfoString EmailDomains = new Nortavex.Business.Constants.RegistryInfoString("3437039d-6cc4-47db-8991-4441f4449872");
                /// <summary>
                /// Int32 reader: "25" gives 25, while "25.5" or "25 MB" throws
                /// InvalidOperationException.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MaxEmailSizeInMB = new Nortavex.Business.Constants.RegistryInfoInt32("5da6128d-0998-4a11-bc90-f7dbf3fce15e");
                public static readonly Nortavex.Business.Constants.RegistryInfoString EmailAutoReplyPrefix = new Nortavex.Business.Constants.RegistryInfoString("e78cf0a5-ad54-49bf-9114-c1eeb3e36ff4");
                public static readonly Nortavex.Business.Constants.RegistryInfoString DefaultSmtpServer = new Nortavex.Business.Constants.RegistryInfoString("93a13394-775c-40f0-ace7-e5712a7293cf");
                /// <summary>
                /// Seconds as a whole number, parsed on each read: "30" gives 30, and "30s" throws
                /// InvalidOperationException.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 Pop3TimeoutInSeconds = new Nortavex.Business.Constants.RegistryInfoInt32("acab577c-bf7f-4074-b1e0-6c0632ab2691");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 Pop3PullPeriodInSeconds = new Nortavex.Business.Constants.RegistryInfoInt32("89c76703-2131-449c-82c2-f75ec198cec2");
                public static readonly Nortavex.Business.Constants.RegistryInfoString DeliveryNotificationFailureSender = new Nortavex.Business.Constants.RegistryInfoString("47a07756-e8cd-4eec-b68e-fd3e57dc3c34");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 ExplorerEmailIdentifiersNumber = new Nortavex.Business.Constants.RegistryInfoInt32("fb8057f4-0c15-44b4-a4b6-3558d3380c55");
                /// <summary>
                /// UseThrottleGeneration and the two Int32 entries after it are independent
                /// settings. Nothing here relates their values, so a true flag alongside an empty
                /// block size that reads as 0 is possible.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean UseThrottleGeneration = new Nortavex.Business.Constants.RegistryInfoBoolean("bc15653b-a79e-4d0e-ac9e-ca62da659001");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 GenerationDataBlockSize = new Nortavex.Business.Constants.RegistryInfoInt32("c8bedfb2-ab96-4084-828f-bd7b822cb9f2");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 GenerationObjectsPerCycle = new Nortavex.Business.Constants.RegistryInfoInt32("0e2c7bda-72ee-4d05-ba1d-a896ba358a89");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 EmailSendingDelaySeconds = new Nortavex.Business.Constants.RegistryInfoInt32("31b43b6f-a95e-4a69-b019-dba07ce6dd15");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MaxLengthActivityPreviewRemarks = new Nortavex.Business.Constants.RegistryInfoInt32("68c8c62c-0b14-45e5-ba71-d6361452d2c6");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 PhoneCallPopupTimeoutInSeconds = new Nortavex.Business.Constants.RegistryInfoInt32("0774e4df-6c80-42f9-a770-df6ad2ca1361");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ReceiveInternalPhoneCalls = new Nortavex.Business.Constants.RegistryInfoBoolean("e78d377b-4e93-4c1f-9b1e-e857832f67ca");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MissingCallProcessingTimeoutSeconds = new Nortavex.Business.Constants.RegistryInfoInt32("98749b1d-d9c0-42c0-9426-e5e458e4d421");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean CreateTaskForMissedCall = new Nortavex.Business.Constants.RegistryInfoBoolean("f6ea8e01-7c85-441b-8f10-a987a6c4c36d");
                /// <summary>
                /// Int32 reader with no range check: a stored "-3" parses and is returned as -3.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 OccurrenceGenerationLeadTimeDays = new Nortavex.Business.Constants.RegistryInfoInt32("ed732dd7-10d2-4c7e-89e0-bfdef9ff5578");
                /// <summary>
                /// Stores a GUID; ValueId yields 0 when the entry is empty.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultAppointmentSecurity = new Nortavex.Business.Constants.RegistryInfoItem("a2605b0a-0c85-4dca-ac3e-264577e2b635");
                /// <summary>
                /// Same pattern as DefaultAppointmentSecurity: ValueId gives 0 for an empty entry,
                /// otherwise the resolved id, looked up again on every read.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultNoteSecurity = new Nortavex.Business.Constants.RegistryInfoItem("06996a64-aeff-4564-ac7d-b4079279747b");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultTelephoneCallSecurity = new Nortavex.Business.Constants.RegistryInfoItem("2306787d-8c35-42da-9d03-358dde98ad96");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultTaskSecurity = new Nortavex.Business.Constants.RegistryInfoItem("0a87c867-47e7-4835-b679-b5029e21001e");
                /// <summary>
                /// Read once, during type initialisation of Common.Relations, to build
                /// AdditionalRelationGuidsWithRegistryValue.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString AdditionRelations = new Nortavex.Business.Constants.RegistryInfoString("6723f9bd-580d-4058-aa43-3bbc753245e8");
                /// <summary>
                /// Same field name as DocumentManagement.Registry.ServerArchivePath but a different
                /// registry GUID, so the two are independent settings.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString ServerArchivePath = new Nortavex.Business.Constants.RegistryInfoString("361fec29-7f19-46d7-a93d-00f870f74b7b");
            }
            public static class Views
            {
                public static readonly Nortavex.Business.Constants.Info EmployeeEmails = new Nortavex.Business.Constants.Info("fa8fa435-c417-4605-958e-e3e68a64b979");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Projects module.
        /// </summary>
        public static class Projects
        {
            /// <summary>
            /// Each field here is independent. Reading Project.Id resolves only Project and leaves
            /// the others unresolved until their own Id is read.
            /// </summary>
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info Project = new Nortavex.Business.Constants.Info("1168418a-e266-4552-8a26-d078a2a70027");
                public static readonly Nortavex.Business.Constants.Info ContinuousProject = new Nortavex.Business.Constants.Info("a44142fc-d168-46d4-9f34-3735b205ecd2");
                public static readonly Nortavex.Business.Constants.Info ConstructionProject = new Nortavex.Business.Constants.Info("d684ebf1-703a-426f-af53-fdc9d88502f2");
                public static readonly Nortavex.Business.Constants.Info Campaign = new Nortavex.Business.Constants.Info("1423b7f1-1c49-4c93-be24-84dae6a0a1eb");
                public static readonly Nortavex.Business.Constants.Info Opportunity = new Nortavex.Business.Constants.Info("4023bdc4-287d-432b-9752-2ddb45320d93");
                public static readonly Nortavex.Business.Constants.Info ProjectMember = new Nortavex.Business.Constants.Info("4dbffba9-d2f6-4020-bf47-0510ee865300");
                public static readonly Nortavex.Business.Constants.Info ProjectPartner = new Nortavex.Business.Constants.Info("eda00b2d-aa00-44a7-a1ed-9ad6198c34bb");
                public static readonly Nortavex.Business.Constants.Info ProjectPartnerType = new Nortavex.Business.Constants.Info("c60a3a5a-3e58-4abc-95ab-9f22fe8b8faf");
                public static readonly Nortavex.Business.Constants.Info CampaignTarget = new Nortavex.Business.Constants.Info("aae6b2b6-9c18-4229-8b64-14937e2a6084");
                public static readonly Nortavex.Business.Constants.Info CampaignSubscriber = new Nortavex.Business.Constants.Info("65bf34e1-dbf0-47eb-8361-f0dc1b032776");
                public static readonly Nortavex.Business.Constants.Info ConvertToNewsletterWizard = new Nortavex.Business.Constants.Info("7428cdaf-c1b5-4fe6-b045-f932c6c20301");
                public static readonly Nortavex.Business.Constants.Info ProjectsOverview = new Nortavex.Business.Constants.Info("89a6e74d-dcca-4b3d-a404-4959af059680");
                public static readonly Nortavex.Business.Constants.Info OpportunitiesOverview = new Nortavex.Business.Constants.Info("0fc62aa5-2304-41fb-91be-446c173728d2");
                public static readonly Nortavex.Business.Constants.Info ProjectFoldersOverview = new Nortavex.Business.Constants.Info("81336ce6-adaf-44fd-8ef0-db421207beda");
                public static readonly Nortavex.Business.Constants.Info ProjectStatus = new Nortavex.Business.Constants.Info("efe3f17c-3698-4bc2-afa0-fbec9ce9b385");
                public static readonly Nortavex.Business.Constants.Info CampaignStatus = new Nortavex.Business.Constants.Info("b1d4db87-ba6c-4eb5-b357-80c253bf8444");
                public static readonly Nortavex.Business.Constants.Info OpportunityStatus = new Nortavex.Business.Constants.Info("860e31cc-49c6-452f-ae79-f907d7c09d3d");
                public static readonly Nortavex.Business.Constants.Info WorkPackageStatus = new Nortavex.Business.Constants.Info("0b59e322-c422-4954-be87-f39624f43617");
                public static readonly Nortavex.Business.Constants.Info ProjectGroup = new Nortavex.Business.Constants.Info("0f76e772-2cb0-49d6-815d-e0db79e197a8");
                public static readonly Nortavex.Business.Constants.Info ProjectMainGroup = new Nortavex.Business.Constants.Info("8100988b-e395-4cd3-aa66-6432ed64fe35");
                public static readonly Nortavex.Business.Constants.Info CampaignTargetStatus = new Nortavex.Business.Constants.Info("cc4f03a5-eca2-43f1-bc7f-73b4c550f415");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormat = new Nortavex.Business.Constants.Info("644b7641-68d7-4246-ad76-1f52fc1d1253");
                public static readonly Nortavex.Business.Constants.Info InvoicingRuleUponCompletion = new Nortavex.Business.Constants.Info("1e0cea98-6f49-4a81-9de8-85cb8878b737");
                public static readonly Nortavex.Business.Constants.Info InvoicingRulePeriodical = new Nortavex.Business.Constants.Info("4dbbc2b9-5bbb-43d1-aee8-2aad583c3c54");
                public static readonly Nortavex.Business.Constants.Info InvoicingRuleScheduled = new Nortavex.Business.Constants.Info("76af4e1d-614a-4614-9814-b7063f077e2c");
                public static readonly Nortavex.Business.Constants.Info ProjectTerms = new Nortavex.Business.Constants.Info("863facc2-040a-488a-b519-cbbc36ca6a7d");
            }
            /// <summary>
            /// Common.Relations.AdditionalRelationGuids reads Projects.Groups.Projects.Guid; that
            /// reads text only and does not resolve the group's id. Within Groups, the simple name
            /// Projects means that field, not the enclosing class.
            /// </summary>
            public static class Groups
            {
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo SubProjects = new Nortavex.Business.Constants.BusinessObjectGroupInfo("a048a3b5-f60a-44be-92ac-c4724e9b73b9");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Projects = new Nortavex.Business.Constants.BusinessObjectGroupInfo("37fb636f-8d25-44f6-ac07-ca80c335963e");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo WorkPackages = new Nortavex.Business.Constants.BusinessObjectGroupInfo("41b15e4b-6c18-4ff3-a376-4d335ce94839");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CampaignTargetAccounts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("174a85f2-6e66-4d12-94e2-4045393145e9");
            }
            /// <summary>
            /// The opportunity and project status GUIDs below are written in upper case and passed
            /// to GetItemIDbyGUID exactly so. The only case-insensitive GUID comparison in this
            /// file is in IsMember(string).
            /// </summary>
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatInfomanager = new Nortavex.Business.Constants.Info("1f11008d-fcba-4956-9b56-4551f2bbc781");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatBaublatt = new Nortavex.Business.Constants.Info("b5628179-bae1-40dc-ac91-dec5361030c1");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatBindexis = new Nortavex.Business.Constants.Info("cc8e4429-da39-49c7-8ce5-f05f64e00cc0");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatiBau = new Nortavex.Business.Constants.Info("cb19802e-ce96-4a0f-aec3-e86112da73b2");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatOlmero = new Nortavex.Business.Constants.Info("f788c376-099b-45f6-984f-95ec97960cd1");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatBindexisNew = new Nortavex.Business.Constants.Info("c3b14e2b-1ac5-4ae6-a091-6237e72f1d16");
                public static readonly Nortavex.Business.Constants.Info ConstructionProjectImportFormatOlmeroNew = new Nortavex.Business.Constants.Info("2ce1f8da-6692-452d-9008-4cbf4f730c25");
                public static readonly Nortavex.Business.Constants.Info OpportunityStatusSuspected = new Nortavex.Business.Constants.Info("6FB57196-156B-44D9-8539-C561229E06DE");
                public static readonly Nortavex.Business.Constants.Info OpportunityStatusAnalysis = new Nortavex.Business.Constants.Info("4873B1F0-2BC4-448E-A6AF-FCEFFF91CA64");
                public static readonly Nortavex.Business.Constants.Info OpportunityStatusOffer = new Nortavex.Business.Constants.Info("CBD8BB89-5DCF-4C70-8D89-591E2A0FDABD");
                public static readonly Nortavex.Business.Constants.Info OpportunityStatusPostponed = new Nortavex.Business.Constants.Info("C01DABD7-E57D-4FAB-B107-5B821418BD75");
                public static readonly Nortavex.Business.Constants.Info OpportunityStatusCompleted = new Nortavex.Business.Constants.Info("8E1F774B-6612-409E-AE51-422D5A1A5D5C");
                public static readonly Nortavex.Business.Constants.Info InvoicingRecurrencePatternMonth = new Nortavex.Business.Constants.Info("e08190d7-2821-46ad-a178-d581d75d16da");
                public static readonly Nortavex.Business.Constants.Info InvoicingRecurrencePatternQuarter = new Nortavex.Business.Constants.Info("a44a0341-0a9e-4c57-bc4d-2ade0ce547ac");
                public static readonly Nortavex.Business.Constants.Info InvoicingRecurrencePatternHalfYear = new Nortavex.Business.Constants.Info("3713cf32-3fce-4b39-afc5-0721b8ed787b");
                public static readonly Nortavex.Business.Constants.Info InvoicingRecurrencePatternYear = new Nortavex.Business.Constants.Info("f93a4db1-499d-41d7-ac9e-f3058a999b70");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusNotStarted = new Nortavex.Business.Constants.Info("13CEAADE-28B6-4922-9AFD-6566266B7354");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusInClarification = new Nortavex.Business.Constants.Info("DE51E22B-48A1-430D-A28B-B519C10BAD4F");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusOffer = new Nortavex.Business.Constants.Info("950354C3-E068-4F64-AE35-D20697FD4B04");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusInProcess = new Nortavex.Business.Constants.Info("68EFD7A0-4212-4EFC-92FB-044A4D754BAD");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusCompleted = new Nortavex.Business.Constants.Info("72A237C8-E5EC-4B3E-BAF2-77371C7FE6BC");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusPostponed = new Nortavex.Business.Constants.Info("A348FF33-FF82-4433-BFE2-FCA7BF3C134F");
                public static readonly Nortavex.Business.Constants.Info ProjectStatusCancelled = new Nortavex.Business.Constants.Info("868E55CE-3C4C-4E8E-A5F8-4113F6CA0E90");
                public static readonly Nortavex.Business.Constants.Info ProjectTaskStatusNotStarted = new Nortavex.Business.Constants.Info("D979DE47-E425-4F1E-BE8F-338C43A2762A");
                public static readonly Nortavex.Business.Constants.Info ProjectTaskStatusInProcess0Percent = new Nortavex.Business.Constants.Info("486803D9-EDA9-4797-BA3D-44D64096F9EE");
                public static readonly Nortavex.Business.Constants.Info ProjectTaskStatusWaitingForCompletion = new Nortavex.Business.Constants.Info("8E1392CF-D6A4-4555-93A8-BC0CC95C4B18");
                public static readonly Nortavex.Business.Constants.Info ProjectTaskStatusPostponed = new Nortavex.Business.Constants.Info("6D75D422-A00A-4384-80C6-54D2F993F7DA");
                public static readonly Nortavex.Business.Constants.Info ProjectTaskStatusCompleted = new Nortavex.Business.Constants.Info("D5712F75-045B-4051-BD93-C03CD837DE2B");
                public static readonly Nortavex.Business.Constants.Info ProjectTaskStatusRejected = new Nortavex.Business.Constants.Info("30B5F724-26B5-4D36-B0F3-C008C0382F5C");
            }
            /// <summary>
            /// The wrapper types are mixed. ExplorerProjectIdentifiersNumber and
            /// PendingCampaignSubscriptionsTimeoutDays parse with Int32.Parse on each read. The
            /// four item entries return a resolved id from ValueId, or 0 when empty.
            /// </summary>
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 ExplorerProjectIdentifiersNumber = new Nortavex.Business.Constants.RegistryInfoInt32("ace8d832-a72f-4e57-8d02-113839de3e09");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem ConstructionProjectImportIdentifierCrb = new Nortavex.Business.Constants.RegistryInfoItem("eec50c1a-066a-47d2-9271-b682f69b3256");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem ConstructionProjectImportIdentifierGa = new Nortavex.Business.Constants.RegistryInfoItem("379f8e2f-a3ce-4426-9a38-1d4e3cafbaf1");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem ConstructionProjectImportFormatUserDefault = new Nortavex.Business.Constants.RegistryInfoItem("22f61812-1354-4661-818c-180b849dfa8a");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem ConstructionProjectImportDefaultTeam = new Nortavex.Business.Constants.RegistryInfoItem("312fb240-a902-44dc-8e5e-2457c9c000e8");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 PendingCampaignSubscriptionsTimeoutDays = new Nortavex.Business.Constants.RegistryInfoInt32("deaa05cd-151d-4641-a0a2-529c861f9216");
            }
            public static class Views
            {
                public static readonly Nortavex.Business.Constants.Info ProjectFolders = new Nortavex.Business.Constants.Info("6dd8ca06-755e-475b-b0a9-a47700d7728e");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Products module.
        /// </summary>
        public static class Products
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info BillOfMaterials = new Nortavex.Business.Constants.Info("6547eb1b-205a-4049-bed4-16413fe25f28");
                public static readonly Nortavex.Business.Constants.Info BillOfMaterialsItem = new Nortavex.Business.Constants.Info("3dd17269-8cfc-4d3f-91ff-63ca2a3cf7bb");
                public static readonly Nortavex.Business.Constants.Info AssemblyOrder = new Nortavex.Business.Constants.Info("cd665ae5-aa06-4402-b7fe-d2f8943d05ca");
                public static readonly Nortavex.Business.Constants.Info AssemblyOrderLine = new Nortavex.Business.Constants.Info("8df7a87b-a9b4-4c5e-a724-240f45e936d6");
                public static readonly Nortavex.Business.Constants.Info QuantityUnit = new Nortavex.Business.Constants.Info("21a18e26-5020-42ca-87f4-077388c1c702");
                public static readonly Nortavex.Business.Constants.Info VariantProduct = new Nortavex.Business.Constants.Info("6c0f577e-43c8-41a5-9e21-507dec6a7e98");
                public static readonly Nortavex.Business.Constants.Info Variant = new Nortavex.Business.Constants.Info("1d825345-757b-4da8-8c50-751924548817");
                public static readonly Nortavex.Business.Constants.Info Product = new Nortavex.Business.Constants.Info("c52594a8-78a0-48d2-b489-ab7290013dfa");
                public static readonly Nortavex.Business.Constants.Info ExpenseProduct = new Nortavex.Business.Constants.Info("7ba8dc45-8087-4c72-95f0-41b8c641fcbe");
                public static readonly Nortavex.Business.Constants.Info ServiceProduct = new Nortavex.Business.Constants.Info("911abd4b-1aef-4adc-946a-ce0ad6e44b18");
                public static readonly Nortavex.Business.Constants.Info ProductGroup = new Nortavex.Business.Constants.Info("492427f0-26e3-4e40-ad59-19716bbb4af9");
                public static readonly Nortavex.Business.Constants.Info ProductMainGroup = new Nortavex.Business.Constants.Info("9728e61f-5173-4b92-9045-3f5f16768021");
                public static readonly Nortavex.Business.Constants.Info ProductsOverview = new Nortavex.Business.Constants.Info("17ccf713-24a4-4eee-87ea-cc99953f686e");
                public static readonly Nortavex.Business.Constants.Info ProductFoldersOverview = new Nortavex.Business.Constants.Info("be9d5267-d0cc-4d1e-96a7-fd82c250ab29");
                public static readonly Nortavex.Business.Constants.Info ProductSalesPrice = new Nortavex.Business.Constants.Info("d29e7a23-724a-4dc0-8a69-ce3b3c77e880");
                public static readonly Nortavex.Business.Constants.Info AccountSalesPrice = new Nortavex.Business.Constants.Info("92dce421-6c79-4fe2-a8b7-6e53e048b2eb");
                public static readonly Nortavex.Business.Constants.Info ProductSalesDiscount = new Nortavex.Business.Constants.Info("7f609742-9636-433a-855f-8e2004c391b1");
                public static readonly Nortavex.Business.Constants.Info ProductAccountGroupSalesDiscount = new Nortavex.Business.Constants.Info("9f83026d-64c5-48e6-b2b6-658374778c78");
                public static readonly Nortavex.Business.Constants.Info ProductGroupSalesDiscount = new Nortavex.Business.Constants.Info("15a23b30-24a0-4f20-bab9-759577cbecb4");
                public static readonly Nortavex.Business.Constants.Info AccountGroupSalesDiscount = new Nortavex.Business.Constants.Info("c491627e-0784-4574-a515-70848bf99640");
                public static readonly Nortavex.Business.Constants.Info ProductGroupPurchaseDiscount = new Nortavex.Business.Constants.Info("1a6589c3-4312-4fcf-bbb3-c04aeefce984");
                public static readonly Nortavex.Business.Constants.Info ProductPurchaseDiscount = new Nortavex.Business.Constants.Info("ddb10765-b7ee-45d1-aead-f63ba6757cd6");
                public static readonly Nortavex.Business.Constants.Info ProductPurchasePrice = new Nortavex.Business.Constants.Info("f33c83ff-4218-4988-986a-baaecdd92755");
                public static readonly Nortavex.Business.Constants.Info AccountPurchasePrice = new Nortavex.Business.Constants.Info("823573d3-f205-41ce-8379-f033a38a104b");
                public static readonly Nortavex.Business.Constants.Info ProductReference = new Nortavex.Business.Constants.Info("fe9af5a8-abbb-48ae-9733-6ca3d460f726");
                public static readonly Nortavex.Business.Constants.Info SupplierRelation = new Nortavex.Business.Constants.Info("7c5b1469-dffa-403d-8ef6-a6b96958d963");
                public static readonly Nortavex.Business.Constants.Info CustomerRelation = new Nortavex.Business.Constants.Info("363d3416-6840-4bf1-ad54-9a54e65b648a");
                public static readonly Nortavex.Business.Constants.Info UpdateSalesPricesWizard = new Nortavex.Business.Constants.Info("7b747cd1-8ece-4195-9f90-431a6319a46e");
                public static readonly Nortavex.Business.Constants.Info UpdatePurchasePricesWizard = new Nortavex.Business.Constants.Info("39c09dd7-347d-4413-9685-2cbe960f0c09");
            }
            public static class Groups
            {
                /// <summary>
                /// Products and ProductVariants appear in Common.Relations.AdditionalRelationGuids
                /// by their Guid text; ProductsAndVariants and the price and discount groups do
                /// not.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Products = new Nortavex.Business.Constants.BusinessObjectGroupInfo("a91394fa-4495-4c0a-9f1b-fbd334ddeefe");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ProductsAndVariants = new Nortavex.Business.Constants.BusinessObjectGroupInfo("ccb2daa1-c3e0-49d6-8123-31a97c087e96");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ProductVariants = new Nortavex.Business.Constants.BusinessObjectGroupInfo("0490015d-86a2-4c5a-9d60-f784e0a560e8");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo SalesPricesAndDiscounts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("9fb53433-dcb2-4d34-8308-d85ee9896f60");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo SalesDiscounts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("6b5f86b7-37cc-4042-8bd6-df7985a94f4f");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PurchaseDiscounts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("dcb6f91d-e129-4a6d-929c-3ce622671f73");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ServiceProducts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("daca4414-21f8-43bc-b0c5-f821ca64bac1");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo SalesPrices = new Nortavex.Business.Constants.BusinessObjectGroupInfo("df44eeac-5904-413d-86ff-0393299f982a");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PurchasePrices = new Nortavex.Business.Constants.BusinessObjectGroupInfo("d1385d53-9ffc-485a-99cb-b223348e4119");
            }
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info AssemblyOrderStatusEditing = new Nortavex.Business.Constants.Info("37d28642-51a8-4ecf-ac1f-e77bd4d774d1");
                public static readonly Nortavex.Business.Constants.Info AssemblyOrderStatusPacking = new Nortavex.Business.Constants.Info("14c85b3e-5c31-469c-91ec-c9467020eee6");
                public static readonly Nortavex.Business.Constants.Info AssemblyOrderStatusClosed = new Nortavex.Business.Constants.Info("9f292598-193f-4eb5-841e-f60b64712ec6");
                public static readonly Nortavex.Business.Constants.Info AssemblyOrderStatusDeleted = new Nortavex.Business.Constants.Info("28b63885-176a-4715-8135-fdd3d24dbcb8");
                public static readonly Nortavex.Business.Constants.Info ProductReferenceTypeOption = new Nortavex.Business.Constants.Info("3f1b44d6-cbe7-4aab-a86a-eede5611f696");
                public static readonly Nortavex.Business.Constants.Info ProductReferenceTypeSuccessor = new Nortavex.Business.Constants.Info("b5f29374-375d-420d-bc29-b0a2990e3e4a");
                public static readonly Nortavex.Business.Constants.Info ProductReferenceTypePredecessor = new Nortavex.Business.Constants.Info("112e39c1-b0e8-45b9-8c6e-127e011ee3cf");
                public static readonly Nortavex.Business.Constants.Info ProductReferenceTypeDependsOn = new Nortavex.Business.Constants.Info("aff8c539-b65d-4484-8a35-543b509b1901");
                public static readonly Nortavex.Business.Constants.Info ProductReferenceTypeAlternative = new Nortavex.Business.Constants.Info("0a8f51c9-2b56-428c-8b52-23d13a689196");
                public static readonly Nortavex.Business.Constants.Info ServiceProductServiceTypeStandard = new Nortavex.Business.Constants.Info("5a2b241d-c064-41e6-a5c9-b87aabad91d8");
            }
            /// <summary>
            /// IgnoreServiceProductsInBomPurchasePriceCalculation goes through
            /// RegistryEntryBoolean, while ExplorerProductIdentifiersNumber is parsed here with
            /// Int32.Parse, so the two fail differently on malformed data.
            /// </summary>
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 ExplorerProductIdentifiersNumber = new Nortavex.Business.Constants.RegistryInfoInt32("ac7b36f5-776b-4d5f-aa1b-ccff5ba71aa5");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean IgnoreServiceProductsInBomPurchasePriceCalculation = new Nortavex.Business.Constants.RegistryInfoBoolean("c069228c-8e74-4167-9e42-40e0b23c4237");
            }
            public static class Views
            {
                public static readonly Nortavex.Business.Constants.Info ProductFolders = new Nortavex.Business.Constants.Info("44e174af-1bda-4c8a-acb3-9a1e45562be7");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Warehouse module.
        /// </summary>
        public static class Warehouse
        {
            public static class Objects
            {
                /// <summary>
                /// Inside Objects the simple name Warehouse now means this field, so code in this
                /// class must write Constants.Warehouse to reach the enclosing class.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Warehouse = new Nortavex.Business.Constants.Info("447013a0-736b-4726-b1c9-d9bd7a97e1fa");
                /// <summary>
                /// Upper-case GUID text, stored and passed to the lookup as written.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info StandartWarehouse = new Nortavex.Business.Constants.Info("8846419F-84AB-4934-B78D-8CEF52184ACB");
                public static readonly Nortavex.Business.Constants.Info Demand = new Nortavex.Business.Constants.Info("66c94855-c8b0-4d1c-a9bd-0e6f43237f64");
                public static readonly Nortavex.Business.Constants.Info DemandCalculation = new Nortavex.Business.Constants.Info("94f26064-4029-465e-acfd-ad77aa1d8d4b");
                public static readonly Nortavex.Business.Constants.Info ProductDispositionMethod = new Nortavex.Business.Constants.Info("15fd370e-49af-4a18-9725-86a86b31d4e5");
                public static readonly Nortavex.Business.Constants.Info WarehousePlace = new Nortavex.Business.Constants.Info("41420443-f8d1-4a7d-b1cf-e5035d3f4118");
                public static readonly Nortavex.Business.Constants.Info WarehouseItem = new Nortavex.Business.Constants.Info("ac8193bb-3f2e-4c0d-b046-376cefe43d85");
                public static readonly Nortavex.Business.Constants.Info PriceCalculationMethod = new Nortavex.Business.Constants.Info("5f19d51e-c432-47f4-9493-814cd1af73ee");
                public static readonly Nortavex.Business.Constants.Info PackingOnPosWizard = new Nortavex.Business.Constants.Info("6c3f3735-0342-4d31-bb55-f2af6cca66ae");
                public static readonly Nortavex.Business.Constants.Info PackingProposalConfirmationDialog = new Nortavex.Business.Constants.Info("6505d878-d5aa-41c4-85cb-e7f83ca84254");
            }
            public static class Groups
            {
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo WarehouseItems = new Nortavex.Business.Constants.BusinessObjectGroupInfo("87d62c70-a7f5-4dee-9245-78cf191ed2da");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Warehouses = new Nortavex.Business.Constants.BusinessObjectGroupInfo("4688e3a4-05b2-4e5e-9368-0048a6041493");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo GoodIssues = new Nortavex.Business.Constants.BusinessObjectGroupInfo("6e68e956-f2a1-4a6e-a1c9-0a0d5ad2a425");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Arrivals = new Nortavex.Business.Constants.BusinessObjectGroupInfo("c6d17bd5-93de-4754-9487-37f855768e86");
            }
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info WarehouseItemStatusAvailable = new Nortavex.Business.Constants.Info("a5ae5899-5495-4934-9618-51565742b1b8");
                public static readonly Nortavex.Business.Constants.Info WarehouseItemStatusControl = new Nortavex.Business.Constants.Info("ec94b45b-821a-4408-bfa9-96d5b5e53a11");
                public static readonly Nortavex.Business.Constants.Info WarehouseItemStatusDelivered = new Nortavex.Business.Constants.Info("68c1a029-b8ae-45bd-b2c7-ef910461b5e6");
                public static readonly Nortavex.Business.Constants.Info WarehouseItemStatusManuallyIssued = new Nortavex.Business.Constants.Info("7b993d00-5e9e-4f58-b525-bd89c66a3ac4");
                public static readonly Nortavex.Business.Constants.Info DemandTypeOrderPoint = new Nortavex.Business.Constants.Info("0178b91c-2c6f-4b4e-ace0-3aeb4866ffcb");
                public static readonly Nortavex.Business.Constants.Info DemandTypeManual = new Nortavex.Business.Constants.Info("5bfe1f66-7c91-4888-885a-c4242c660244");
                public static readonly Nortavex.Business.Constants.Info DemandTypeSalesOrder = new Nortavex.Business.Constants.Info("c22dda28-48c6-416e-bbed-570ab5c0fe2f");
                public static readonly Nortavex.Business.Constants.Info DemandTypeAssemblyOrder = new Nortavex.Business.Constants.Info("9866e74f-164d-415a-b2b3-9936969cce57");
                public static readonly Nortavex.Business.Constants.Info DemandStatusInProcess = new Nortavex.Business.Constants.Info("3409b078-df0f-4c31-9d4c-f1c82fb2a2df");
                public static readonly Nortavex.Business.Constants.Info DemandStatusReleased = new Nortavex.Business.Constants.Info("2eef1014-b271-4339-8847-1032f8d1310e");
                public static readonly Nortavex.Business.Constants.Info DemandStatusOrdered = new Nortavex.Business.Constants.Info("ac4f37e1-f6e6-4b95-a108-d83d63f4acc1");
                public static readonly Nortavex.Business.Constants.Info DemandStatusDeleted = new Nortavex.Business.Constants.Info("6c90012a-72b5-49f7-a846-216ab5aea962");
                public static readonly Nortavex.Business.Constants.Info ProductDispositionMethodOrderPoint = new Nortavex.Business.Constants.Info("cb358774-25c8-4d53-baff-e24d9139bd15");
                public static readonly Nortavex.Business.Constants.Info PriceCalculationLastArrival = new Nortavex.Business.Constants.Info("97191d49-a724-4d80-aca0-c53b44e463cd");
                public static readonly Nortavex.Business.Constants.Info PriceCalculationAveragePurchasePrice = new Nortavex.Business.Constants.Info("c17aeed4-dbd5-405a-99db-a426cfe94b2e");
                public static readonly Nortavex.Business.Constants.Info PriceCalculationProductPurchasePrice = new Nortavex.Business.Constants.Info("b32e5754-a22b-4fba-94ee-55885853bb8b");
            }
            /// <summary>
            /// Both entries are booleans read from the portal on each access, so a registry change
            /// is seen on the next read.
            /// </summary>
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean CloseDeliveryNoteOnShipping = new Nortavex.Business.Constants.RegistryInfoBoolean("358c9978-3c84-4e09-8777-00597b1989e8");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean SuppressDemandGenerationOnSalesOrderRelease = new Nortavex.Business.Constants.RegistryInfoBoolean("b5fc0e53-2632-426c-8a01-9f69d83110d6");
            }
            public static class Jobs
            {
                /// <summary>
                /// A const string, inlined into callers at compile time; changing it requires
                /// recompiling them.
                /// </summary>
                public const string CalculateDemands = "CalculateDemands";
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Sales module.
        /// </summary>
        public static class Sales
        {
            /// <summary>
            /// Property names of the sales target objects, as the tables name their columns.
            /// </summary>
            public static class Fields
            {
                public static class SalesTarget
                {
                    public const string SalesTarget_Name = "SalesTarget_Name";
                    public const string SalesTarget_Company_ID = "SalesTarget_Company_ID";
                    public const string SalesTarget_DateFrom = "SalesTarget_DateFrom";
                    public const string SalesTarget_DateTo = "SalesTarget_DateTo";
                    public const string SalesTarget_Status_Dimension_ID = "SalesTarget_Status_Dimension_ID";
                    public const string SalesTargetItem_ID = "SalesTargetItem_ID";
                    public const string Filter_DateFrom = "Filter_DateFrom";
                    public const string Filter_DateTo = "Filter_DateTo";
                    public const string Filter_Personnel_ID = "Filter_Personnel_ID";
                    public const string Runtime_AggregateByEmployee = "Runtime_AggregateByEmployee";
                    public const string Runtime_Currency_ID = "Runtime_Currency_ID";
                    public const string Runtime_DateFrom = "Runtime_DateFrom";
                    public const string Runtime_DateTo = "Runtime_DateTo";
                }

                public static class SalesTargetItem
                {
                    public const string SalesTargetItem_Status_Dimension_ID = "SalesTargetItem_Status_Dimension_ID";
                }

                public static class SalesTargetItemPersonnel
                {
                    public const string SalesTargetItemPersonnel_SalesTargetItem_ID = "SalesTargetItemPersonnel_SalesTargetItem_ID";
                    /// <summary>
                    /// Twelve monthly constants from Jan to Dec, followed by a total. Nothing here
                    /// computes the total or checks it against the months.
                    /// </summary>
                    public const string SalesTargetItemPersonnel_AmountJanCC = "SalesTargetItemPersonnel_AmountJanCC";
                    public const string SalesTargetItemPersonnel_AmountFebCC = "SalesTargetItemPersonnel_AmountFebCC";
                    public const string SalesTargetItemPersonnel_AmountMarCC = "SalesTargetItemPersonnel_AmountMarCC";
                    public const string SalesTargetItemPersonnel_AmountAprCC = "SalesTargetItemPersonnel_AmountAprCC";
                    public const string SalesTargetItemPersonnel_AmountMayCC = "SalesTargetItemPersonnel_AmountMayCC";
                    public const string SalesTargetItemPersonnel_AmountJunCC = "SalesTargetItemPersonnel_AmountJunCC";
                    public const string SalesTargetItemPersonnel_AmountJulCC = "SalesTargetItemPersonnel_AmountJulCC";
                    public const string SalesTargetItemPersonnel_AmountAugCC = "SalesTargetItemPersonnel_AmountAugCC";
                    public const string SalesTargetItemPersonnel_AmountSepCC = "SalesTargetItemPersonnel_AmountSepCC";
                    public const string SalesTargetItemPersonnel_AmountOctCC = "SalesTargetItemPersonnel_AmountOctCC";
                    public const string SalesTargetItemPersonnel_AmountNovCC = "SalesTargetItemPersonnel_AmountNovCC";
                    public const string SalesTargetItemPersonnel_AmountDecCC = "SalesTargetItemPersonnel_AmountDecCC";
                    public const string SalesTargetItemPersonnel_AmountTotalCC = "SalesTargetItemPersonnel_AmountTotalCC";
                }
            }

            /// <summary>
            /// Control names of the sales target layouts (value = name, as the fields above).
            /// </summary>
            public static class Controls
            {
                public static class SalesTargets
                {
                    public const string TreeGridBudgetCalculation = "TreeGridBudgetCalculation";
                    public const string TreeGridDetails = "TreeGridDetails";
                    public const string ButtonDistributeAmount = "ButtonDistributeAmount";
                    public const string ButtonCalcSum = "ButtonCalcSum";
                }
            }

            /// <summary>
            /// Properties of sales documents and their items.
            /// </summary>
            public static class Properties
            {
                /// <summary>
                /// PropertyNameInfo objects rather than const strings. They are created once when
                /// Sales.Properties initialises and compare by reference, so two properties are the
                /// same only when their Name strings match.
                /// </summary>
                public static readonly PropertyNameInfo DocumentStatusDimensionId = new PropertyNameInfo("SalesDocument_Status_Dimension_ID");
                public static readonly PropertyNameInfo DocumentEditStatusDimensionId = new PropertyNameInfo("SalesDocument_Edit_Status_Dimension_ID");
                /// <summary>
                /// Built from the CustomerServices.Fields const, so both always hold the same text.
                /// Because the source is a const, this needs no initialisation of CustomerServices.
                /// </summary>
                public static readonly PropertyNameInfo ItemId = new PropertyNameInfo(CustomerServices.Fields.SalesDocumentItem_ID);
                public static readonly PropertyNameInfo ItemDocumentId = new PropertyNameInfo(CustomerServices.Fields.SalesDocumentItem_SalesDocument_ID);
                /// <summary>
                /// Written as a literal, unlike ItemId, ItemDocumentId and ItemNodeOrder, so it
                /// does not follow later edits to CustomerServices.Fields.
                /// </summary>
                public static readonly PropertyNameInfo ItemParentItemId = new PropertyNameInfo("SalesDocumentItem_Parent_SalesDocumentItem_ID");
                public static readonly PropertyNameInfo ItemNodeOrder = new PropertyNameInfo(CustomerServices.Fields.SalesDocumentItem_NodeOrder);
            }
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info Contract = new Nortavex.Business.Constants.Info("e90fcafb-d9c3-4dd9-b7ba-af73799dece6");
                public static readonly Nortavex.Business.Constants.Info VersionedContract = new Nortavex.Business.Constants.Info("455dd626-fbce-4aff-80e1-fe7c2958f45f");
                public static readonly Nortavex.Business.Constants.Info ContractVersion = new Nortavex.Business.Constants.Info("f557b535-29d6-4574-9ab9-ac5b3937e2d3");
                public static readonly Nortavex.Business.Constants.Info SelectDifferentialInvoicePeriodDialog = new Nortavex.Business.Constants.Info("eeb2e3c8-6d7f-44a0-8c6d-4b6cbe790349");
                public static readonly Nortavex.Business.Constants.Info ContractInvoicingPeriod = new Nortavex.Business.Constants.Info("53e433c4-d00c-4d10-b2fa-0a9cc066b4ab");
                public static readonly Nortavex.Business.Constants.Info CreateContractVersionDialog = new Nortavex.Business.Constants.Info("90e696b2-533a-4d62-82fb-6bf8a201d8b4");
                public static readonly Nortavex.Business.Constants.Info Payment = new Nortavex.Business.Constants.Info("7d4c451b-71bb-463c-92a6-94ddc3b08552");
                public static readonly Nortavex.Business.Constants.Info ReductionOfRevenues = new Nortavex.Business.Constants.Info("e6084b26-53e8-4e2e-a647-09248e33efd7");
                public static readonly Nortavex.Business.Constants.Info Reminder = new Nortavex.Business.Constants.Info("39a77239-58ba-4f2e-938b-7bedee2f7440");
                public static readonly Nortavex.Business.Constants.Info ReminderItem = new Nortavex.Business.Constants.Info("ef710e40-8318-4003-966c-73eabb370ede");
                public static readonly Nortavex.Business.Constants.Info ReminderType = new Nortavex.Business.Constants.Info("d5ee0214-28d0-4a3c-ba7d-609373f116cb");
                public static readonly Nortavex.Business.Constants.Info Packaging = new Nortavex.Business.Constants.Info("58a97097-04f4-4232-b497-8fdd4e694149");
                public static readonly Nortavex.Business.Constants.Info CreditNote = new Nortavex.Business.Constants.Info("f7bb890d-c2eb-4867-8e9f-09c36a11419e");
                public static readonly Nortavex.Business.Constants.Info Refund = new Nortavex.Business.Constants.Info("1edebacb-73c6-496c-9005-ac9ab9ac79f6");
                public static readonly Nortavex.Business.Constants.Info Order = new Nortavex.Business.Constants.Info("1acef6e3-dc4c-4fc3-8789-a2896089b74d");
                public static readonly Nortavex.Business.Constants.Info OrderList = new Nortavex.Business.Constants.Info("8a44c4bb-81af-4ff4-953f-f96da879fca8");
                public static readonly Nortavex.Business.Constants.Info DeliveryNote = new Nortavex.Business.Constants.Info("4bf5a123-8cee-46fa-b135-6c2ea558c3fc");
                public static readonly Nortavex.Business.Constants.Info DebtorLossOnExchange = new Nortavex.Business.Constants.Info("4e593b18-ed43-4dda-8f87-6b49ea30ce78");
                public static readonly Nortavex.Business.Constants.Info Quote = new Nortavex.Business.Constants.Info("eb55afa4-b8e9-4e7f-904a-01f8ed52baed");
                public static readonly Nortavex.Business.Constants.Info QuoteList = new Nortavex.Business.Constants.Info("0391548c-4a58-4c4d-8f41-20b85d79dc97");
                public static readonly Nortavex.Business.Constants.Info DebtorGainOnExchange = new Nortavex.Business.Constants.Info("7192d85d-db4d-43a1-a014-333d8a20bed3");
                public static readonly Nortavex.Business.Constants.Info Invoice = new Nortavex.Business.Constants.Info("7265cc81-e817-4790-a3eb-3a7a048498ce");
                public static readonly Nortavex.Business.Constants.Info AdditionalRevenue = new Nortavex.Business.Constants.Info("3a92e134-a980-4138-86fb-14b6e40e34d2");
                public static readonly Nortavex.Business.Constants.Info SupportRequestDeliveryNote = new Nortavex.Business.Constants.Info("521e0bdc-77cb-4375-b71e-34de145967a2");
                public static readonly Nortavex.Business.Constants.Info DocumentSettingsType = new Nortavex.Business.Constants.Info("242f5a89-b633-4388-916e-bc0dd81cde7b");
                public static readonly Nortavex.Business.Constants.Info PaymentOrder = new Nortavex.Business.Constants.Info("ab8b5f16-aa24-4589-adb7-5ae77d24db66");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderItem = new Nortavex.Business.Constants.Info("866d3546-2977-4fbd-8065-3efcb6384f2d");
                public static readonly Nortavex.Business.Constants.Info ProductLine = new Nortavex.Business.Constants.Info("2302b62e-6a2e-4d5c-b2de-599054c823e8");
                public static readonly Nortavex.Business.Constants.Info TextLine = new Nortavex.Business.Constants.Info("0c039906-b346-47de-9337-dc722dc7a5fe");
                public static readonly Nortavex.Business.Constants.Info SubtotalLine = new Nortavex.Business.Constants.Info("cca7a878-b47d-4e41-a2e5-b859a1147deb");
                public static readonly Nortavex.Business.Constants.Info DocumentDiscountLine = new Nortavex.Business.Constants.Info("02828481-72fe-4fc4-b90c-e6c9b03adcac");
                public static readonly Nortavex.Business.Constants.Info SubtotalDiscountLine = new Nortavex.Business.Constants.Info("d4dff730-df13-4574-a6c3-d61c80693d06");
                public static readonly Nortavex.Business.Constants.Info PageBreakLine = new Nortavex.Business.Constants.Info("2dba2c25-5469-44b1-8f3c-be8ebd1ea004");
                public static readonly Nortavex.Business.Constants.Info TransferToDeliveryNote = new Nortavex.Business.Constants.Info("b022002e-20e3-4ee6-8631-380e70156308");
                public static readonly Nortavex.Business.Constants.Info TransferToInvoice = new Nortavex.Business.Constants.Info("b87d536b-69f8-4030-8e86-c951f46383a9");
                public static readonly Nortavex.Business.Constants.Info SelectServices = new Nortavex.Business.Constants.Info("44a72a7c-eeae-4c1f-8726-c1e6169af49f");
                public static readonly Nortavex.Business.Constants.Info SelectServiceOrderItems = new Nortavex.Business.Constants.Info("bff73a0d-623d-4d5b-98ca-a2eae3a91244");
                public static readonly Nortavex.Business.Constants.Info TransferToExistingDeliveryNote = new Nortavex.Business.Constants.Info("d1d99666-28af-4959-919d-7ec31cbe135c");
                public static readonly Nortavex.Business.Constants.Info ElectronicPayment = new Nortavex.Business.Constants.Info("3563dc43-f900-431b-b713-ecb7d7ddb7db");
                public static readonly Nortavex.Business.Constants.Info RoutePlan = new Nortavex.Business.Constants.Info("0f468991-0c61-4203-89e0-f38d3fd960d4");
                public static readonly Nortavex.Business.Constants.Info RoutePlanItem = new Nortavex.Business.Constants.Info("e254803e-a6eb-409d-b2ea-9606d1a52916");
                public static readonly Nortavex.Business.Constants.Info SalesTrip = new Nortavex.Business.Constants.Info("0016c02b-0bdb-4b52-930a-31b9944d9149");
                public static readonly Nortavex.Business.Constants.Info SalesTripItem = new Nortavex.Business.Constants.Info("e8a85b49-52aa-4236-b744-1a3582b11a83");
                public static readonly Nortavex.Business.Constants.Info SalesTripList = new Nortavex.Business.Constants.Info("240d8afd-8cb4-490d-8915-61aac1f132ff");
                public static readonly Nortavex.Business.Constants.Info DocumentStatus = new Nortavex.Business.Constants.Info("2c772169-f25d-4ccf-b8d0-8dcbe4500bae");
                public static readonly Nortavex.Business.Constants.Info RoutePlanStatus = new Nortavex.Business.Constants.Info("2c0c9902-75d5-404f-a272-ea66c6e4bcde");
                public static readonly Nortavex.Business.Constants.Info SalesTargetStatus = new Nortavex.Business.Constants.Info("ccc0f9be-f625-4843-a670-d34d93725efb");
                public static readonly Nortavex.Business.Constants.Info CreateQuoteFromActivityWizard = new Nortavex.Business.Constants.Info("c192b10b-46ef-4e5b-b9f1-43003241fb0a");
                public static readonly Nortavex.Business.Constants.Info SalesTarget = new Nortavex.Business.Constants.Info("7021afd1-969c-471b-8a41-4cd5480ab73e");
                public static readonly Nortavex.Business.Constants.Info SalesTargetList = new Nortavex.Business.Constants.Info("ab8c22ff-0953-49a0-a06b-baaa3e902b88");
                public static readonly Nortavex.Business.Constants.Info SalesTargetItem = new Nortavex.Business.Constants.Info("d780ca89-d28e-4730-b68d-8a3fbdf22e10");
                public static readonly Nortavex.Business.Constants.Info SalesTargetItemProduct = new Nortavex.Business.Constants.Info("125a4e6b-9a33-4ae9-ac5d-38d59f219df6");
                public static readonly Nortavex.Business.Constants.Info SalesTargetItemPersonnel = new Nortavex.Business.Constants.Info("475dbf71-72a5-4488-a45f-c12569b76620");
                public static readonly Nortavex.Business.Constants.Info OutstandingCreditorsView = new Nortavex.Business.Constants.Info("2c107024-5989-4a8a-82ee-ebcb2be60de0");
                public static readonly Nortavex.Business.Constants.Info TeamAndWarehouseSelectionDialog = new Nortavex.Business.Constants.Info("07104346-85af-4ce8-b8ee-9ff02fc5df05");
            }
            public static class Groups
            {
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo SalesAndDebtorDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("08878cdc-3d45-4e2b-9d5a-717bcbd880e0");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo SalesDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("43775196-694c-4b9b-b3e7-d7dc3920170d");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Orders = new Nortavex.Business.Constants.BusinessObjectGroupInfo("3e614930-2f99-4164-a843-89f65ae2bd09");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DeliveryNotes = new Nortavex.Business.Constants.BusinessObjectGroupInfo("d66ed000-65a2-45ff-8f10-345655e87190");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Contracts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("4890e74e-4a03-4f01-b1b7-a069b065ffd2");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ContractVersions = new Nortavex.Business.Constants.BusinessObjectGroupInfo("b7f717a4-1242-4c7e-8357-d08b446ef65d");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Invoices = new Nortavex.Business.Constants.BusinessObjectGroupInfo("66290d02-35d2-44c4-b41b-4be250008eb1");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CreditNotes = new Nortavex.Business.Constants.BusinessObjectGroupInfo("a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DunningNotices = new Nortavex.Business.Constants.BusinessObjectGroupInfo("695f9fd1-7023-44ae-b061-05735e958d6e");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorReminderNegativeBalance = new Nortavex.Business.Constants.BusinessObjectGroupInfo("7e389815-27ec-44bd-9e11-3dfed1fc756d");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorReminderPositiveBalance = new Nortavex.Business.Constants.BusinessObjectGroupInfo("9f1eb5a9-883e-4884-8810-a000fe8e0ec5");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("24cb361e-52d3-4d4b-a688-da148ea152b1");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ClearableDebtorDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("c4ced81c-adc6-4b25-a9c4-c8f43bdfc0d8");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorNegativeBalance = new Nortavex.Business.Constants.BusinessObjectGroupInfo("726b0d04-ddce-4863-b3ea-31841ea82434");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorPositiveBalance = new Nortavex.Business.Constants.BusinessObjectGroupInfo("47247c6c-8513-4c8e-bcd5-9794f736d439");
                /// <summary>
                /// Sales.Groups.Lines and AccountingRelevantLines have different GUIDs, whereas in
                /// Purchase.Groups ProductLines and AccountingRelevantLines share one.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Lines = new Nortavex.Business.Constants.BusinessObjectGroupInfo("4d76e8da-b627-4d76-94b4-3943662c007b");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo AccountingRelevantLines = new Nortavex.Business.Constants.BusinessObjectGroupInfo("3fe286ee-c75f-48dc-9c73-1775b0205911");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorsReleasedDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("db4cc670-6839-4c20-b4e1-0f1b6fe2e076");
            }
            public static class Dimensions
            {
                // Property names of a sales document (not dimensions): the values its e-mails read.
                public const string SalesDocumentSubject = "SalesDocument_Subject";
                /// <summary>
                /// These are const column names with the SalesDocument_ prefix; they hold no GUID
                /// and do no lookup.
                /// </summary>
                public const string SalesDocumentRemarks = "SalesDocument_Remarks";
                public const string SalesDocumentNumber = "SalesDocument_Number";
                public const string SalesDocumentDateDue = "SalesDocument_DateDue";
                public const string SalesDocumentAmountTotal = "SalesDocument_AmountTotal";
                public const string SalesDocumentTargetDeliveryDate = "SalesDocument_TargetDeliveryDate";
                /// <summary>
                /// Purchase.Dimensions repeats these nine edit-status GUIDs. Each copy is its own
                /// Info with its own Lazy, so resolving both the Sales and Purchase copies costs
                /// two lookups that return the same id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info EditStatusInProcess = new Nortavex.Business.Constants.Info("a1d3e17e-4dcf-4549-afd3-340ffd2aaed4");
                public static readonly Nortavex.Business.Constants.Info EditStatusDeleted = new Nortavex.Business.Constants.Info("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6");
                public static readonly Nortavex.Business.Constants.Info EditStatusChecking = new Nortavex.Business.Constants.Info("9ea207ae-321e-4aa7-a5f1-94a6f484209d");
                public static readonly Nortavex.Business.Constants.Info EditStatusReleased = new Nortavex.Business.Constants.Info("c8a01e59-a7f0-426f-808e-1fa1df74bd17");
                public static readonly Nortavex.Business.Constants.Info EditStatusDelivering = new Nortavex.Business.Constants.Info("3a19937b-5db0-48fa-b345-c296f623614d");
                public static readonly Nortavex.Business.Constants.Info EditStatusClosed = new Nortavex.Business.Constants.Info("189adb83-40e4-4860-a22f-0a1de4671d56");
                public static readonly Nortavex.Business.Constants.Info EditStatusManuallyClosed = new Nortavex.Business.Constants.Info("14f7ee05-b4fa-4736-aeab-9be93d5230a8");
                public static readonly Nortavex.Business.Constants.Info EditStatusNeverClose = new Nortavex.Business.Constants.Info("9bb12679-5f45-464c-9fa0-703cc9b94bf0");
                public static readonly Nortavex.Business.Constants.Info EditStatusShipping = new Nortavex.Business.Constants.Info("b938f113-1021-4880-86f2-9f4e888d0f8e");
                /// <summary>
                /// Purchase.Dimensions.DocumentStatusInProcess and DocumentStatusClosed use other
                /// GUIDs than these, so Sales and Purchase document statuses with the same name
                /// resolve separately.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentStatusInProcess = new Nortavex.Business.Constants.Info("604cd82a-a07c-4b43-aca3-10ee38fbbf1a");
                public static readonly Nortavex.Business.Constants.Info DocumentStatusSentToDebtor = new Nortavex.Business.Constants.Info("48a3b928-93c2-4c29-a0ce-f0d9a8b643ba");
                public static readonly Nortavex.Business.Constants.Info DocumentStatusDebtor = new Nortavex.Business.Constants.Info("dc47d658-b927-4643-8244-f166baed424a");
                public static readonly Nortavex.Business.Constants.Info DocumentStatusClosed = new Nortavex.Business.Constants.Info("b255a3d1-216c-43ec-9466-9b1942cd32de");
                /// <summary>
                /// Purchase.Dimensions uses these three GUIDs twice: for its PaymentOrderStatus
                /// entries and for DocumentStatusInProcess, Released and Closed. All three handles
                /// of each status therefore compare equal by Id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info PaymentOrderStatusInProcess = new Nortavex.Business.Constants.Info("e2d49bbb-519c-4db8-baed-cdfb8a054a60");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderStatusReleased = new Nortavex.Business.Constants.Info("b842f2c2-37a3-47c0-9c10-1fcedc7fb501");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderStatusClosed = new Nortavex.Business.Constants.Info("d9ca7285-0bdd-4e66-b529-3e7829b494d8");
                public static readonly Nortavex.Business.Constants.Info InvoiceDeliveryTypePostal = new Nortavex.Business.Constants.Info("cf05f2f4-3932-47ae-b702-cf811f43a91c");
                public static readonly Nortavex.Business.Constants.Info InvoiceDeliveryTypeEmail = new Nortavex.Business.Constants.Info("8a76ca22-0152-4bc8-ad7f-e3a7a5893634");
                public static readonly Nortavex.Business.Constants.Info InvoiceDeliveryTypeWeblink = new Nortavex.Business.Constants.Info("1345c55d-cc5b-40bb-b48c-1751cac2753f");
                public static readonly Nortavex.Business.Constants.Info InvoiceDeliveryTypeZugferd = new Nortavex.Business.Constants.Info("6f402f24-c31f-479b-9525-919465e96614");
                public static readonly Nortavex.Business.Constants.Info InvoiceDeliveryTypeEbill = new Nortavex.Business.Constants.Info("b91fb669-03bf-44fc-a849-77ac7704bc3b");
                /// <summary>
                /// Purchase.Dimensions.InvoiceStatusNotPaid, InPaymentOrder and Complete repeat
                /// these GUIDs; each is a separate Info that does its own first lookup.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info RemittanceStatusNotPaid = new Nortavex.Business.Constants.Info("8a804856-3767-4c6f-a3b0-0b37779c8385");
                public static readonly Nortavex.Business.Constants.Info RemittanceStatusInPaymentOrder = new Nortavex.Business.Constants.Info("e995c884-fdd6-44b7-a309-5620e2ef81c3");
                public static readonly Nortavex.Business.Constants.Info RemittanceStatusComplete = new Nortavex.Business.Constants.Info("2d3f05f2-0623-4f7a-9790-1bd15e4b02b1");
                public static readonly Nortavex.Business.Constants.Info CaptionHandlingIgnoreVariantItem = new Nortavex.Business.Constants.Info("8acfc031-5375-4616-a11c-966cdf8e6e55");
                public static readonly Nortavex.Business.Constants.Info CaptionHandlingPlacedAheadOfItem = new Nortavex.Business.Constants.Info("d802312b-ef33-438a-b253-19d66c76e79f");
                public static readonly Nortavex.Business.Constants.Info CaptionHandlingPlacedAfterItem = new Nortavex.Business.Constants.Info("8e18e2b7-6914-4235-ab32-13aba6e7a716");
                public static readonly Nortavex.Business.Constants.Info CaptionHandlingReplacedItem = new Nortavex.Business.Constants.Info("4c107f4d-e19f-4f99-88ff-49cdaa9dd12a");
                public static readonly Nortavex.Business.Constants.Info SalesTargetStatusInProcess = new Nortavex.Business.Constants.Info("fa5896f6-f1c5-4fac-a0bb-ab07b70b9232");
                public static readonly Nortavex.Business.Constants.Info SalesTargetStatusReleased = new Nortavex.Business.Constants.Info("d5d5c55b-a34f-4939-b0c5-4a41cc83e01e");
                public static readonly Nortavex.Business.Constants.Info SalesTargetStatusCompleted = new Nortavex.Business.Constants.Info("49cf502e-903f-4903-8787-a78afb2c138d");
                public static readonly Nortavex.Business.Constants.Info SalesTargetItemStatusInProcess = new Nortavex.Business.Constants.Info("2d505519-3d96-449e-a15b-8e4057a45cdd");
                public static readonly Nortavex.Business.Constants.Info SalesTargetItemStatusCompleted = new Nortavex.Business.Constants.Info("c7baee02-db2e-4a77-a594-d086b2b589ad");
                public static readonly Nortavex.Business.Constants.Info SalesTourItemStatusCompleted = new Nortavex.Business.Constants.Info("dc81a556-99ee-4674-acef-9452ce3367c6");
                public static readonly Nortavex.Business.Constants.Info ServiceAggregationMaximum = new Nortavex.Business.Constants.Info("2264047D-71FE-44E3-A445-0DC3FB7DA253");
                public static readonly Nortavex.Business.Constants.Info ServiceAggregationByEmployeeAndProduct = new Nortavex.Business.Constants.Info("A5B90481-17C9-4361-9E2B-03ECB9934C2B");
                public static readonly Nortavex.Business.Constants.Info ServiceAggregationByProduct = new Nortavex.Business.Constants.Info("4C404D75-95CC-41B7-8B7A-76090EB90863");
                public static readonly Nortavex.Business.Constants.Info ServiceAggregationByProductAndEmployee = new Nortavex.Business.Constants.Info("AED0D835-AF10-4F65-905F-1CF6DF0DD7D5");
                public static readonly Nortavex.Business.Constants.Info ServiceAggregationNone = new Nortavex.Business.Constants.Info("CC05909D-FEED-4122-BCA0-97BA3A7A8DC9");
                public static readonly Nortavex.Business.Constants.Info ContractProlongationTypeManual = new Nortavex.Business.Constants.Info("03cc4819-1eec-4268-ae27-7ce3594308cd");
                public static readonly Nortavex.Business.Constants.Info ContractProlongationTypeAutomatic = new Nortavex.Business.Constants.Info("67489557-e136-45f2-b6db-62f93b65f779");
                public static readonly Nortavex.Business.Constants.Info RentalStatusNotRented = new Nortavex.Business.Constants.Info("a28ac082-bdd9-4dd7-b770-cf20161321f4");
                public static readonly Nortavex.Business.Constants.Info RentalStatusInRent = new Nortavex.Business.Constants.Info("159450f7-8c35-42de-9ab4-36e04b7bdfad");
                public static readonly Nortavex.Business.Constants.Info RentalStatusRentFinished = new Nortavex.Business.Constants.Info("25e34fc3-a238-4613-8de9-51c689438e0c");
                /// <summary>
                /// These InvoiceStatus GUIDs are not shared with Purchase.Dimensions. The Purchase
                /// handles named InvoiceStatus repeat the RemittanceStatus GUIDs above, so
                /// same-named Sales and Purchase invoice statuses resolve to different ids.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusNotInvoiced = new Nortavex.Business.Constants.Info("3343cb18-f8c4-4b60-8efc-e27231faf264");
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusPartial = new Nortavex.Business.Constants.Info("8b344a31-a9c1-4c36-ae21-bbb214565733");
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusComplete = new Nortavex.Business.Constants.Info("49d15e2a-5263-491e-9bb1-2181e74cd6eb");
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusForcedComplete = new Nortavex.Business.Constants.Info("66d5853c-6a20-4550-ab9b-9f9eb051734a");
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusInvoiceCreated = new Nortavex.Business.Constants.Info("ac7ea458-9b4a-4656-a4f8-fbbf78cd9687");
            }
            /// <summary>
            /// DefaultReminderType and EmailAccountForSalesDocumentDelivery are item references,
            /// and the two template entries are writable text settings; all the others are
            /// booleans.
            /// </summary>
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean CreateOneReminderPerInvoice = new Nortavex.Business.Constants.RegistryInfoBoolean("e73c3cd4-3a3c-487a-88a6-9c574f6382e5");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean RemindOnlyIfDue = new Nortavex.Business.Constants.RegistryInfoBoolean("199b9c1e-49c0-408f-a398-0fc29b8e8b31");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultReminderType = new Nortavex.Business.Constants.RegistryInfoItem("ee0296bf-b4b0-473e-bba5-069f7dae5232");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean DeliveryOnPos = new Nortavex.Business.Constants.RegistryInfoBoolean("4879dbe9-321b-46f7-9164-bd7ef86eca58");
                /// <summary>
                /// The Obsolete attribute makes every reference to the field below produce an
                /// obsolete-member warning when built. At run time the field behaves like any other
                /// RegistryInfoItem.
                /// </summary>
                [System.Obsolete("Email accounts are defined per document type in terp*DocumentsSettings. This setting is used only in the legacy SendAsEmailAttachment class")]
                public static readonly Nortavex.Business.Constants.RegistryInfoItem EmailAccountForSalesDocumentDelivery = new Nortavex.Business.Constants.RegistryInfoItem("e9eb21cd-83c4-4577-8fb5-9e7a04d4c275");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean GenerateContractInvoiceOnlyIfDue = new Nortavex.Business.Constants.RegistryInfoBoolean("9b66a7f2-9db5-4eb0-82b3-300cd2d4377f");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean DeliveryNoteWithDependenciesRestrictionsSetting = new Nortavex.Business.Constants.RegistryInfoBoolean("f7dbb45e-bf0b-4642-bc92-43db4996f8be");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean DeliveryNoteWithDependenciesRestrictToSourceSetting = new Nortavex.Business.Constants.RegistryInfoBoolean("88ed1071-3532-4710-93d8-ff4deb364b61");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean RecalculateSalesOfferPricesWhenProcessingToSalesDocuments = new Nortavex.Business.Constants.RegistryInfoBoolean("f71ab5fc-107d-4fb8-9884-9ad3f59b0c95");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean SetDefaultSalesControllingPerson = new Nortavex.Business.Constants.RegistryInfoBoolean("089e6e64-329a-4bff-82e5-68d68b96a15a");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean CheckDocumentBeforeTransferToDebtors = new Nortavex.Business.Constants.RegistryInfoBoolean("028a3891-c2d6-429c-a0d7-5e2d0fc51955");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ReleaseGeneratedInvoices = new Nortavex.Business.Constants.RegistryInfoBoolean("d7234736-1fa8-431e-b516-4fb8da159c32");
                /// <summary>
                /// Writable template strings. Nothing here validates the template text, so whatever
                /// is stored, including an empty string, reaches the caller.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString SalesDocumentEmailSubjectTemplateString = new Nortavex.Business.Constants.RegistryInfoString("f9fed9a5-75b0-428c-94c4-7401789416cd");
                public static readonly Nortavex.Business.Constants.RegistryInfoString SalesDocumentAttachmentNameTemplateString = new Nortavex.Business.Constants.RegistryInfoString("e6060be2-0a3d-4a4c-985e-77c55c92bae4");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ActivePreview = new Nortavex.Business.Constants.RegistryInfoBoolean("0c52aa25-53e4-4c07-849a-e97d0fb4b53b");
            }
            public static class Roles
            {
                public static readonly Nortavex.Business.Constants.Info PrintSalesDocuments = new Nortavex.Business.Constants.Info("bb7c869d-139c-4d5a-a62f-27334028accd");
            }
            public static class Jobs
            {
                /// <summary>
                /// A const string, inlined into callers at compile time; changing it requires
                /// recompiling them.
                /// </summary>
                public const string AbonnementGenerateInvoiceJob = "AbonnementGenerateInvoiceJob";
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Purchase module.
        /// </summary>
        public static class Purchase
        {
            public static class Objects
            {
                /// <summary>
                /// CreditNote, Payment, Invoice, Order and Refund repeat names from Sales.Objects
                /// with different GUIDs, so always write the module class to get the intended
                /// handle.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info CreditNote = new Nortavex.Business.Constants.Info("2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5");
                public static readonly Nortavex.Business.Constants.Info Payment = new Nortavex.Business.Constants.Info("c18189a0-dc77-4dbd-8ff9-fdd28de84c42");
                public static readonly Nortavex.Business.Constants.Info Invoice = new Nortavex.Business.Constants.Info("342d83f4-b83c-4b0b-8815-5088b192b7e2");
                public static readonly Nortavex.Business.Constants.Info Order = new Nortavex.Business.Constants.Info("21fdb334-c54e-4728-8d08-e2ae00d24156");
                public static readonly Nortavex.Business.Constants.Info Receiving = new Nortavex.Business.Constants.Info("d2fd71e9-0b3c-4034-be4f-813c62e54ca8");
                public static readonly Nortavex.Business.Constants.Info ExpenseReduction = new Nortavex.Business.Constants.Info("02348ca3-ce9f-4dd7-ad29-d7a6ef8ef1ed");
                public static readonly Nortavex.Business.Constants.Info CreditorLossOnExchange = new Nortavex.Business.Constants.Info("96073609-33cd-46cc-9ca5-361c7a5f2d17");
                public static readonly Nortavex.Business.Constants.Info AdditionalExpense = new Nortavex.Business.Constants.Info("be0ba97d-9a0e-4239-9e13-3af9876bc439");
                public static readonly Nortavex.Business.Constants.Info CreditorGainOnExchange = new Nortavex.Business.Constants.Info("588d7f78-3b26-419f-ac4e-ee73604546bc");
                public static readonly Nortavex.Business.Constants.Info Refund = new Nortavex.Business.Constants.Info("ac8b765d-575b-4ece-8582-4d6918bb1d90");
                public static readonly Nortavex.Business.Constants.Info PaymentOrder = new Nortavex.Business.Constants.Info("8595e591-0ed8-49b5-a8d1-5955fe91f1df");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderItem = new Nortavex.Business.Constants.Info("1f7dbb3e-80a8-43c8-805a-89e2436b8725");
                public static readonly Nortavex.Business.Constants.Info PaymentDraft = new Nortavex.Business.Constants.Info("dc6a6e9a-8066-41dd-8c80-adff8aed560c");
                public static readonly Nortavex.Business.Constants.Info RequestForQuotation = new Nortavex.Business.Constants.Info("0e477f46-beba-4d8f-b289-29ce3fc92267");
                public static readonly Nortavex.Business.Constants.Info DocumentSettingsType = new Nortavex.Business.Constants.Info("010bd33c-a0e7-4114-8a3e-eb44e9de83b0");
                public static readonly Nortavex.Business.Constants.Info ProductLine = new Nortavex.Business.Constants.Info("0fb786a4-8f12-4287-b413-9b0b65c2b669");
                public static readonly Nortavex.Business.Constants.Info SubtotalLine = new Nortavex.Business.Constants.Info("7cf4fe98-6f4b-4e6a-876f-ea82ef421729");
                public static readonly Nortavex.Business.Constants.Info ElectronicDocumentImportWizard = new Nortavex.Business.Constants.Info("1ee85a5c-1259-4eda-b0e7-0530dc6248c2");
                public static readonly Nortavex.Business.Constants.Info TransferToPurchaseOrder = new Nortavex.Business.Constants.Info("ba59a3e5-bae7-4caf-9874-9dc19f3152b0");
                public static readonly Nortavex.Business.Constants.Info OutstandingDebtorsView = new Nortavex.Business.Constants.Info("e4e12cff-251f-45ae-8571-82329e09536d");
                public static readonly Nortavex.Business.Constants.Info GeneratePurchaseOrderWizard = new Nortavex.Business.Constants.Info("f7cb4123-b4cf-49e4-9324-5825f54c7801");
                public static readonly Nortavex.Business.Constants.Info SupplierAndWarehouseSelectionDialog = new Nortavex.Business.Constants.Info("063dcfc5-7396-4c3f-ba92-7eaa5741a6bd");
            }
            public static class Groups
            {
                /// <summary>
                /// Orders and Invoices repeat Sales.Groups names with different GUIDs, so
                /// membership in one says nothing about the other.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Documents = new Nortavex.Business.Constants.BusinessObjectGroupInfo("98fc9571-9451-420c-832a-eea26b129c11");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Orders = new Nortavex.Business.Constants.BusinessObjectGroupInfo("69b2bc60-b939-4e2b-ae8b-9ddd4768937a");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DocumentsProhibitingNegativeLineQuantity = new Nortavex.Business.Constants.BusinessObjectGroupInfo("e30cdced-6ee7-40a1-9cf6-c8075ccc9097");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Invoices = new Nortavex.Business.Constants.BusinessObjectGroupInfo("0c3e8197-97e8-4700-8c40-8b5be4c422b4");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CreditorDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("02f69402-b7f9-429f-acfa-04ebbedf3861");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ClearableCreditorDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("2d70ec32-4946-4dd1-8432-5062330d1bc8");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CreditorPositiveBalance = new Nortavex.Business.Constants.BusinessObjectGroupInfo("4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CreditorNegativeBalance = new Nortavex.Business.Constants.BusinessObjectGroupInfo("6695f1e8-8e7c-4bf0-9cde-94aa4f77da55");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ProductLines = new Nortavex.Business.Constants.BusinessObjectGroupInfo("0a07906d-74f6-491f-8faf-8a8c899f7297");
                /// <summary>
                /// Same GUID as ProductLines above, so both groups resolve to the same id and have
                /// the same members.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo AccountingRelevantLines = new Nortavex.Business.Constants.BusinessObjectGroupInfo("0a07906d-74f6-491f-8faf-8a8c899f7297");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PurchasePrices = new Nortavex.Business.Constants.BusinessObjectGroupInfo("34b5e5f1-4b5f-4dd7-aedf-75b1d5b42ddd");
            }
            public static class Dimensions
            {
                /// <summary>
                /// These edit-status GUIDs are identical to those in Sales.Dimensions, so Sales and
                /// Purchase edit statuses resolve to the same ids.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info EditStatusInProcess = new Nortavex.Business.Constants.Info("a1d3e17e-4dcf-4549-afd3-340ffd2aaed4");
                public static readonly Nortavex.Business.Constants.Info EditStatusDeleted = new Nortavex.Business.Constants.Info("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6");
                public static readonly Nortavex.Business.Constants.Info EditStatusChecking = new Nortavex.Business.Constants.Info("9ea207ae-321e-4aa7-a5f1-94a6f484209d");
                public static readonly Nortavex.Business.Constants.Info EditStatusReleased = new Nortavex.Business.Constants.Info("c8a01e59-a7f0-426f-808e-1fa1df74bd17");
                public static readonly Nortavex.Business.Constants.Info EditStatusDelivering = new Nortavex.Business.Constants.Info("3a19937b-5db0-48fa-b345-c296f623614d");
                public static readonly Nortavex.Business.Constants.Info EditStatusClosed = new Nortavex.Business.Constants.Info("189adb83-40e4-4860-a22f-0a1de4671d56");
                public static readonly Nortavex.Business.Constants.Info EditStatusManuallyClosed = new Nortavex.Business.Constants.Info("14f7ee05-b4fa-4736-aeab-9be93d5230a8");
                public static readonly Nortavex.Business.Constants.Info EditStatusNeverClose = new Nortavex.Business.Constants.Info("9bb12679-5f45-464c-9fa0-703cc9b94bf0");
                public static readonly Nortavex.Business.Constants.Info EditStatusShipping = new Nortavex.Business.Constants.Info("b938f113-1021-4880-86f2-9f4e888d0f8e");
                /// <summary>
                /// Same GUID as PaymentOrderStatusInProcess here and in Sales, so these compare
                /// equal by id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentStatusInProcess = new Nortavex.Business.Constants.Info("e2d49bbb-519c-4db8-baed-cdfb8a054a60");
                /// <summary>
                /// DocumentStatusPreparing and DocumentStatusChecking have GUIDs of their own,
                /// shared with no other entry in this class or in Sales.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentStatusPreparing = new Nortavex.Business.Constants.Info("0559719a-b696-4498-93f5-12c1d886bbbf");
                public static readonly Nortavex.Business.Constants.Info DocumentStatusChecking = new Nortavex.Business.Constants.Info("e92ae5a6-45a7-4092-9409-6d12a8d00457");
                /// <summary>
                /// Same GUID as PaymentOrderStatusReleased here and in Sales.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentStatusReleased = new Nortavex.Business.Constants.Info("b842f2c2-37a3-47c0-9c10-1fcedc7fb501");
                /// <summary>
                /// Same GUID as PaymentOrderStatusClosed here and in Sales.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentStatusClosed = new Nortavex.Business.Constants.Info("d9ca7285-0bdd-4e66-b529-3e7829b494d8");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderStatusInProcess = new Nortavex.Business.Constants.Info("e2d49bbb-519c-4db8-baed-cdfb8a054a60");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderStatusReleased = new Nortavex.Business.Constants.Info("b842f2c2-37a3-47c0-9c10-1fcedc7fb501");
                public static readonly Nortavex.Business.Constants.Info PaymentOrderStatusClosed = new Nortavex.Business.Constants.Info("d9ca7285-0bdd-4e66-b529-3e7829b494d8");
                /// <summary>
                /// These three GUIDs equal Sales.Dimensions RemittanceStatusNotPaid, InPaymentOrder
                /// and Complete, so they resolve to the same ids.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusNotPaid = new Nortavex.Business.Constants.Info("8a804856-3767-4c6f-a3b0-0b37779c8385");
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusInPaymentOrder = new Nortavex.Business.Constants.Info("e995c884-fdd6-44b7-a309-5620e2ef81c3");
                public static readonly Nortavex.Business.Constants.Info InvoiceStatusComplete = new Nortavex.Business.Constants.Info("2d3f05f2-0623-4f7a-9790-1bd15e4b02b1");
            }
            public static class Registry
            {
                /// <summary>
                /// The boolean goes through RegistryEntryBoolean. The two template strings are
                /// writable, so assigning Value changes them for every reader.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean BlockProductSalesDocumentDescriptionInPurchaseDocuments = new Nortavex.Business.Constants.RegistryInfoBoolean("3c64e94a-c7f2-48a3-a219-492cb47452c3");
                public static readonly Nortavex.Business.Constants.RegistryInfoString PurchaseDocumentEmailSubjectTemplateString = new Nortavex.Business.Constants.RegistryInfoString("4d203c95-4e0e-450b-9bc8-3850b18f496f");
                public static readonly Nortavex.Business.Constants.RegistryInfoString PurchaseDocumentAttachmentNameTemplateString = new Nortavex.Business.Constants.RegistryInfoString("18ee8190-0cc2-482d-aaa9-976f8d291b9f");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Finance module.
        /// </summary>
        public static class Finance
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info Currency = new Nortavex.Business.Constants.Info("f868ae80-3f70-408a-84ed-080733bd1af5");
                public static readonly Nortavex.Business.Constants.Info FinancialAccount = new Nortavex.Business.Constants.Info("87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b");
                public static readonly Nortavex.Business.Constants.Info AccountingSide = new Nortavex.Business.Constants.Info("93e490a6-4d1e-4202-9377-247b9c1efaca");
                public static readonly Nortavex.Business.Constants.Info CostUnit = new Nortavex.Business.Constants.Info("855fe083-91e0-4a81-bce0-c8500fd5e4e0");
                public static readonly Nortavex.Business.Constants.Info BusinessUnit = new Nortavex.Business.Constants.Info("2d049165-e6de-4f51-8c24-a9b3d80b887d");
                public static readonly Nortavex.Business.Constants.Info ProfitCenter = new Nortavex.Business.Constants.Info("986a0bd4-0141-41b0-b0d7-321aecd96a3f");
                public static readonly Nortavex.Business.Constants.Info TaxCode = new Nortavex.Business.Constants.Info("ac3696fc-f1f5-42bd-b91e-e0aa828060be");
                public static readonly Nortavex.Business.Constants.Info PaymentConditions = new Nortavex.Business.Constants.Info("c177ca33-cd54-4afe-a2d2-f4666d823cd3");
                public static readonly Nortavex.Business.Constants.Info GeneralLedgerGrouping = new Nortavex.Business.Constants.Info("ea54a8d3-361e-485c-9473-75120ec359fa");
                public static readonly Nortavex.Business.Constants.Info GeneralLedgerEntry = new Nortavex.Business.Constants.Info("ebd903f2-ddae-4c09-8dfe-4e298631bb70");
                public static readonly Nortavex.Business.Constants.Info GeneralLedgerFormula = new Nortavex.Business.Constants.Info("1fd54848-22fd-44f5-8dae-4667f98d41e5");
                public static readonly Nortavex.Business.Constants.Info GeneralLedgerValidationWizard = new Nortavex.Business.Constants.Info("8d180955-269c-42ed-88e4-3ae636d8fccc");
                public static readonly Nortavex.Business.Constants.Info NotTransferredFinancialDocuments = new Nortavex.Business.Constants.Info("0557b88c-3bd2-4499-af34-d14da3c46393");
                public static readonly Nortavex.Business.Constants.Info ConfigureBalanceAmountsOfFinancialAccounts = new Nortavex.Business.Constants.Info("d02f8c3f-cbc1-4002-8a93-f9e952c4ef5c");
                public static readonly Nortavex.Business.Constants.Info DifferenceBalanceAmountsOfFinancialAccounts = new Nortavex.Business.Constants.Info("1dee19ec-9df9-4c54-9a47-4b575eb45516");
                public static readonly Nortavex.Business.Constants.Info DifferenceOutstandingDebtorsOfFinancialAccounts = new Nortavex.Business.Constants.Info("6416bbbf-b3d0-4d78-8866-8008c2943fd6");
                public static readonly Nortavex.Business.Constants.Info DifferenceOutstandingCreditorsOfFinancialAccounts = new Nortavex.Business.Constants.Info("b3807350-711d-4835-8e50-a82c8cb6e956");
                public static readonly Nortavex.Business.Constants.Info SystemAccountWithNotEmptyBalance = new Nortavex.Business.Constants.Info("f6896f3c-28c9-4db8-a7db-bdb5858c7c27");
                public static readonly Nortavex.Business.Constants.Info ChartOfAccountsMissingFinancialAccounts = new Nortavex.Business.Constants.Info("b6f5f907-0634-4557-83b2-478e29d4e4ff");
                public static readonly Nortavex.Business.Constants.Info VatAndSystemFinancialAccountBalances = new Nortavex.Business.Constants.Info("c9cb8716-e467-4de1-9895-581e05457efb");
                public static readonly Nortavex.Business.Constants.Info ExchangeRateOfFinancialAccountBalancesResult = new Nortavex.Business.Constants.Info("34e83738-96c3-4022-a44e-d86c57464bc5");
                public static readonly Nortavex.Business.Constants.Info VATStatement = new Nortavex.Business.Constants.Info("d5b8e2c5-bd4b-4551-9d70-15b9e986cb28");
                public static readonly Nortavex.Business.Constants.Info AccountBalanceStatementWizard = new Nortavex.Business.Constants.Info("5f89cb30-be7c-4cea-9a25-f06960af989c");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailIban = new Nortavex.Business.Constants.Info("ff39a97a-bde7-46a3-912e-1d46a642803b");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailCash = new Nortavex.Business.Constants.Info("7c17ede2-b16e-4045-b2e8-985711645a4c");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailPaymentSlip = new Nortavex.Business.Constants.Info("c0787127-8623-40e0-a92b-4f25c2aaa6ab");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailCreditCard = new Nortavex.Business.Constants.Info("44fe2c3e-1c22-42c1-b5ec-7e26bbf8db11");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailSepa = new Nortavex.Business.Constants.Info("cce2e7a2-484d-4b6e-aed4-98708df7125e");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailForeign = new Nortavex.Business.Constants.Info("dde279ff-6a0d-4e21-98c0-2c2a587caf08");
                public static readonly Nortavex.Business.Constants.Info PaymentDetailQR = new Nortavex.Business.Constants.Info("28a75c18-2f60-4439-91ff-4654bf8f74af");
                public static readonly Nortavex.Business.Constants.Info BankAccount = new Nortavex.Business.Constants.Info("6f367abe-ac09-408e-acea-351e15e5bb7c");
                public static readonly Nortavex.Business.Constants.Info CashAccount = new Nortavex.Business.Constants.Info("ca137548-5879-4f58-993a-1c7f40233115");
                public static readonly Nortavex.Business.Constants.Info CreditCardAccount = new Nortavex.Business.Constants.Info("e7acb611-158e-450f-8a4c-2d36000a2787");
                public static readonly Nortavex.Business.Constants.Info EbicsTransaction = new Nortavex.Business.Constants.Info("175f9509-fdae-4a7f-80d6-b6263e7a3fbc");
                public static readonly Nortavex.Business.Constants.Info EbicsConnector = new Nortavex.Business.Constants.Info("4c6d0449-1d45-479b-a2c7-2b5f9350efa5");
                public static readonly Nortavex.Business.Constants.Info EbicsConnectorWizard = new Nortavex.Business.Constants.Info("e9c5b6f2-c6f6-4f04-9d49-703cd6d50aef");
                public static readonly Nortavex.Business.Constants.Info EbicsAcceptBankKeysDialog = new Nortavex.Business.Constants.Info("3f3bcaa4-5615-47f7-b9f1-32b6d498ff57");
                public static readonly Nortavex.Business.Constants.Info SingleDocument = new Nortavex.Business.Constants.Info("b7d22a49-9eea-4704-ab6a-176d9a4a5865");
                public static readonly Nortavex.Business.Constants.Info CollectiveDocument = new Nortavex.Business.Constants.Info("cea78745-81f2-4dc7-af41-b307bb5b34bf");
                public static readonly Nortavex.Business.Constants.Info OpeningDocument = new Nortavex.Business.Constants.Info("e35e0fb9-e48e-459d-8bf9-e26080229e18");
                public static readonly Nortavex.Business.Constants.Info ExchangeRateDifferenceDocument = new Nortavex.Business.Constants.Info("39ca029d-5597-4b5f-9ed6-83a67e6bc63c");
                public static readonly Nortavex.Business.Constants.Info AccountingEntry = new Nortavex.Business.Constants.Info("acc41bc9-0b5a-4739-89ff-66e7de425825");
                public static readonly Nortavex.Business.Constants.Info AccountingEntryVat = new Nortavex.Business.Constants.Info("6a180e89-7d3c-4961-bd7c-53753b426e1c");
                public static readonly Nortavex.Business.Constants.Info AccountingEntryVatNotReclaimable = new Nortavex.Business.Constants.Info("1c30f897-15b5-4d45-97d2-9658ef35cae1");
                public static readonly Nortavex.Business.Constants.Info AccountingEntryRoundingCorrection = new Nortavex.Business.Constants.Info("7d16da6e-0275-4f4f-b303-121b4cc9ea4b");
                public static readonly Nortavex.Business.Constants.Info AccountingEntryRateDifference = new Nortavex.Business.Constants.Info("1d85371e-895c-4123-96eb-ee84f646444e");
                public static readonly Nortavex.Business.Constants.Info AccountingEntryStandardText = new Nortavex.Business.Constants.Info("dee32e65-ef63-46bd-9e39-000c45fe39c6");
                public static readonly Nortavex.Business.Constants.Info FinancialTransfer = new Nortavex.Business.Constants.Info("6b939713-9e1e-46ba-b33e-8786977b06ba");
                public static readonly Nortavex.Business.Constants.Info FinancialTransferWizard = new Nortavex.Business.Constants.Info("6ba4a784-bee1-41d2-a06a-895ceb030bf0");
                public static readonly Nortavex.Business.Constants.Info ImportChartOfAccountsWizard = new Nortavex.Business.Constants.Info("6fcf0c17-310e-461b-a383-b50e19203235");
                public static readonly Nortavex.Business.Constants.Info ChartOfAccounts = new Nortavex.Business.Constants.Info("c9484013-0d32-4ea6-a730-a93301723048");
                public static readonly Nortavex.Business.Constants.Info ForeignBank = new Nortavex.Business.Constants.Info("074cb393-e7e4-44b3-8693-85d1af639a04");
                public static readonly Nortavex.Business.Constants.Info BudgetReportWizard = new Nortavex.Business.Constants.Info("8caad641-92f5-475c-ac93-415f5a5a94c1");
                public static readonly Nortavex.Business.Constants.Info BudgetReport = new Nortavex.Business.Constants.Info("896cc8fc-6d24-4dbe-8e4e-ad0f93ded7c1");
                public static readonly Nortavex.Business.Constants.Info PaymentChargingRule = new Nortavex.Business.Constants.Info("00d75f1e-a891-4649-812c-49772e89a5a1");
                public static readonly Nortavex.Business.Constants.Info CreditDebitStatement = new Nortavex.Business.Constants.Info("6d2774a1-828c-42cb-b27c-9014dc62108e");
                public static readonly Nortavex.Business.Constants.Info FinancialStatementItemRelation = new Nortavex.Business.Constants.Info("c2c8ac64-afc8-4de4-8566-94b410bee975");
                public static readonly Nortavex.Business.Constants.Info FinancialStatementItemMatchingWizard = new Nortavex.Business.Constants.Info("c931dd83-d57f-4e9d-9823-2d3abfb7075f");
                public static readonly Nortavex.Business.Constants.Info FinancialDocumentBuilderWizard = new Nortavex.Business.Constants.Info("c7af34d3-67db-44bf-9886-1e0be618b836");
                public static readonly Nortavex.Business.Constants.Info AccountStatement = new Nortavex.Business.Constants.Info("9c645046-b56b-46bd-a246-e35e446ec102");
                public static readonly Nortavex.Business.Constants.Info AccountReporting = new Nortavex.Business.Constants.Info("4496017e-ac31-49ff-a006-16410860dacc");
                public static readonly Nortavex.Business.Constants.Info FinancialStatementItem = new Nortavex.Business.Constants.Info("41cddc1e-8796-428e-b36a-1b3adc0fc510");
                public static readonly Nortavex.Business.Constants.Info FinancialStatementReversalItem = new Nortavex.Business.Constants.Info("341ff2d4-7589-41bf-9fee-347460c1eecb");
                public static readonly Nortavex.Business.Constants.Info FinancialStatementChargeItem = new Nortavex.Business.Constants.Info("a23c3765-9711-4ceb-a1a9-9faf67f2512d");
                public static readonly Nortavex.Business.Constants.Info FinancialStatementBatchItem = new Nortavex.Business.Constants.Info("eca2c8b3-e4c0-455b-b7cd-9c14c4f562ad");
                public static readonly Nortavex.Business.Constants.Info ElectronicVatDeclaration = new Nortavex.Business.Constants.Info("2e40c9d3-180b-4ba7-9d6d-34e2d7f855ad");
                public static readonly Nortavex.Business.Constants.Info CompanyFinancialAccount = new Nortavex.Business.Constants.Info("9c64c8fb-7dcf-400b-86e7-7e43ee8c60c5");
                public static readonly Nortavex.Business.Constants.Info SettleDocumentParameters = new Nortavex.Business.Constants.Info("94564057-364f-4522-a0a3-70d447ebe676");
                public static readonly Nortavex.Business.Constants.Info LiquidityPlaningWizard = new Nortavex.Business.Constants.Info("52921052-2e00-4b37-9462-043637977f93");
                public static readonly Nortavex.Business.Constants.Info PostingPeriod = new Nortavex.Business.Constants.Info("ece29213-d116-4869-9975-b26998f17468");
                public static readonly Nortavex.Business.Constants.Info PostingPeriodUser = new Nortavex.Business.Constants.Info("cb19edcd-8ac8-4383-a1f6-987621117454");
            }
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ValidateFinancialAccountCurrency = new Nortavex.Business.Constants.RegistryInfoBoolean("5c535ae5-570e-49fe-ac46-4c9d432ada16");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean TransferredDocumentsReadOnly = new Nortavex.Business.Constants.RegistryInfoBoolean("43069090-685e-4ff9-83ec-1a706ee6da3a");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean PaymentOrderStatusInProcessEnabled = new Nortavex.Business.Constants.RegistryInfoBoolean("24193484-f43d-4af9-a942-3c5b958dea0");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean UseTotalAmountForDebtorInvoiceWithDiscount = new Nortavex.Business.Constants.RegistryInfoBoolean("9a9dcc27-3413-4ac1-a135-b1723ccddbc4");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean DisableAccountingEntryConsistencyValidation = new Nortavex.Business.Constants.RegistryInfoBoolean("bcd8145c-6dd6-486e-8245-4761b211ddd4");
                /// <summary>
                /// The only item reference among these Finance settings. ValueId resolves the
                /// stored GUID on each read and returns 0 when none is stored.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultPaymentChargingRule = new Nortavex.Business.Constants.RegistryInfoItem("d5cc42b6-25ab-437c-8a67-cf2f2e505672");
            }
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info VatReportingOnAgreedConsideration = new Nortavex.Business.Constants.Info("e9ea623d-9d99-4605-ac1d-23cef2bd7ebf");
                public static readonly Nortavex.Business.Constants.Info VatReportingOnCollectedConsideration = new Nortavex.Business.Constants.Info("f8294cfb-015e-4a0b-97aa-968ad297e90f");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountTypeAsset = new Nortavex.Business.Constants.Info("86cfc1da-2ce6-4512-8508-9e383facc0bb");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountTypeLiability = new Nortavex.Business.Constants.Info("644f8237-8ebe-4f78-84ff-9b14eec58a30");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountTypeRevenue = new Nortavex.Business.Constants.Info("47063253-be2e-405e-b040-5bb37bd83112");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountTypeExpense = new Nortavex.Business.Constants.Info("7deeb663-2e25-4cae-8a50-16093f0d1952");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountTypeSystem = new Nortavex.Business.Constants.Info("4e11f637-43b2-4fe5-9f8d-218f6472e30c");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountFunctionBank = new Nortavex.Business.Constants.Info("cbc1f051-10d5-4156-9f3e-7c50ed4deed1");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountFunctionDebtor = new Nortavex.Business.Constants.Info("83c270f5-a16b-4463-9725-10bb57306c42");
                public static readonly Nortavex.Business.Constants.Info FinancialAccountFunctionCreditor = new Nortavex.Business.Constants.Info("66b5090d-d478-4f2a-83b3-24d5aa81ddb7");
                public static readonly Nortavex.Business.Constants.Info AccountingSideDebit = new Nortavex.Business.Constants.Info("b671e898-f6eb-43e4-ba29-dc21b21340d0");
                public static readonly Nortavex.Business.Constants.Info AccountingSideCredit = new Nortavex.Business.Constants.Info("6224a7b7-44fb-4b6d-8608-f0e71165abe5");
                public static readonly Nortavex.Business.Constants.Info AccountingPeriodStatusInProcess = new Nortavex.Business.Constants.Info("7bdec371-6819-48c2-8433-38395ad78e5d");
                public static readonly Nortavex.Business.Constants.Info AccountingPeriodStatusClosed = new Nortavex.Business.Constants.Info("ddf3206c-b070-46aa-930f-a2ce9712618d");
                public static readonly Nortavex.Business.Constants.Info FinancialDocumentTypeDebtorTransfer = new Nortavex.Business.Constants.Info("df2d2442-c391-45f7-8ca2-e729f615e749");
                public static readonly Nortavex.Business.Constants.Info FinancialDocumentTypeCreditorTransfer = new Nortavex.Business.Constants.Info("ed29e79a-4fdf-47b8-8805-35ef745cd1de");
                public static readonly Nortavex.Business.Constants.Info FinancialDocumentStatusInProcess = new Nortavex.Business.Constants.Info("9e43aa3e-211e-4534-8f40-f218237ee0f1");
                public static readonly Nortavex.Business.Constants.Info FinancialDocumentStatusReleased = new Nortavex.Business.Constants.Info("430af064-8fd8-41da-8d73-d327af625986");
                public static readonly Nortavex.Business.Constants.Info FinancialDocumentStatusDeleted = new Nortavex.Business.Constants.Info("db382cf2-6561-4706-a273-c74496a3e374");
                public static readonly Nortavex.Business.Constants.Info TaxTypeSalesTax = new Nortavex.Business.Constants.Info("0723cf57-8da7-4be5-b6e0-fc265fb0cd37");
                public static readonly Nortavex.Business.Constants.Info TaxTypeInputTax = new Nortavex.Business.Constants.Info("c4c33a16-8ff9-4ad8-a424-e76b7c519f86");
                public static readonly Nortavex.Business.Constants.Info PaymentModeEsr = new Nortavex.Business.Constants.Info("a8a95ca5-29ea-4a61-9833-d6261c1d4a2a");
                public static readonly Nortavex.Business.Constants.Info PaymentModeIban = new Nortavex.Business.Constants.Info("046ff906-ee85-4883-bdd8-28eeba0d3230");
                public static readonly Nortavex.Business.Constants.Info PaymentModeSepa = new Nortavex.Business.Constants.Info("07064027-aefb-46f5-8bb2-cd8637fa7d5f");
                public static readonly Nortavex.Business.Constants.Info PaymentModeForeign = new Nortavex.Business.Constants.Info("d54407a1-5c56-4cad-806c-90e43ddd9e64");
                public static readonly Nortavex.Business.Constants.Info PaymentModeQR = new Nortavex.Business.Constants.Info("82418c27-1fa7-42db-8cbf-6ba30d59a639");
                public static readonly Nortavex.Business.Constants.Info PaymentFileTypeIso20022 = new Nortavex.Business.Constants.Info("86d4a10d-a7da-40d2-a886-33b7d52b0850");
                public static readonly Nortavex.Business.Constants.Info EbicsConnectorStatusCreated = new Nortavex.Business.Constants.Info("186d3502-5d94-4bb0-a41d-bd6f67b1019c");
                public static readonly Nortavex.Business.Constants.Info EbicsConnectorStatusIniSent = new Nortavex.Business.Constants.Info("2b2f0396-51c5-4fcd-9589-9d422162ea8c");
                public static readonly Nortavex.Business.Constants.Info EbicsConnectorStatusHiaSent = new Nortavex.Business.Constants.Info("af053a6e-233b-4255-95f5-3bdf280b3caa");
                public static readonly Nortavex.Business.Constants.Info EbicsConnectorStatusIniAndHiaSent = new Nortavex.Business.Constants.Info("1dfde3bc-91ac-4802-b9f9-d715d8cb3f27");
                public static readonly Nortavex.Business.Constants.Info EbicsConnectorStatusActivated = new Nortavex.Business.Constants.Info("36763d1a-6d5f-41f3-84b1-0fad9a8dd6d6");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusCreated = new Nortavex.Business.Constants.Info("e8547f33-c36b-4862-a67f-8271bc857496");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusSent = new Nortavex.Business.Constants.Info("0385a59f-bace-47f5-bbba-d82c678fb6ad");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusPendingForStatusReport = new Nortavex.Business.Constants.Info("f067bced-bcfb-4b48-94a1-94e98ed54280");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusFailed = new Nortavex.Business.Constants.Info("d896d4ae-ff79-4d1a-b7f2-5b48dff713d0");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusFinished = new Nortavex.Business.Constants.Info("d7af2667-ee45-4e8d-ac68-8b6044fd0465");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusFailedUnrecoverable = new Nortavex.Business.Constants.Info("67e97eff-916c-4e09-9080-78e6c4cf4a38");
                public static readonly Nortavex.Business.Constants.Info EbicsTransactionStatusFinishedWithoutStatusReport = new Nortavex.Business.Constants.Info("c1e0a391-175a-4a09-9c46-4c75525b64b3");
                public static readonly Nortavex.Business.Constants.Info BatchBookingIndividual = new Nortavex.Business.Constants.Info("19a114bd-c999-4f21-bf81-d94c061c09e1");
                public static readonly Nortavex.Business.Constants.Info BatchBookingCollective = new Nortavex.Business.Constants.Info("ab484273-6489-4fed-9197-c9272d76b965");
                public static readonly Nortavex.Business.Constants.Info PaymentChargingRulePaidByDebtor = new Nortavex.Business.Constants.Info("22e30d48-bcdf-40c8-90b2-134955cf760d");
                public static readonly Nortavex.Business.Constants.Info PaymentChargingRulePaidByCreditor = new Nortavex.Business.Constants.Info("031d39a8-2510-461b-ba3c-f51bc4e58475");
                public static readonly Nortavex.Business.Constants.Info PaymentChargingRuleBreakDownOfCosts = new Nortavex.Business.Constants.Info("a97373e2-daa1-4871-bc23-006c86e41feb");
            }
            public static class Groups
            {
                /// <summary>
                /// PaymentMethods and the three PaymentMethods* groups below are separate handles;
                /// nothing here derives membership in one from another.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PaymentMethods = new Nortavex.Business.Constants.BusinessObjectGroupInfo("59861711-4bb3-49a1-a1a3-a4abbaaa37a6");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo BankAccounts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("206d7d9c-7ce7-4985-ad28-7a995ec026cf");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorDocumentsForGeneralLedgerTransfer = new Nortavex.Business.Constants.BusinessObjectGroupInfo("d160beee-fa83-4df4-98c2-f643307d5cb4");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CreditorDocumentsForGeneralLedgerTransfer = new Nortavex.Business.Constants.BusinessObjectGroupInfo("cb1d3226-f5ee-481f-903f-4d67732b1e43");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo FinancialDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("29453005-25d1-42c8-827b-7c2ef89dbf88");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo FinancialDocumentItems = new Nortavex.Business.Constants.BusinessObjectGroupInfo("282beb9f-d903-45e9-bec8-466ef5545769");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo DebtorDunningNoticeDocuments = new Nortavex.Business.Constants.BusinessObjectGroupInfo("20690b88-9988-4c24-a7f3-55c120674d8b");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PaymentMethodsBankAccount = new Nortavex.Business.Constants.BusinessObjectGroupInfo("3041ad29-794d-4916-b694-f1a39f4aaaba");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PaymentMethodsCashAccount = new Nortavex.Business.Constants.BusinessObjectGroupInfo("8d8cb8f5-1730-4c5e-88d3-669f0926ef02");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo PaymentMethodsCreditCardAccount = new Nortavex.Business.Constants.BusinessObjectGroupInfo("396c98af-520f-494a-be4e-546b00d87a7b");
            }
            public static class Reports
            {
                public static readonly Nortavex.Business.Constants.Info AccountBalance = new Nortavex.Business.Constants.Info("2b295384-4751-40ea-99f2-5d6d1b3dd3c7");
                public static readonly Nortavex.Business.Constants.Info DebtorAccountStatement = new Nortavex.Business.Constants.Info("75387ea9-7ba5-4bbd-b58a-22f4cc50a4e0");
                public static readonly Nortavex.Business.Constants.Info VatDeclaration = new Nortavex.Business.Constants.Info("b00a72ad-b1ca-4d3a-ae32-418f21776036");
                public static readonly Nortavex.Business.Constants.Info VatDeclarationLegacy = new Nortavex.Business.Constants.Info("352c650e-45bb-4e17-a875-cc3c5dea9cc3");
                public static readonly Nortavex.Business.Constants.Info LiquidityPlaning = new Nortavex.Business.Constants.Info("237010c3-3f43-4c23-a966-aada8dea26a5");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\CustomerServices module.
        /// </summary>
        public static class CustomerServices
        {
            /// <summary>Property names (value = the property's name).</summary>
            public static class PropertyNames
            {
                public static class MaintenanceObject
                {
                    public static class Input
                    {
                        public const string InvestmentAmountCC = "MaintenanceObject_Input_InvestmentAmountCC";
                    }
                }
            }

            /// <summary>
            /// Property names of customer service objects, as the tables name their columns.
            /// </summary>
            public static class Fields
            {
                public const string Case_ID = "Case_ID";
                public const string Case_BOID = "Case_BOID";
                public const string Case_Number = "Case_Number";
                public const string Case_Subject = "Case_Subject";
                public const string Case_ReportedDate = "Case_ReportedDate";
                public const string Case_AccountContact_ID = "Case_AccountContact_ID";
                public const string Case_AssignedTo_Personnel_ID = "Case_AssignedTo_Personnel_ID";
                public const string Case_Project_ID = "Case_Project_ID";
                public const string Case_Status_Dimension_ID = "Case_Status_Dimension_ID";
                public const string Case_Priority_Dimension_ID = "Case_Priority_Dimension_ID";
                public const string Case_Flag_Dimension_ID = "Case_Flag_Dimension_ID";
                public const string Case_DeliveryNote_SalesDocument_ID = "Case_DeliveryNote_SalesDocument_ID";
                /// <summary>
                /// Sales.Properties builds ItemId, ItemDocumentId and ItemNodeOrder from
                /// SalesDocumentItem_ID, SalesDocumentItem_SalesDocument_ID and
                /// SalesDocumentItem_NodeOrder, so editing those values changes the Sales
                /// properties too.
                /// </summary>
                public const string SalesDocumentItem_ID = "SalesDocumentItem_ID";
                public const string SalesDocumentItem_BOID = "SalesDocumentItem_BOID";
                public const string SalesDocumentItem_SalesDocument_ID = "SalesDocumentItem_SalesDocument_ID";
                public const string SalesDocumentItem_PositionNumber = "SalesDocumentItem_PositionNumber";
                public const string SalesDocumentItem_NodeOrder = "SalesDocumentItem_NodeOrder";
                public const string SalesDocumentItem_Product_ID = "SalesDocumentItem_Product_ID";
                public const string SalesDocumentItem_ProductVariant_ID = "SalesDocumentItem_ProductVariant_ID";
                public const string SalesDocumentItem_Name = "SalesDocumentItem_Name";
                public const string SalesDocumentItem_Name2 = "SalesDocumentItem_Name2";
                public const string SalesDocumentItem_DisplayName = "SalesDocumentItem_DisplayName";
                public const string SalesDocumentItem_Description = "SalesDocumentItem_Description";
                public const string SalesDocumentItem_Quantity = "SalesDocumentItem_Quantity";
                public const string SalesDocumentItem_Unit_ID = "SalesDocumentItem_Unit_ID";
                public const string SalesDocumentItem_Prize = "SalesDocumentItem_Prize";
                public const string SalesDocumentItem_Amount = "SalesDocumentItem_Amount";
                public const string SalesDocumentItem_IncludeInSum = "SalesDocumentItem_IncludeInSum";
                public const string SalesDocumentItem_Priority_Dimension_ID = "SalesDocumentItem_Priority_Dimension_ID";
                public const string SalesDocumentItem_Flag_Dimension_ID = "SalesDocumentItem_Flag_Dimension_ID";

                public static class MaintenanceObjectSalesItem
                {
                    /// <summary>
                    /// These nested constants hold different text from the outer Fields constants
                    /// with similar names. Inside this nested class, the simple name
                    /// SalesDocumentItem_ID means the nested constant, not
                    /// Fields.SalesDocumentItem_ID.
                    /// </summary>
                    public const string MaintenanceObject_ID = "MaintenanceObjectSalesItem_MaintenanceObject_ID";
                    public const string SalesDocumentItem_ID = "MaintenanceObjectSalesItem_SalesDocumentItem_ID";
                }
            }
            /// <summary>
            /// User settings keys of the service order and product item previews.
            /// </summary>
            public static class ServiceOrders
            {
                public const string WidgetUserSettingsKey = "ServiceOrdersWidgetUserSettingsKey";
            }
            public static class ProductItems
            {
                public const string WidgetUserSettingsKey = "ProductItemsWidgetUserSettingsKey";
            }
            public static class Objects
            {
                /// <summary>
                /// A TranslationKeyInfo among Info handles: it has Key but no Guid or Id, and
                /// nothing here sends it to the portal.
                /// </summary>
                public static readonly Nortavex.Business.Constants.TranslationKeyInfo PositionShort = new Nortavex.Business.Constants.TranslationKeyInfo("PositionShort");
                public static readonly Nortavex.Business.Constants.Info MeansOfPayment = new Nortavex.Business.Constants.Info("2e0f9d23-b116-4919-a189-f6310e53221c");
                public static readonly Nortavex.Business.Constants.Info SupportRequest = new Nortavex.Business.Constants.Info("7722e5a1-0fec-4dde-9037-94395ca1daf7");
                /// <summary>
                /// ServiceRequestStatus below repeats this GUID as a separate Info, so the first Id
                /// read on each does its own lookup.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatus = new Nortavex.Business.Constants.Info("9e7f107f-18e1-4d39-ae9f-d81803535672");
                public static readonly Nortavex.Business.Constants.Info SupportRequestType = new Nortavex.Business.Constants.Info("5027f5fa-f45b-47de-a66e-ed5498f6e189");
                public static readonly Nortavex.Business.Constants.Info SupportRequestList = new Nortavex.Business.Constants.Info("a8eddb94-1909-4b42-960e-35d9eb82cfc5");
                public static readonly Nortavex.Business.Constants.Info Service = new Nortavex.Business.Constants.Info("faf108a1-c9cc-4d42-9357-e8021cd5dad1");
                public static readonly Nortavex.Business.Constants.Info Expense = new Nortavex.Business.Constants.Info("1d30186d-9b85-4f60-9bd6-d68241c3ef4a");
                public static readonly Nortavex.Business.Constants.Info ExpenseStatus = new Nortavex.Business.Constants.Info("3f94dc4c-d581-4f57-9ddd-cf9db965b995");
                public static readonly Nortavex.Business.Constants.Info ServiceStatus = new Nortavex.Business.Constants.Info("04e10e6b-6a9d-4d18-aa0c-5c96840d562e");
                public static readonly Nortavex.Business.Constants.Info KnowledgeBaseArticleStatus = new Nortavex.Business.Constants.Info("298a6080-5b92-4f1f-97b8-f35a9c90dd7d");
                /// <summary>
                /// Same GUID as SupportRequestStatus, so both resolve to the same id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info ServiceRequestStatus = new Nortavex.Business.Constants.Info("9e7f107f-18e1-4d39-ae9f-d81803535672");
                public static readonly Nortavex.Business.Constants.Info ChangeStatus = new Nortavex.Business.Constants.Info("8034344e-ea1d-4f87-873f-53253fec963b");
                public static readonly Nortavex.Business.Constants.Info ChangeTaskStatus = new Nortavex.Business.Constants.Info("8dda829c-8637-4c3b-a5ef-290407a33869");
                public static readonly Nortavex.Business.Constants.Info MaintenanceServiceOccurrence = new Nortavex.Business.Constants.Info("abfa46f2-799f-49cf-a673-d10289ec1eb5");
                public static readonly Nortavex.Business.Constants.Info MaintenanceService = new Nortavex.Business.Constants.Info("1dbe50f5-fdd7-4b5b-88c8-a08d836ffe30");
                public static readonly Nortavex.Business.Constants.Info MaintenanceObjectService = new Nortavex.Business.Constants.Info("6554c19d-55d6-4058-a8bc-7c6fdecbc241");
                public static readonly Nortavex.Business.Constants.Info MaintenanceObject = new Nortavex.Business.Constants.Info("2efe8b95-e5e0-401c-98e1-1861012384d4");
                public static readonly Nortavex.Business.Constants.Info MaintenanceObjectType = new Nortavex.Business.Constants.Info("625302c2-76b3-472a-9e42-750e1dfb206f");
                public static readonly Nortavex.Business.Constants.Info MaintenanceObjectCounter = new Nortavex.Business.Constants.Info("c618cf62-419a-437b-9c97-1be918ace623");
                public static readonly Nortavex.Business.Constants.Info MaintenanceObjectSalesItemRelation = new Nortavex.Business.Constants.Info("3e3863ae-02ba-44fb-84a9-97d4c5106605");
                public static readonly Nortavex.Business.Constants.Info MaintenanceTask = new Nortavex.Business.Constants.Info("2125ba7f-97a5-485d-8364-232ddcf7571b");
                public static readonly Nortavex.Business.Constants.Info MaintenanceTaskItem = new Nortavex.Business.Constants.Info("a111d23f-818f-4fb1-9b42-5a887925eb2c");
                public static readonly Nortavex.Business.Constants.Info ServiceOccurrenceValidationWizard = new Nortavex.Business.Constants.Info("76e47796-8b8c-4d05-8979-6991b5fbe722");
                public static readonly Nortavex.Business.Constants.Info ExpensesList = new Nortavex.Business.Constants.Info("493f2419-399c-4efb-b17c-e3c68bfb1f68");
                public static readonly Nortavex.Business.Constants.Info ReportExpensesWizard = new Nortavex.Business.Constants.Info("cac48fec-7732-4402-b12a-7cb340dd98e1");
                public static readonly Nortavex.Business.Constants.Info ExpenseReport = new Nortavex.Business.Constants.Info("4a19c1fc-566e-4218-8e8a-ee835adf4649");
                public static readonly Nortavex.Business.Constants.Info TimeRecords = new Nortavex.Business.Constants.Info("b42c3490-d853-45a2-b77f-68290b0adfc6");
                public static readonly Nortavex.Business.Constants.Info EmployeeAttendanceTime = new Nortavex.Business.Constants.Info("95c53ac5-8c84-475a-a607-11c74a1a48fd");
                public static readonly Nortavex.Business.Constants.Info ChangeRequest = new Nortavex.Business.Constants.Info("4906755f-bfc7-4939-b2bd-693d6535fc36");
                public static readonly Nortavex.Business.Constants.Info RentalObjectState = new Nortavex.Business.Constants.Info("74317788-6805-4749-8fbc-9e7ca8b191ba");
                public static readonly Nortavex.Business.Constants.Info RentalObject = new Nortavex.Business.Constants.Info("208cb661-ee37-4c91-a716-9d8d24b7d060");
                public static readonly Nortavex.Business.Constants.Info RentalNote = new Nortavex.Business.Constants.Info("b39db223-982e-4e22-9c15-94a1b6fd2591");
                public static readonly Nortavex.Business.Constants.Info RentalPause = new Nortavex.Business.Constants.Info("3f5258d0-0e03-4929-86b2-c95ddb464221");
                public static readonly Nortavex.Business.Constants.Info RentalPauseDialog = new Nortavex.Business.Constants.Info("a639cb7e-2d14-4dd3-82ec-5590989cd443");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStateWizard = new Nortavex.Business.Constants.Info("4feac3a7-32b0-4858-a948-12280f7761b6");
                public static readonly Nortavex.Business.Constants.Info ChecklistItem = new Nortavex.Business.Constants.Info("2ea9ab87-f8d8-4585-8529-e11fbd8faa50");
            }
            public static class Groups
            {
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CustomerServiceObjects = new Nortavex.Business.Constants.BusinessObjectGroupInfo("3fcfbdce-e273-49d1-8a93-b06950205df7");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo ServiceOrder = new Nortavex.Business.Constants.BusinessObjectGroupInfo("9589f953-11d0-465f-9ce3-155a62bcf67a");
            }
            public static class Registry
            {
                /// <summary>
                /// These settings use every reader type, each with its own rule for an empty entry.
                /// Booleans are decided by the portal's accessor, item ValueId and Int32 give 0,
                /// and the three DateTime entries give DateTime.MinValue.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean EnableItemsForServiceOrder = new Nortavex.Business.Constants.RegistryInfoBoolean("2ab043eb-bfa2-4341-8d46-f26e4fd54d1a");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean SupportRequestWorkflowEnabled = new Nortavex.Business.Constants.RegistryInfoBoolean("3ef02d29-7fdd-4cec-9c4f-f06f388968b2");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem SupportRequestDefaultWorkflow = new Nortavex.Business.Constants.RegistryInfoItem("52c9ed4e-03ac-4db1-be4d-e429417b1394");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem SupportRequestDefaulReport = new Nortavex.Business.Constants.RegistryInfoItem("685be3a4-55fc-4a36-be3c-05c5b99b9599");
                /// <summary>
                /// Whole days, parsed on each read: "7" gives 7, and "7 days" throws
                /// InvalidOperationException.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 ScheduleServiceMaxDays = new Nortavex.Business.Constants.RegistryInfoInt32("06a4691d-24ca-4734-81cc-b5b4ab9ad0a9");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MaintenanceServiceScheduleValidationDays = new Nortavex.Business.Constants.RegistryInfoInt32("bea55cda-b436-4e65-a83e-a0a70b4050cb");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean MaintenanceServiceScheduleGenerateMissing = new Nortavex.Business.Constants.RegistryInfoBoolean("d0dcd719-1277-418f-b73d-a24c15310018");
                /// <summary>
                /// An unset entry reads as DateTime.MinValue; unparsable text throws
                /// InvalidOperationException.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoDateTime ServiceOrderDispositionStartDate = new Nortavex.Business.Constants.RegistryInfoDateTime("f060c750-8114-45dd-8e50-55267a0477aa");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 LockServicesAfterDays = new Nortavex.Business.Constants.RegistryInfoInt32("7bf7d6cc-7821-4718-96a6-e7373c0d71e8");
                /// <summary>
                /// DateTime reader: while unset it reads as DateTime.MinValue. A test such as date
                /// &lt;= LockServicesUpToDate.Value is therefore false for every real date until a
                /// value is stored.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoDateTime LockServicesUpToDate = new Nortavex.Business.Constants.RegistryInfoDateTime("aca756b1-c162-483e-8871-cd59a1ffcfd8");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem AppointmentServiceDefaultProduct = new Nortavex.Business.Constants.RegistryInfoItem("590190eb-0f3d-4c08-b119-0b4497c47957");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean UseTeamEmailAddressForCustomerServiceEmails = new Nortavex.Business.Constants.RegistryInfoBoolean("ff035d2c-5b61-4bd0-b993-9fff4ff4ed52");
                /// <summary>
                /// ValueId resolves the stored GUID on each read; 0 means none is stored.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem RentalProvisionFeeProduct = new Nortavex.Business.Constants.RegistryInfoItem("82d5216c-5183-466c-b630-a33116f15930");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem RentalTransportFlatRateProduct = new Nortavex.Business.Constants.RegistryInfoItem("fddcbdd8-366d-49e1-8860-266c0c1e5133");
                public static readonly Nortavex.Business.Constants.RegistryInfoDateTime RentalDispositionStartDate = new Nortavex.Business.Constants.RegistryInfoDateTime("334e0891-57eb-455d-8bca-47ea946f01bf");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem RentalRepairServiceOrderTeam = new Nortavex.Business.Constants.RegistryInfoItem("80dc59f1-cd53-4cee-b4c2-caa95a4df23b");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ActiveChecklist = new Nortavex.Business.Constants.RegistryInfoBoolean("aac7ac93-b0f0-4b58-8aa4-0e56929e8c7f");
            }
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusNotClassified = new Nortavex.Business.Constants.Info("b13763aa-daab-418a-a3aa-a5b48bd7524d");
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusNotStarted = new Nortavex.Business.Constants.Info("eedf236b-cd9f-49dc-9594-a582081575dd");
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusInProcess = new Nortavex.Business.Constants.Info("3c846afb-9ddc-47fd-8706-6a6caa24899a");
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusRejected = new Nortavex.Business.Constants.Info("ae52e790-1af2-409d-aca6-34ff4c948968");
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusDeferred = new Nortavex.Business.Constants.Info("6488db4a-5800-4432-9da3-011a2331e4d3");
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusWaitingForCompletion = new Nortavex.Business.Constants.Info("95df82e9-ed10-4f7a-a224-b3e023431b83");
                public static readonly Nortavex.Business.Constants.Info SupportRequestStatusClosed = new Nortavex.Business.Constants.Info("4bb13489-df28-4afc-9ab8-497fdda426f4");
                public static readonly Nortavex.Business.Constants.Info ChangeRequestStatusInProcess = new Nortavex.Business.Constants.Info("6b1fbfce-55d6-423d-865a-8ba0c78f6aa0");
                public static readonly Nortavex.Business.Constants.Info ChangeRequestStatusClosed = new Nortavex.Business.Constants.Info("24527c7a-831c-4d5d-b16e-a76640da2b16");
                public static readonly Nortavex.Business.Constants.Info ExpenseStatusInProgress = new Nortavex.Business.Constants.Info("4e55f908-c87c-4a92-a7c9-e1d57a51fbb4");
                public static readonly Nortavex.Business.Constants.Info ExpenseStatusSubmitted = new Nortavex.Business.Constants.Info("e028fd21-db20-4f05-9670-2f0266de92a1");
                public static readonly Nortavex.Business.Constants.Info ExpenseStatusProcessed = new Nortavex.Business.Constants.Info("d2f81000-4f50-466c-baf6-d9b4b04c642c");
                public static readonly Nortavex.Business.Constants.Info ExpenseStatusRejected = new Nortavex.Business.Constants.Info("ae0fbe0e-af44-421c-a1b0-8d82d8aae6df");
                public static readonly Nortavex.Business.Constants.Info ExpenseReportStatusInProgress = new Nortavex.Business.Constants.Info("85f05149-6ab3-492d-abe0-9e6d80034959");
                public static readonly Nortavex.Business.Constants.Info ExpenseReportStatusReleased = new Nortavex.Business.Constants.Info("0e092a6b-e702-4415-931f-0014a842fccd");
                public static readonly Nortavex.Business.Constants.Info ExpenseReportStatusApproved = new Nortavex.Business.Constants.Info("c377cfb0-fdf0-4410-8192-48ce16abe167");
                public static readonly Nortavex.Business.Constants.Info ExpenseReportStatusPartiallyTransfered = new Nortavex.Business.Constants.Info("25e535f7-fe98-4635-89a1-3afde47cf86b");
                public static readonly Nortavex.Business.Constants.Info ExpenseReportStatusCompleted = new Nortavex.Business.Constants.Info("efa40212-de33-4360-ba98-96e49b0f1e69");
                public static readonly Nortavex.Business.Constants.Info ServiceStatusManuallyClosed = new Nortavex.Business.Constants.Info("eaa73198-677f-4c85-a657-d16afdcb9155");
                public static readonly Nortavex.Business.Constants.Info ServiceStatusInvoiced = new Nortavex.Business.Constants.Info("25fc9867-4d66-4ac8-8ded-bdafbd164747");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStatusAvailable = new Nortavex.Business.Constants.Info("087e4642-7fb5-4a50-bbdb-7917ce74ad1a");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStatusRented = new Nortavex.Business.Constants.Info("8fced893-1714-44cd-9c32-ce4fe84117bd");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStatusInPreparation = new Nortavex.Business.Constants.Info("960c11de-5500-4f54-a75b-5445adad6728");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStatusInRepair = new Nortavex.Business.Constants.Info("5c4e6c58-7bad-41a8-9089-4d42844d2acb");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStatusFreeCustomer = new Nortavex.Business.Constants.Info("636c9de5-c86f-4aa7-8bf8-eaf962f8bf38");
                public static readonly Nortavex.Business.Constants.Info RentalObjectStatusAfterPurchaseOrBeforeSaleModification = new Nortavex.Business.Constants.Info("678d8bd8-cbd0-4652-90d9-8f450cf9e188");
            }
            public static class Filters
            {
                public static readonly Nortavex.Business.Constants.Info ServiceOrderDispositionPersonnelIsActive = new Nortavex.Business.Constants.Info("d765070b-aca2-4308-b597-b73d6ad54f47");
            }
        }
        /// <summary>
        /// Company permission clusters, the role names 016's CurrentCompanySelectorCache checks.
        /// </summary>
        public static class Companies
        {
            /// <summary>
            /// A cluster name as const text; it is not a GUID and is never resolved here.
            /// </summary>
            public static class Clusters
            {
                public const string Sales = "Sales";
            }
        }

        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Organization module.
        /// </summary>
        public static class Organization
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info Company = new Nortavex.Business.Constants.Info("73282322-ad0b-4ad0-a08c-4af49deee133");
                public static readonly Nortavex.Business.Constants.Info CompanySite = new Nortavex.Business.Constants.Info("148873ea-e563-40ef-9ebd-f682f95f00f3");
                public static readonly Nortavex.Business.Constants.Info CompanySiteType = new Nortavex.Business.Constants.Info("569ecb58-c97f-4a69-b03f-4288c87bf9fc");
                public static readonly Nortavex.Business.Constants.Info Employee = new Nortavex.Business.Constants.Info("704b5049-e657-4d8e-8328-d6d6e0141384");
                public static readonly Nortavex.Business.Constants.Info Team = new Nortavex.Business.Constants.Info("a4c1dd60-bc8d-4b51-b832-22b7a4b50101");
                public static readonly Nortavex.Business.Constants.Info PersonnelCompanyPermissions = new Nortavex.Business.Constants.Info("1eea5e5e-c039-41aa-8b21-892289bde186");
                public static readonly Nortavex.Business.Constants.Info Holiday = new Nortavex.Business.Constants.Info("b42f3d27-2e9c-4926-a12a-36a5e57f1b8a");
                public static readonly Nortavex.Business.Constants.Info Absence = new Nortavex.Business.Constants.Info("f41d7a2c-6e22-42b8-b7c7-5399a6ed3868");
                public static readonly Nortavex.Business.Constants.Info WorkCalendar = new Nortavex.Business.Constants.Info("2a17d37e-beb6-4116-9277-6d85f4a312d2");
                public static readonly Nortavex.Business.Constants.Info WorkCalendarDay = new Nortavex.Business.Constants.Info("cbf8119b-b1e6-4dbd-a24c-7c78a8864e0c");
                public static readonly Nortavex.Business.Constants.Info AdditionWorkTime = new Nortavex.Business.Constants.Info("fd367bca-2634-4ef9-97dc-cf3033af96ff");
                public static readonly Nortavex.Business.Constants.Info WorkTimeReduction = new Nortavex.Business.Constants.Info("ab3a961c-c063-4789-a43c-621101781da7");
                public static readonly Nortavex.Business.Constants.Info EmployeeWorkCalendarAssignment = new Nortavex.Business.Constants.Info("69931c87-e844-49ef-818f-a4f04ef2be0e");
                public static readonly Nortavex.Business.Constants.Info CalendarView = new Nortavex.Business.Constants.Info("e05c79e0-7ffb-422d-974f-39b1d6119ee9");
                public static readonly Nortavex.Business.Constants.Info WebUser = new Nortavex.Business.Constants.Info("c224403a-909d-48b1-8367-3f50004e7c0c");
                public static readonly Nortavex.Business.Constants.Info CompanySalesDocumentSetting = new Nortavex.Business.Constants.Info("e1e1e41f-dcf4-407f-92bb-6433ddf56360");
                public static readonly Nortavex.Business.Constants.Info CompanySiteSalesDocumentSetting = new Nortavex.Business.Constants.Info("383c4b30-3ffd-4192-a5a9-62a13d82029b");
                public static readonly Nortavex.Business.Constants.Info CompanyPurchaseDocumentSetting = new Nortavex.Business.Constants.Info("8d0309bf-a903-49c0-99ef-60ab64350087");
                public static readonly Nortavex.Business.Constants.Info CompanySitePurchaseDocumentSetting = new Nortavex.Business.Constants.Info("653b3eaa-aa79-43f9-926d-259b0605a81a");
                public static readonly Nortavex.Business.Constants.Info CompanyReportText = new Nortavex.Business.Constants.Info("6b80f3bd-2c2e-4b08-bd55-7670d43a1483");
            }
            public static class Groups
            {
                /// <summary>
                /// Companies, CompanySites and Employees appear in
                /// Common.Relations.AdditionalRelationGuids by Guid text; Teams does not.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Companies = new Nortavex.Business.Constants.BusinessObjectGroupInfo("50d4de5e-f139-4d78-a861-38b10a6a5691");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo CompanySites = new Nortavex.Business.Constants.BusinessObjectGroupInfo("d24708b3-a6a3-45a1-bb24-35e4a6ce4e52");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Employees = new Nortavex.Business.Constants.BusinessObjectGroupInfo("bf18e7d7-ffc0-4899-bb91-76b7411fdb6e");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Teams = new Nortavex.Business.Constants.BusinessObjectGroupInfo("c9ad4121-91b8-482e-b48c-4254d3ec7ed7");
            }
            public static class Roles
            {
                /// <summary>
                /// Role handles resolve lazily like other Info; nothing here checks whether a user
                /// holds the role.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info HumanResources = new Nortavex.Business.Constants.Info("f4ed5b0b-9388-4e7d-afbd-2b31d69b500e");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\DocumentManagement module.
        /// </summary>
        public static class DocumentManagement
        {
            /// <summary>Grids of the forms by control name.</summary>
            public static class Grids
            {
                /// <summary>
                /// A class holding a control name, unrelated to the Documents handles in Objects,
                /// Roles and Groups.
                /// </summary>
                public static class Documents
                {
                    public const string Name = "TGDocuments";
                }
            }

            public static class Objects
            {
                // GUID as DocumentBase creates a document version with it.
                public static readonly Nortavex.Business.Constants.Info DocumentVersion = new Nortavex.Business.Constants.Info("2de89eb1-afb7-404f-86ff-4ca32d5890e9");
                /// <summary>
                /// Common.Relations.AdditionalRelationGuids includes this object's GUID text; it is
                /// the only Objects entry in that list, which otherwise holds group GUIDs.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Document = new Nortavex.Business.Constants.Info("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8");
                public static readonly Nortavex.Business.Constants.Info DocumentLink = new Nortavex.Business.Constants.Info("f5ce0de0-7980-4e72-9316-c838aae2f5a0");
                public static readonly Nortavex.Business.Constants.Info DocumentAttachmentLink = new Nortavex.Business.Constants.Info("53bf03eb-dd5b-4550-8297-8f9531c3a280");
                public static readonly Nortavex.Business.Constants.Info AccountingSourceDocument = new Nortavex.Business.Constants.Info("a9e4302a-0b54-4cbb-a6c9-8534e76439bc");
                /// <summary>
                /// Three different handles are named Documents in this module, in Objects, Roles
                /// and Groups, each with its own GUID. The enclosing class decides which one is
                /// meant.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Documents = new Nortavex.Business.Constants.Info("f44b7d3a-c960-400d-bda7-5db68526af36");
                public static readonly Nortavex.Business.Constants.Info CheckedOutDocuments = new Nortavex.Business.Constants.Info("c573cc01-a3b9-4322-b054-1427974a88f8");
                public static readonly Nortavex.Business.Constants.Info DeletedDocuments = new Nortavex.Business.Constants.Info("c720040c-80bf-41e9-b016-9b2580a05aad");
                public static readonly Nortavex.Business.Constants.Info DocumentWebLink = new Nortavex.Business.Constants.Info("8630a8cc-71e9-4512-b134-be269880a780");
                public static readonly Nortavex.Business.Constants.Info DocumentInbox = new Nortavex.Business.Constants.Info("4999cd83-7b9f-4d7c-ae69-26feb4f53db9");
                public static readonly Nortavex.Business.Constants.Info DocumentSecurity = new Nortavex.Business.Constants.Info("2eef78da-605a-4e5a-b8cd-79aa0adc52bf");
                public static readonly Nortavex.Business.Constants.Info DocumentSecurityWizard = new Nortavex.Business.Constants.Info("a803f81f-cf9e-4211-9a73-01289ef39761");
                public static readonly Nortavex.Business.Constants.Info DocumentSecurityRelation = new Nortavex.Business.Constants.Info("7a5fe7cd-cbcc-4f81-b83a-47ecc2c21abc");
                public static readonly Nortavex.Business.Constants.Info SecurityEntryType = new Nortavex.Business.Constants.Info("50a1c9ac-8ba4-482b-8b11-fb4a8b930661");
            }
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean EnableDigitalSignatureForZugFerdDocuments = new Nortavex.Business.Constants.RegistryInfoBoolean("6eb2d768-a323-4749-8700-b9f03de2368e");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean EnableDigitalSignatureForDocuments = new Nortavex.Business.Constants.RegistryInfoBoolean("c1b97d49-3cb8-4d43-bd14-6f964f42e1ab");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean EverybodyCanEditPublicDocuments = new Nortavex.Business.Constants.RegistryInfoBoolean("8909240a-1b89-4bb7-a7cc-bded35f29b26");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 ExplorerDocumentIdentifiersNumber = new Nortavex.Business.Constants.RegistryInfoInt32("6947bb46-947c-4e7e-849a-56b0f0af5b37");
                /// <summary>
                /// Also an item reference, but GetDefaultDocumentSecurityDimensionId reads
                /// DefaultDocumentSecurity below, not this entry.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultSecurityForDocumentsCreatedFromAttachments = new Nortavex.Business.Constants.RegistryInfoItem("146b7c74-fcae-4221-96ff-f547ead9fdd5");
                public static readonly Nortavex.Business.Constants.RegistryInfoString ServerArchivePath = new Nortavex.Business.Constants.RegistryInfoString("ad55f3ab-dcea-4d4c-8dbf-fae3f11e6dc8");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MaximumDocumentAndAttachmentSizeMB = new Nortavex.Business.Constants.RegistryInfoInt32("25401970-1069-48ee-a6b6-8aace48bd5be");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ProhibitPublicSecurity = new Nortavex.Business.Constants.RegistryInfoBoolean("526a8961-a6bf-4e3c-9995-62e7bf07e92d");
                /// <summary>
                /// Read up to twice per call of GetDefaultDocumentSecurityDimensionId, and each
                /// read resolves the stored GUID again.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoItem DefaultDocumentSecurity = new Nortavex.Business.Constants.RegistryInfoItem("8ff0dc15-45c9-47d4-b421-8d2278c8c4d2");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 DeleteTemporaryFilesAfterDays = new Nortavex.Business.Constants.RegistryInfoInt32("81f9eafb-614f-454c-b420-5532091224f9");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean DocumentViewModeThumbnailActive = new Nortavex.Business.Constants.RegistryInfoBoolean("89ca9c5d-0da6-4ca9-93d3-82b4aefae63d");
            }
            public static class Dimensions
            {
                /// <summary>
                /// Default security dimension for new documents. The checks run in order. First, if
                /// public security is prohibited, Private is returned, even when a default is
                /// configured. Next, if no default GUID is stored (ValueId 0), Private is returned.
                /// Otherwise the configured default's id is returned. Each read queries the
                /// registry again.
                /// </summary>
                public static long GetDefaultDocumentSecurityDimensionId
                {
                    get
                    {
                        // When this flag is true the property returns before
                        // DefaultDocumentSecurity is read at all, so an unresolvable stored GUID
                        // raises no error on this path.
                        if (Nortavex.Business.Constants.DocumentManagement.Registry.ProhibitPublicSecurity.Value)
                        {
                            // DocumentSecurityPrivate.Id is resolved once and then cached by its
                            // Lazy, unlike the two registry values, which are read on every call.
                            return DocumentSecurityPrivate.Id;
                        }
                        else if (Nortavex.Business.Constants.DocumentManagement.Registry.DefaultDocumentSecurity.ValueId == 0L)
                        {
                            // A failed lookup of the stored GUID throws InvalidOperationException
                            // from ValueId instead of falling back to Private.
                            return DocumentSecurityPrivate.Id;
                        }
                        else
                        {
                            // A second ValueId read: the registry is read and the GUID resolved
                            // again, so a call that returns the configured default does two
                            // lookups. Example: flag false and a stored GUID that resolves to 17
                            // returns 17.
                            return Nortavex.Business.Constants.DocumentManagement.Registry.DefaultDocumentSecurity.ValueId;
                        }
                    }
                }
                /// <summary>
                /// Declared after the property that uses it. This is harmless because the property
                /// only reads it when called, after static initialisation.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentSecurityPrivate = new Nortavex.Business.Constants.Info("02a9ff71-9dc4-429b-a899-a9bb69e2b77e");
                /// <summary>
                /// GetDefaultDocumentSecurityDimensionId never returns this handle directly; it
                /// returns public security only when the configured default resolves to the same
                /// id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info DocumentSecurityPublic = new Nortavex.Business.Constants.Info("48302ece-4264-4684-8d90-49e6558b5be6");
                public static readonly Nortavex.Business.Constants.Info DocumentSecurityCustom = new Nortavex.Business.Constants.Info("ce90a02a-ef4c-44e7-9876-62a9880d3f3a");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleContactAvatar = new Nortavex.Business.Constants.Info("ab04c889-f7c8-4934-ac71-4600ca6a9f87");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleMaintenanceObjectAvatar = new Nortavex.Business.Constants.Info("f34991f6-4f11-40a2-8110-1bd418b6679f");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleProductAvatar = new Nortavex.Business.Constants.Info("93f144a0-e756-4356-b9e2-b623c6d36d28");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleProductDocumentation = new Nortavex.Business.Constants.Info("786e6bfc-98a9-47b6-8944-a1520f157bce");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleProductShopImage = new Nortavex.Business.Constants.Info("cf16e33e-9479-49e2-9065-e08d071d7351");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleProductShopMainImage = new Nortavex.Business.Constants.Info("9142e924-66d0-4dee-9457-4fbabdf375c5");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleProductShopDocumentation = new Nortavex.Business.Constants.Info("2870f1a6-c03b-4857-a435-399aa8de49ac");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleExpenseAvatar = new Nortavex.Business.Constants.Info("01e81e31-17f9-4f49-9d70-bae19b2f0383");
                public static readonly Nortavex.Business.Constants.Info DocumentLinkRoleSalesDocumentReport = new Nortavex.Business.Constants.Info("e04cba85-c6d7-4b8b-8f62-eacd641b347e");
                public static readonly Nortavex.Business.Constants.Info DocumentPersonnelSecuritySetting = new Nortavex.Business.Constants.Info("4c013c87-b007-4eab-80df-8aeb6a850260");
                public static readonly Nortavex.Business.Constants.Info DocumentTeamSecuritySetting = new Nortavex.Business.Constants.Info("8df4ffc3-e8e4-42c7-96ee-9243ac95ca30");
                public static readonly Nortavex.Business.Constants.Info DocumentProjectSecuritySetting = new Nortavex.Business.Constants.Info("c7de28a0-c4f1-4e80-8b91-a64df4cb228f");
                public static readonly Nortavex.Business.Constants.Info NoneSerialLetterStatus = new Nortavex.Business.Constants.Info("51b869e1-bcb9-4f98-beef-653e7f69172b");
                public static readonly Nortavex.Business.Constants.Info AutomaticSerialLetterStatus = new Nortavex.Business.Constants.Info("f08b8b99-037a-4428-b36b-974deb7f7ebc");
                public static readonly Nortavex.Business.Constants.Info ManualSerialLetterStatus = new Nortavex.Business.Constants.Info("b42c3633-c69e-4890-96ea-0819e33e0b1a");
            }
            public static class Views
            {
                public static readonly Nortavex.Business.Constants.Info DocumentManagement = new Nortavex.Business.Constants.Info("77c28ca6-e7f3-44be-970d-0d3237cff65e");
                public static readonly Nortavex.Business.Constants.Info DocumentIdentifiers = new Nortavex.Business.Constants.Info("5b55db0c-2018-4ca1-a532-3fa2aa8c6180");
            }
            public static class Roles
            {
                public static readonly Nortavex.Business.Constants.Info Attachments = new Nortavex.Business.Constants.Info("a9639351-92a6-4ecd-9047-a2c022932576");
                public static readonly Nortavex.Business.Constants.Info Documents = new Nortavex.Business.Constants.Info("5ebd25b8-068e-45b9-ab54-033a0202a8b9");
            }
            public static class Groups
            {
                /// <summary>
                /// Declared as plain Info rather than BusinessObjectGroupInfo, so no membership
                /// helpers are available on it.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Documents = new Nortavex.Business.Constants.Info("427651e7-5748-4003-a0ba-ce303e766b64");
            }
            public static class Filters
            {
                /// <summary>
                /// The filter GUIDs in this class mix upper and lower case; each is stored and
                /// passed to GetItemIDbyGUID in the case written.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info InformationModifiedTodayFilter = new Nortavex.Business.Constants.Info("3CD5881F-811C-4B4D-82CE-CE50A15AB1F2");
                public static readonly Nortavex.Business.Constants.Info InformationModifiedYesterdayFilter = new Nortavex.Business.Constants.Info("F6341B5C-2A58-4479-A2DB-9BC0BF468FD5");
                public static readonly Nortavex.Business.Constants.Info InformationModifiedRecentlyFilter = new Nortavex.Business.Constants.Info("C59B6C97-4A52-4DD3-96E1-D4E49B23F753");
                public static readonly Nortavex.Business.Constants.Info InformationModifiedDateRangeFilter = new Nortavex.Business.Constants.Info("173ECAD8-6C1B-4F59-8E5A-43F1AE42CCC1");
                public static readonly Nortavex.Business.Constants.Info MyDocumentsFilter = new Nortavex.Business.Constants.Info("7D3756BE-F2CF-4FB6-B9DD-80C436189979");
                public static readonly Nortavex.Business.Constants.Info OwnerFilter = new Nortavex.Business.Constants.Info("6F23B5E7-A955-4D97-957C-DD576AD19BE4");
                public static readonly Nortavex.Business.Constants.Info CreatedByUserFilter = new Nortavex.Business.Constants.Info("419ef1c5-7a6b-4e42-902e-211513d1665f");
                public static readonly Nortavex.Business.Constants.Info Size10KBFilter = new Nortavex.Business.Constants.Info("DF894076-6714-40C7-9D78-F615E86D83CD");
                public static readonly Nortavex.Business.Constants.Info Size100KBFilter = new Nortavex.Business.Constants.Info("41DB4933-F0F4-48C8-B0A9-B9C7F92D266A");
                public static readonly Nortavex.Business.Constants.Info Size1MBFilter = new Nortavex.Business.Constants.Info("09975c3b-438f-4981-8823-02885602ab00");
                public static readonly Nortavex.Business.Constants.Info Size5MBFilter = new Nortavex.Business.Constants.Info("165e3a09-867d-41b7-bcc8-939f546ec491");
                public static readonly Nortavex.Business.Constants.Info Size10MBFilter = new Nortavex.Business.Constants.Info("77a6c60c-8adc-46d6-a9c7-1dce03ccab95");
                public static readonly Nortavex.Business.Constants.Info SizeOver10MBFilter = new Nortavex.Business.Constants.Info("94192431-01c8-4523-a7b9-f6f77798e218");
                public static readonly Nortavex.Business.Constants.Info CheckedOutFilter = new Nortavex.Business.Constants.Info("D029BFCD-FA93-4937-BDE0-D310C3F28D65");
                public static readonly Nortavex.Business.Constants.Info FavoritesFilter = new Nortavex.Business.Constants.Info("19C4AB0B-D8B7-433D-8991-093F1D301B1D");
                public static readonly Nortavex.Business.Constants.Info ArchivedFilter = new Nortavex.Business.Constants.Info("2220725A-AB2E-4B8F-B32C-A0B4463B1F9C");
                public static readonly Nortavex.Business.Constants.Info NotArchivedFilter = new Nortavex.Business.Constants.Info("8B34ECC9-2354-4DA4-AC77-3F7F13BEFC81");
                public static readonly Nortavex.Business.Constants.Info TypeWordFilter = new Nortavex.Business.Constants.Info("38194CB4-0CFC-4395-8B1B-F18111B2E6BA");
                public static readonly Nortavex.Business.Constants.Info TypeExcelFilter = new Nortavex.Business.Constants.Info("2D05433E-278B-4791-A2F1-ABEEF7E529B3");
                public static readonly Nortavex.Business.Constants.Info TypePowerPointFilter = new Nortavex.Business.Constants.Info("d30ff565-dd6f-4573-8c54-df516315a1d1");
                public static readonly Nortavex.Business.Constants.Info TypeImageFilter = new Nortavex.Business.Constants.Info("d7f827aa-f5c7-40d1-ac46-9876a67c010d");
                public static readonly Nortavex.Business.Constants.Info TypePdfFilter = new Nortavex.Business.Constants.Info("83470e94-183e-46ba-ae57-229dc901b91e");
                public static readonly Nortavex.Business.Constants.Info PublishedForWebUserFilter = new Nortavex.Business.Constants.Info("851c205b-c3ba-47df-be1a-bfed9f846ac2");
                public static readonly Nortavex.Business.Constants.Info PublishedForAllWebUsersFilter = new Nortavex.Business.Constants.Info("4a6296ba-0801-4065-92e8-8007985a65c4");
                public static readonly Nortavex.Business.Constants.Info TagFilter = new Nortavex.Business.Constants.Info("563fe474-66a3-4d15-acd4-fe85a81cc750");
                public static readonly Nortavex.Business.Constants.Info PersonalTagFilter = new Nortavex.Business.Constants.Info("CAFA6C7F-EC8D-431C-BB46-42AA2D9D8151");
                public static readonly Nortavex.Business.Constants.Info ExplorerTagsFilter = new Nortavex.Business.Constants.Info("bc4bcab0-bbe0-4816-9412-5758a8cb7869");
                public static readonly Nortavex.Business.Constants.Info RecentlyUsedFilter = new Nortavex.Business.Constants.Info("977af7c7-0ba1-4656-b182-22c752f0cf00");
                public static readonly Nortavex.Business.Constants.Info AccountFilter = new Nortavex.Business.Constants.Info("d15d1150-be3b-4ad1-b197-4200bf2f81b8");
                public static readonly Nortavex.Business.Constants.Info ContactFilter = new Nortavex.Business.Constants.Info("d1561ba8-af10-4017-ab8a-27cc1bead146");
                public static readonly Nortavex.Business.Constants.Info ProjectFilter = new Nortavex.Business.Constants.Info("211d7470-5b08-4ef6-9314-4504eeb8705b");
                public static readonly Nortavex.Business.Constants.Info ItemsFilter = new Nortavex.Business.Constants.Info("dbbb79b0-c8fb-4e77-b4c8-a9dcfdc33d78");
                public static readonly Nortavex.Business.Constants.Info ProductVariantFilter = new Nortavex.Business.Constants.Info("c4bfb515-f5f8-4b63-acea-6f0d805d4654");
                public static readonly Nortavex.Business.Constants.Info EmployeeFilter = new Nortavex.Business.Constants.Info("2aae89d2-da9d-4630-a306-a6633c5419da");
            }
        }
        /// <summary>
        /// Contains items releated to BusinessObjects within the Nortavex.Prime\Accounts module.
        /// </summary>
        public static class Accounts
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info Account = new Nortavex.Business.Constants.Info("ac83260e-4585-4df0-bc37-8c90649a4e27");
                /// <summary>
                /// Objects.Accounts and Groups.Accounts have different GUIDs. Within Objects, the
                /// simple name Accounts means this field, not the enclosing class.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Accounts = new Nortavex.Business.Constants.Info("21d512a2-2831-4aa1-ba75-cfa98b40d233");
                public static readonly Nortavex.Business.Constants.Info Contact = new Nortavex.Business.Constants.Info("131c25cc-2c4b-4f8a-8783-551db4613042");
                public static readonly Nortavex.Business.Constants.Info ExternalEmployee = new Nortavex.Business.Constants.Info("2c99cbc3-03ac-49d6-ac5a-573449b48b0b");
                public static readonly Nortavex.Business.Constants.Info PrivateContact = new Nortavex.Business.Constants.Info("7316f2e8-b2ae-41df-a657-053080a3f79d");
                public static readonly Nortavex.Business.Constants.Info CustomerStatus = new Nortavex.Business.Constants.Info("725edb7f-ec17-42cb-8942-b51b85fb85b1");
                public static readonly Nortavex.Business.Constants.Info SupplierStatus = new Nortavex.Business.Constants.Info("7e4cf526-9787-420a-9948-baca0aa56a44");
                public static readonly Nortavex.Business.Constants.Info Area = new Nortavex.Business.Constants.Info("92bcdbef-0e5f-44b7-9ea6-551349fe69d4");
                public static readonly Nortavex.Business.Constants.Info DiscountGroup = new Nortavex.Business.Constants.Info("5cbb2fec-2cdc-4e0a-b51a-e59184252e57");
                public static readonly Nortavex.Business.Constants.Info PriceGroup = new Nortavex.Business.Constants.Info("1fadcaba-2476-4ffd-90d6-491fcad8d39b");
                public static readonly Nortavex.Business.Constants.Info AreaSearchWizard = new Nortavex.Business.Constants.Info("5e9592d3-9ba4-4dff-8c64-696cfcbad4cc");
                public static readonly Nortavex.Business.Constants.Info AccountWizard = new Nortavex.Business.Constants.Info("b09f9a60-3454-4c7e-8276-77fdb28b8f25");
                public static readonly Nortavex.Business.Constants.Info ContactWizard = new Nortavex.Business.Constants.Info("d226fd58-e043-4506-ab47-cc6f30e44984");
                public static readonly Nortavex.Business.Constants.Info DeliveryDocumentType = new Nortavex.Business.Constants.Info("f6e0ea5a-77f6-4809-9a20-f41639c82471");
                public static readonly Nortavex.Business.Constants.Info AccountSalesDocumentSetting = new Nortavex.Business.Constants.Info("c5450e97-1d25-4050-a858-427b160a71f8");
                public static readonly Nortavex.Business.Constants.Info AccountPurchaseDocumentSetting = new Nortavex.Business.Constants.Info("f5cb7b71-86a1-4c62-843d-f9d48d8620f2");
            }
            public static class Groups
            {
                /// <summary>
                /// RuleSets.RuleSet_Account_SearchItem uses this same GUID as a plain Info, so both
                /// resolve to the same id through separate lookups, but only this handle has the
                /// membership helpers. Common.Relations reads this field's Guid text as well.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Accounts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("995837f1-b13f-4010-aef1-85d6b56b8797");
                /// <summary>
                /// Listed in Common.Relations.AdditionalRelationGuids by Guid text, together with
                /// Accounts above.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Contacts = new Nortavex.Business.Constants.BusinessObjectGroupInfo("d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab");
            }
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info AccountContactRoleInvoiceReceiver = new Nortavex.Business.Constants.Info("a61226b0-5aa4-40bc-ac85-c1a60c06a610");
                public static readonly Nortavex.Business.Constants.Info Type = new Nortavex.Business.Constants.Info("4de92c5c-b1f5-43ab-a9f8-edb4037413fc");
                public static readonly Nortavex.Business.Constants.Info FirstContact = new Nortavex.Business.Constants.Info("12187e99-1500-47f0-a7b2-82b425bcb075");
            }
            public static class Registry
            {
                /// <summary>
                /// A boolean read on each access, so changing it in the registry takes effect on
                /// the next read.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean EnableGeocodingService = new Nortavex.Business.Constants.RegistryInfoBoolean("5b3f863a-4cc0-40b9-a152-ccf362787fe8");
            }
        }
        /// <summary>
        /// Common has no fields of its own, and each nested class initialises on its own first use.
        /// Using Common.Objects or Common.Registry therefore does not trigger the registry read in
        /// Common.Relations.
        /// </summary>
        public static class Common
        {
            /// <summary>
            /// Static fields here initialise in textual order when Relations is first used.
            /// AdditionalRelationGuidsWithRegistryValue reads AdditionalRelationGuids, so placing
            /// it above that field would make it see null; Concat would then throw
            /// ArgumentNullException, wrapped as TypeInitializationException. That initialiser also
            /// reads the AdditionRelations registry value twice, once for the emptiness test and
            /// once for the split.
            /// </summary>
            public static class Relations
            {
                /// <summary>
                /// Built during type initialisation of Relations. Only the Guid strings are read,
                /// so no portal lookup happens here.
                /// </summary>
                public static readonly string[] AdditionalRelationGuids = new[]
                {
                    Constants.Accounts.Groups.Accounts.Guid,
                    Constants.Accounts.Groups.Contacts.Guid,
                    Constants.Projects.Groups.Projects.Guid,
                    Constants.Products.Groups.Products.Guid,
                    Constants.Products.Groups.ProductVariants.Guid,
                    Constants.Organization.Groups.Employees.Guid,
                    Constants.Organization.Groups.Companies.Guid,
                    Constants.Organization.Groups.CompanySites.Guid,
                    Constants.DocumentManagement.Objects.Document.Guid
                };
                /// <summary>
                /// Evaluated once, when Relations is first touched. It reads the AdditionRelations
                /// registry value then, so later registry changes are not picked up until the
                /// process restarts. A failure here surfaces as TypeInitializationException on
                /// every later access to Relations. An empty or null value adds nothing. Otherwise
                /// the value is prefixed with ';' before TextConverter.SplitList, and the resulting
                /// parts are appended after the fixed GUIDs.
                /// </summary>
                public static readonly string[] AdditionalRelationGuidsWithRegistryValue = AdditionalRelationGuids.Concat(
                    string.IsNullOrEmpty(Constants.Activities.Registry.AdditionRelations.Value)
                    ? System.Array.Empty<string>()
                    : TextConverter.SplitList($";{Constants.Activities.Registry.AdditionRelations.Value}")
                ).ToArray();
                /// <summary>
                /// Refers to Common.Objects, which is declared below; static field order across
                /// nested classes does not matter here.
                /// </summary>
                public static readonly string[] IdentifiersBOGuids = new[]
                {
                    Constants.Common.Objects.Tag.Guid,
                    Constants.Common.Objects.PersonalTag.Guid
                };
            }
            /// <summary>
            /// Caption keys of the shared fields (a leading "*" looks the rest up as a suffix).
            /// </summary>
            public static class Fields
            {
                public static class Templates
                {
                    public const string Text = "*_Text";
                    public const string Quantity = "*_Quantity";
                    public const string Unit_ID = "*_Unit_ID";
                }
            }
            /// <summary>
            /// A translation key object holding only the key text; it runs nothing.
            /// </summary>
            public static class Commands
            {
                public static readonly Nortavex.Business.Constants.TranslationKeyInfo Delete = new Nortavex.Business.Constants.TranslationKeyInfo("Delete");
            }
            public static class Objects
            {
                /// <summary>
                /// Caption keys of objects all modules name.
                /// </summary>
                public static readonly Nortavex.Business.Constants.TranslationKeyInfo Due = new Nortavex.Business.Constants.TranslationKeyInfo("Due");
                /// <summary>
                /// Due, Date, Contact and Project are TranslationKeyInfo, not Info: they have Key
                /// but no Guid or Id and cannot be used where an Info is expected.
                /// </summary>
                public static readonly Nortavex.Business.Constants.TranslationKeyInfo Date = new Nortavex.Business.Constants.TranslationKeyInfo("Date");
                public static readonly Nortavex.Business.Constants.TranslationKeyInfo Contact = new Nortavex.Business.Constants.TranslationKeyInfo("Contact");
                public static readonly Nortavex.Business.Constants.TranslationKeyInfo Project = new Nortavex.Business.Constants.TranslationKeyInfo("Project");
                /// <summary>
                /// From here on the fields are Info handles again and resolve lazily through the
                /// portal.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info BusinessObject = new Nortavex.Business.Constants.Info("6757bd16-bb73-4418-96b9-0371e087edee");
                /// <summary>
                /// Relations.IdentifiersBOGuids reads Tag and PersonalTag for their Guid text only,
                /// which does not resolve either id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info Tag = new Nortavex.Business.Constants.Info("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b");
                public static readonly Nortavex.Business.Constants.Info PersonalTag = new Nortavex.Business.Constants.Info("9c8da30c-6cad-4b2c-af39-4ebfebd93a70");
                public static readonly Nortavex.Business.Constants.Info AdditionalRelation = new Nortavex.Business.Constants.Info("395e4af5-ce01-443d-be1d-0670331f27b7");
                public static readonly Nortavex.Business.Constants.Info Month = new Nortavex.Business.Constants.Info("0940335a-5afa-4925-b847-5a49efbe280a");
                public static readonly Nortavex.Business.Constants.Info View = new Nortavex.Business.Constants.Info("bcf2916f-f503-4b9a-8305-edb57c68322f");
                public static readonly Nortavex.Business.Constants.Info ViewFilter = new Nortavex.Business.Constants.Info("350ff960-5e71-46cf-9303-53de156c44ed");
                public static readonly Nortavex.Business.Constants.Info StandardSalutation = new Nortavex.Business.Constants.Info("f66c05b8-af5f-4d27-b5fd-77b86427f8ed");
                public static readonly Nortavex.Business.Constants.Info PreviewLayout = new Nortavex.Business.Constants.Info("9f448b0c-a7d8-4295-8bb2-897958ce56cb");
                public static readonly Nortavex.Business.Constants.Info ReportViewer = new Nortavex.Business.Constants.Info("0405602f-7cea-4e69-a81d-b998c817707e");
                public static readonly Nortavex.Business.Constants.Info PreviewTemplateLayout = new Nortavex.Business.Constants.Info("2602bfab-f141-413b-957f-237e7ec818cc");
                public static readonly Nortavex.Business.Constants.Info Flag = new Nortavex.Business.Constants.Info("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8");
                public static readonly Nortavex.Business.Constants.Info Priority = new Nortavex.Business.Constants.Info("1a0c591f-1cdf-4543-a4d4-601d26dadc36");
                public static readonly Nortavex.Business.Constants.Info Language = new Nortavex.Business.Constants.Info("0c4ab787-2c1e-4a17-a708-9af64a2cb712");
                public static readonly Nortavex.Business.Constants.Info SystemLanguage = new Nortavex.Business.Constants.Info("c52769b9-9271-41ca-b004-91271dd505c3");
                public static readonly Nortavex.Business.Constants.Info Country = new Nortavex.Business.Constants.Info("549d7654-12aa-4cf0-8092-617f004ae4f2");
                public static readonly Nortavex.Business.Constants.Info Security = new Nortavex.Business.Constants.Info("5197d365-75b9-4d73-bae6-f6da5dfcd6c5");
                public static readonly Nortavex.Business.Constants.Info TextBlock = new Nortavex.Business.Constants.Info("58d45b0d-4cb6-40ad-8cbd-77b240e3c2e1");
                public static readonly Nortavex.Business.Constants.Info UserSettings = new Nortavex.Business.Constants.Info("3c351950-dd2d-4189-bda7-2a050e55bf2f");
                public static readonly Nortavex.Business.Constants.Info ClientSettings = new Nortavex.Business.Constants.Info("aa77200b-41c0-4109-beec-7bd12b624af3");
                public static readonly Nortavex.Business.Constants.Info ChangePassword = new Nortavex.Business.Constants.Info("8b2eed10-6d30-4a1a-b03d-c1b32523cbf6");
                public static readonly Nortavex.Business.Constants.Info MyTags = new Nortavex.Business.Constants.Info("f8ac8aea-cca1-48e7-89bc-d2f686cbb977");
                public static readonly Nortavex.Business.Constants.Info RecycleBin = new Nortavex.Business.Constants.Info("beb441dd-a81b-4865-9579-d11fd64f5864");
                public static readonly Nortavex.Business.Constants.Info PrinterSettings = new Nortavex.Business.Constants.Info("2482b2c8-b9ea-49fc-bae7-16e19ab947c7");
                public static readonly Nortavex.Business.Constants.Info UserNotification = new Nortavex.Business.Constants.Info("89888faf-1978-42df-a208-b82517e8177b");
                public static readonly Nortavex.Business.Constants.Info UserNotificationUnsubscribe = new Nortavex.Business.Constants.Info("5725a89c-0370-4542-9981-b697b14a8448");
                public static readonly Nortavex.Business.Constants.Info ClosedNotification = new Nortavex.Business.Constants.Info("fae35745-379a-40cb-9fc8-5dfce1cae7f0");
                public static readonly Nortavex.Business.Constants.Info Comment = new Nortavex.Business.Constants.Info("e27336cb-d71d-4fc0-9bc8-22e1ba86f702");
                public static readonly Nortavex.Business.Constants.Info CommentsPreview = new Nortavex.Business.Constants.Info("a13e102c-1d8c-4cd3-909a-34c445d3832b");
                public static readonly Nortavex.Business.Constants.Info CreateObjectSubscription = new Nortavex.Business.Constants.Info("e5b61299-b664-4663-b533-edcd1a566dcb");
                public static readonly Nortavex.Business.Constants.Info UserEventSubscriptions = new Nortavex.Business.Constants.Info("4efd73c7-6c0c-49aa-91cb-693d41d06fab");
                public static readonly Nortavex.Business.Constants.Info ItemStatusUpdateSubscription = new Nortavex.Business.Constants.Info("8ceba320-e95c-444b-bfc3-59a202ed330e");
                public static readonly Nortavex.Business.Constants.Info ItemAssignmentSubscription = new Nortavex.Business.Constants.Info("08cb9975-8003-461c-8b81-a6a71d8502bc");
                public static readonly Nortavex.Business.Constants.Info RecurrencePatternDialog = new Nortavex.Business.Constants.Info("9731a807-68ad-4a41-88af-7e3d795311a0");
                public static readonly Nortavex.Business.Constants.Info WorkflowDefinition = new Nortavex.Business.Constants.Info("46994c6f-d41e-4167-a229-be46d8800a07");
                public static readonly Nortavex.Business.Constants.Info ExternalInputActionType = new Nortavex.Business.Constants.Info("8b4d9e3c-3914-466a-a399-f0d6c52f9e6a");
                public static readonly Nortavex.Business.Constants.Info ExternalInputAction = new Nortavex.Business.Constants.Info("cd659374-cdca-42f6-a487-e292118c4c43");
                public static readonly Nortavex.Business.Constants.Info TranslationWizard = new Nortavex.Business.Constants.Info("a3b90a2b-9ea6-4045-b95e-54f6d680c17a");
                public static readonly Nortavex.Business.Constants.Info Cube = new Nortavex.Business.Constants.Info("3bee0d0c-a81a-4841-8bd6-7164f808705c");
                public static readonly Nortavex.Business.Constants.Info MutationHistory = new Nortavex.Business.Constants.Info("fc31cc6e-dca4-4088-a5d1-d44518685022");
            }
            public static class Registry
            {
                /// <summary>
                /// Writable string setting; assigning Value replaces the stored style text for
                /// every later reader.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString DefaultCssStyle = new Nortavex.Business.Constants.RegistryInfoString("76f551b9-08a1-4ff2-abf2-38a861b6b6a3");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem TelephoneHandler = new Nortavex.Business.Constants.RegistryInfoItem("3b235ec9-998c-4de6-bf79-f2b65f1696ad");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem UserLanguage = new Nortavex.Business.Constants.RegistryInfoItem("8282724a-202c-46f2-a004-e62514a93dee");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean FixedStandardSalutations = new Nortavex.Business.Constants.RegistryInfoBoolean("e0c18ba1-cd0c-4e55-9eb0-df2d05f59089");
                /// <summary>
                /// Int32 reader in whole seconds: "1.5" throws InvalidOperationException.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MarkItemAsReadAfterSeconds = new Nortavex.Business.Constants.RegistryInfoInt32("6c1978b1-100b-4b47-8047-4e43b38ba7bb");
                public static readonly Nortavex.Business.Constants.RegistryInfoString HelpUrl = new Nortavex.Business.Constants.RegistryInfoString("278aba95-32ac-4fda-ad1d-800f9491e63f");
                public static readonly Nortavex.Business.Constants.RegistryInfoString FavoriteViews = new Nortavex.Business.Constants.RegistryInfoString("c0c7a57f-6504-4874-9478-f86beb047437");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean LicenseInformationForAllUsers = new Nortavex.Business.Constants.RegistryInfoBoolean("ce8eab03-4e10-4543-8d73-46158fa1ff5c");
                /// <summary>
                /// 0 is returned if the entry is empty.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 DBQuote = new Nortavex.Business.Constants.RegistryInfoInt32("7de0be7d-62c7-4c3e-af4a-219dcdc0bf7e");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean IsShowIndicateLatency = new Nortavex.Business.Constants.RegistryInfoBoolean("f1ea796b-dbfd-48ed-8a27-f15cc2bab4e9");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean UserSettingsStoredInDatabase = new Nortavex.Business.Constants.RegistryInfoBoolean("27a4c273-ab2e-431a-8775-30b4b21b9d89");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem SystemNotificationsReceiverUser = new Nortavex.Business.Constants.RegistryInfoItem("194abbc0-bbd4-47a0-9190-a636c3b320df");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem ServiceAdministrationNotificationsReceiverTeam = new Nortavex.Business.Constants.RegistryInfoItem("8ce8dc4f-dd22-436e-ae2f-024e7a70c16a");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem CustomerServicePortalNotificationsReceiverTeam = new Nortavex.Business.Constants.RegistryInfoItem("3c869bc5-3332-4656-862a-0592dfdb78e4");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ShowAppointmentPopups = new Nortavex.Business.Constants.RegistryInfoBoolean("8e2a4414-4829-45db-b585-e54649c97266");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ShowCallPopups = new Nortavex.Business.Constants.RegistryInfoBoolean("8be673f8-2de4-45f5-a044-4c930124b04c");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ShowEmailPopups = new Nortavex.Business.Constants.RegistryInfoBoolean("892ab8a7-fd49-45eb-9022-a31f49556ba7");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ShowMessageNotificaionPopups = new Nortavex.Business.Constants.RegistryInfoBoolean("1742f684-2563-4ea9-8184-80da887ea34d");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ShowTaskPopups = new Nortavex.Business.Constants.RegistryInfoBoolean("3129ddb9-2fbb-46b8-9cb7-457f2d349450");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ImmediatelySendItemEmails = new Nortavex.Business.Constants.RegistryInfoBoolean("ad0c808b-377a-4d8f-a377-473912a9e737");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean ProhibitClosingMainWindowIfExistOpenWindows = new Nortavex.Business.Constants.RegistryInfoBoolean("65fac88a-a0cf-44a7-9b6b-25f67ba3116a");
                /// <summary>
                /// Int32 reader with no minimum enforced here, so a stored "0" or a negative number
                /// is returned unchanged.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 MaxFormattedStringLength = new Nortavex.Business.Constants.RegistryInfoInt32("1e167f31-cf82-4d70-ba67-aa7f54ba62b3");
                /// <summary>
                /// Returned as stored text; nothing here checks that it is a well-formed URL.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString PortalExternalUrl = new Nortavex.Business.Constants.RegistryInfoString("70c7f096-9430-4952-9fb5-3710f844c7f0");
            }
            public static class Groups
            {
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo RelevantForExplorerRecount = new Nortavex.Business.Constants.BusinessObjectGroupInfo("665d230b-372a-412b-98b7-2c2ef69f8f48");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo UserNotifications = new Nortavex.Business.Constants.BusinessObjectGroupInfo("0f11a1ca-f155-4a09-b36d-21e068898bad");
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo UserCreateEventSubscriptionObjects = new Nortavex.Business.Constants.BusinessObjectGroupInfo("ce62f376-6395-436c-9d3d-36bac634161f");
            }
            public static class Dimensions
            {
                /// <summary>
                /// The five priority levels are independent handles. Nothing here orders them, so
                /// their Id values say nothing about which priority is higher.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info PriorityVeryLow = new Nortavex.Business.Constants.Info("4699f274-1090-4405-8df7-6de7c9b70c01");
                public static readonly Nortavex.Business.Constants.Info PriorityLow = new Nortavex.Business.Constants.Info("8b7a0846-aba1-41f3-8135-12a391175e18");
                public static readonly Nortavex.Business.Constants.Info PriorityNormal = new Nortavex.Business.Constants.Info("0bc599b5-1c28-4ede-a7ff-ec65482017b0");
                public static readonly Nortavex.Business.Constants.Info PriorityHigh = new Nortavex.Business.Constants.Info("49771f09-eaf4-42fd-8f4a-1f6b83716d72");
                public static readonly Nortavex.Business.Constants.Info PriorityVeryHigh = new Nortavex.Business.Constants.Info("97eeb6ac-38b3-466f-9728-420266af11cd");
                /// <summary>
                /// General security values whose GUIDs differ from
                /// DocumentManagement.Dimensions.DocumentSecurityPrivate and
                /// DocumentSecurityPublic; GetDefaultDocumentSecurityDimensionId uses those, not
                /// these.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info SecurityPrivate = new Nortavex.Business.Constants.Info("0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35");
                public static readonly Nortavex.Business.Constants.Info SecurityPublic = new Nortavex.Business.Constants.Info("290bb7cf-ab64-49b4-b6d4-3de7465144aa");
                public static readonly Nortavex.Business.Constants.Info SecurityTeam = new Nortavex.Business.Constants.Info("b3cf8c07-e489-4360-9b06-ee46f3b1c7f0");
                public static readonly Nortavex.Business.Constants.Info SecurityManager = new Nortavex.Business.Constants.Info("6492f59f-df66-4803-a729-0fee7670f5ad");
                public static readonly Nortavex.Business.Constants.Info SecurityProject = new Nortavex.Business.Constants.Info("faaac25d-3c33-4979-96c5-6f501a0b9697");
                public static readonly Nortavex.Business.Constants.Info ReportLevel1 = new Nortavex.Business.Constants.Info("25383102-3b36-4dd2-aea4-fff70d8f759f");
                public static readonly Nortavex.Business.Constants.Info ReportLevel2 = new Nortavex.Business.Constants.Info("4c87e556-7b0a-4e42-85bb-50a2bca92093");
                public static readonly Nortavex.Business.Constants.Info ReportLevel3 = new Nortavex.Business.Constants.Info("aceec7c7-7719-4dc0-8319-be129094079a");
                public static readonly Nortavex.Business.Constants.Info ReportLevel4 = new Nortavex.Business.Constants.Info("36e7acd6-ef10-4c6b-9f12-e12520f749bc");
                public static readonly Nortavex.Business.Constants.Info ReportLevel5 = new Nortavex.Business.Constants.Info("42f8812c-764d-4248-a848-40309f8b49e1");
                public static readonly Nortavex.Business.Constants.Info ReportLevel6 = new Nortavex.Business.Constants.Info("483fc6f2-a4c1-45af-b590-1ce536e1345b");
                public static readonly Nortavex.Business.Constants.Info TelephoneHandlerNone = new Nortavex.Business.Constants.Info("1e31118b-a3d4-4d69-8719-ab8112622311");
                public static readonly Nortavex.Business.Constants.Info TelephoneHandlerCallTo = new Nortavex.Business.Constants.Info("08d2a89f-e2cc-4ccb-a751-59ce8f23fb20");
                public static readonly Nortavex.Business.Constants.Info TelephoneHandlerTapi = new Nortavex.Business.Constants.Info("e3e39335-ddee-4433-adba-1920e2c240f2");
                public static readonly Nortavex.Business.Constants.Info LanguageGerman = new Nortavex.Business.Constants.Info("bb7e73fb-9fe8-44ab-affd-dcc888a0169d");
                public static readonly Nortavex.Business.Constants.Info LanguageEnglish = new Nortavex.Business.Constants.Info("e51200bc-6246-441f-b032-85621ac49913");
                public static readonly Nortavex.Business.Constants.Info LanguageFrench = new Nortavex.Business.Constants.Info("02dd8048-0b5d-4ce1-a258-654274349f84");
                public static readonly Nortavex.Business.Constants.Info LanguageItalian = new Nortavex.Business.Constants.Info("aa5d8c9e-ca7e-4a55-8553-ba0445c068fd");
                public static readonly Nortavex.Business.Constants.Info LanguageSpanish = new Nortavex.Business.Constants.Info("8aa4e757-0ea0-4495-9c65-c36ed04a8e89");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeSystem = new Nortavex.Business.Constants.Info("ecf90a9c-562e-4c10-9ee8-e178fcc0d1db");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeInvalidBusinessObject = new Nortavex.Business.Constants.Info("30ba3cc2-6c01-4df5-8ac2-e254003d10ae");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeNortavexPrimeLicense = new Nortavex.Business.Constants.Info("33142d3c-be22-4b10-90ec-b08122495481");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeDatabaseQuote = new Nortavex.Business.Constants.Info("a322fe23-7901-4338-8deb-0a81e91a7485");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeEmailAccountAutoReply = new Nortavex.Business.Constants.Info("b5c0d646-aeb5-419c-85fa-69c81e10b58b");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeActivityReminder = new Nortavex.Business.Constants.Info("2c1dafe7-e809-46c6-857a-afd413c26f44");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeInvalidJobs = new Nortavex.Business.Constants.Info("13358c60-eb09-4390-a458-9d33efe8ff9c");
                public static readonly Nortavex.Business.Constants.Info UserNotificationTypeArchivedEmailDeleteWithError = new Nortavex.Business.Constants.Info("f99efd8e-db48-4233-b8bf-e7cb24661936");
                public static readonly Nortavex.Business.Constants.Info PrivateCommentSecurity = new Nortavex.Business.Constants.Info("61f493a0-c1c7-483b-9145-d318db2b8490");
            }
            public static class Filters
            {
                /// <summary>
                /// These four modified-date filters have GUIDs different from the
                /// InformationModified* filters in DocumentManagement.Filters, so the two sets
                /// resolve separately.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info ModifiedTodayFilter = new Nortavex.Business.Constants.Info("94507458-5188-4CE3-B55B-BEABC52FA577");
                public static readonly Nortavex.Business.Constants.Info ModifiedYesterdayFilter = new Nortavex.Business.Constants.Info("C6425935-3B09-4133-9E06-D19B553B4425");
                public static readonly Nortavex.Business.Constants.Info ModifiedRecentlyFilter = new Nortavex.Business.Constants.Info("F8ECFFDA-AF9C-410A-AD1A-2D8EDC3567CD");
                public static readonly Nortavex.Business.Constants.Info ModifiedDateRangeFilter = new Nortavex.Business.Constants.Info("6F85787D-66EB-4F39-B1ED-51BE2885BFCF");
                public static readonly Nortavex.Business.Constants.Info Unfiltered = new Nortavex.Business.Constants.Info("df3b4a0b-f281-4f8d-b718-e58c35fc868d");
                public static readonly Nortavex.Business.Constants.Info LanguageFilter = new Nortavex.Business.Constants.Info("EA583E3F-235F-4185-85D8-64FE40369369");
                public static readonly Nortavex.Business.Constants.Info PriorityFilter = new Nortavex.Business.Constants.Info("41A847FA-0C92-467D-BCF5-C9D81EA41314");
                public static readonly Nortavex.Business.Constants.Info FlagFilter = new Nortavex.Business.Constants.Info("41862B4E-FEEB-40DA-830F-CE41F7DDCACF");
                /// <summary>
                /// Same field name as DocumentManagement.Filters.ExplorerTagsFilter but a different
                /// GUID, so qualify the class to get the intended filter.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info ExplorerTagsFilter = new Nortavex.Business.Constants.Info("42d2e877-1200-4df7-8488-05f46016ab4c");
            }
            public static class Jobs
            {
                /// <summary>
                /// A const string is copied into every assembly that uses it at compile time.
                /// Renaming it requires recompiling those callers.
                /// </summary>
                public const string CreateCommentNotification = "CreateCommentNotification";
            }
            public static class Translations
            {
                /// <summary>
                /// A const string, inlined into callers at compile time like the job names.
                /// </summary>
                public const string LinkRemoved = "LinkRemoved";
            }
        }
        /// <summary>
        /// The job names elsewhere are const strings; this class holds lazily resolved Info handles
        /// instead.
        /// </summary>
        public static class Jobs
        {
            /// <summary>
            /// Inside Warehouse and Sales the simple name Jobs means their own nested Jobs class,
            /// so from there these handles must be reached as Constants.Jobs.
            /// </summary>
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info JobMonitor = new Nortavex.Business.Constants.Info("aa7ffa33-76b3-4bf7-a515-e21426172613");
                public static readonly Nortavex.Business.Constants.Info DeleteArchivedEmailsJob = new Nortavex.Business.Constants.Info("c436054f-105e-4cc8-8bfa-635cb1188b68");
            }
            public static class Dimensions
            {
                /// <summary>
                /// Each status resolves on its first Id read. Code that compares a job entry
                /// against several statuses pays one lookup per status the first time and none
                /// after.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusScheduled = new Nortavex.Business.Constants.Info("4cbd8304-5be2-41d5-8f7f-cea0a097734f");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusRunning = new Nortavex.Business.Constants.Info("dee2b041-ed42-4f0a-861d-a3c7b20ebf81");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusPending = new Nortavex.Business.Constants.Info("cd9234ea-3fdf-40be-9c2a-02b4e6c5c377");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusCompleted = new Nortavex.Business.Constants.Info("c1bb1038-7453-4352-b0c7-5d94059446d8");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusFailed = new Nortavex.Business.Constants.Info("e1752321-6bc5-4923-a094-d6315ca04cda");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusWarning = new Nortavex.Business.Constants.Info("4f92b4b5-6b2d-487f-9123-d359678c9927");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusManuallyCancelled = new Nortavex.Business.Constants.Info("6c2e9b95-fc4b-4be5-aaed-de6d1ce3f17d");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusInterrupted = new Nortavex.Business.Constants.Info("c527eafa-29f5-48bc-8fc5-2a0149dc758e");
                public static readonly Nortavex.Business.Constants.Info JobEntryStatusWaitforExternalEvent = new Nortavex.Business.Constants.Info("a43cc44b-8eb6-4762-9260-8ea057f11857");
            }
        }
        public static class Connectivity
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info ExchangeWebServicesConnector = new Nortavex.Business.Constants.Info("4c267af9-66d1-4c99-9847-0d8d6fc4fe4a");
                public static readonly Nortavex.Business.Constants.Info ExchangeWebServicesConnectorAccount = new Nortavex.Business.Constants.Info("2a59b8fa-3f61-4003-a4ef-4b3d46b6b478");
                public static readonly Nortavex.Business.Constants.Info DigitalSigningConnectorAccount = new Nortavex.Business.Constants.Info("1e7bbb8d-df45-4e23-b459-1774cea11c89");
                public static readonly Nortavex.Business.Constants.Info GoogleCalendarConnector = new Nortavex.Business.Constants.Info("d2869420-ccc3-49e3-9349-081c3be6f6bb");
                public static readonly Nortavex.Business.Constants.Info JobDefinitionEbicsSendOrder = new Nortavex.Business.Constants.Info("f6edaeec-9738-4086-ac47-1b864c5f29d4");
                public static readonly Nortavex.Business.Constants.Info ImapConnector = new Nortavex.Business.Constants.Info("f7b8119e-e893-4ed1-9e5e-c1040ca0db2f");
                public static readonly Nortavex.Business.Constants.Info Pop3Connector = new Nortavex.Business.Constants.Info("ae36c422-a568-499f-a3f9-7e6942d71bd2");
                public static readonly Nortavex.Business.Constants.Info DropFolderConnector = new Nortavex.Business.Constants.Info("3a958f45-82d2-4917-ab7e-dd34fbcc0301");
                public static readonly Nortavex.Business.Constants.Info SmtpConnector = new Nortavex.Business.Constants.Info("7e8fe728-19d1-4fcd-8a10-25029fb8122d");
                public static readonly Nortavex.Business.Constants.Info ImapConnectorUser = new Nortavex.Business.Constants.Info("4fba76b8-16a4-474d-8cf2-4067c71d28d1");
                public static readonly Nortavex.Business.Constants.Info Pop3ConnectorUser = new Nortavex.Business.Constants.Info("04fb71d1-acef-4ff0-9a28-d2a1599b0bb2");
                public static readonly Nortavex.Business.Constants.Info DropFolderConnectorUser = new Nortavex.Business.Constants.Info("b95e94aa-7592-4d57-a53a-ae0e94b079ec");
                public static readonly Nortavex.Business.Constants.Info SmtpConnectorUser = new Nortavex.Business.Constants.Info("e455241d-aa53-4285-a6be-84468d97ce66");
            }
            /// <summary>
            /// The two Int32 entries parse on each read.
            /// FinancialProcessingNotificationReceiverUser resolves its stored GUID through ValueId
            /// each time.
            /// </summary>
            public static class Registry
            {
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean EnableEbicsFailedPaymentOrderStatusNotifications = new Nortavex.Business.Constants.RegistryInfoBoolean("7a1c003a-a5fa-4c61-bacc-5779a7368e67");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 EbicsFailedPaymentOrderStatusTimeOut = new Nortavex.Business.Constants.RegistryInfoInt32("4a52d25d-1f29-4805-b4fb-51f8d30c4def");
                public static readonly Nortavex.Business.Constants.RegistryInfoItem FinancialProcessingNotificationReceiverUser = new Nortavex.Business.Constants.RegistryInfoItem("56530a08-9577-4c12-8467-445339fa16f1");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 EbicsStatusReportExpirationDays = new Nortavex.Business.Constants.RegistryInfoInt32("f7dc2282-19e4-4a3c-96ee-f3e405488389");
            }
            public static class Groups
            {
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo MailConnectorUsers = new Nortavex.Business.Constants.BusinessObjectGroupInfo("d9e34e84-cf06-481a-8cfa-29a2ad4b982e");
            }
        }
        public static class VNextIntegration
        {
            public static class Registry
            {
                /// <summary>
                /// Every access reads the registry; nothing is cached.
                /// </summary>
                public static readonly Constants.RegistryInfoString ServerBaseAddress = new Constants.RegistryInfoString("b821e78d-835f-4003-b0f5-1d9542f35da8");
                /// <summary>
                /// Uses the shorter Constants.RegistryInfoItem form, the same type as elsewhere.
                /// ValueGuid gives the raw stored text; ValueId turns it into an id on each read
                /// and gives 0 when the entry is empty.
                /// </summary>
                public static readonly Constants.RegistryInfoItem EmailCommunicationTeam = new Constants.RegistryInfoItem("2e8cef62-c3ca-43d9-b289-f91f72f76942");
            }
        }
        public static class MobileClient
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info DeviceRegistration = new Nortavex.Business.Constants.Info("4679f657-67ec-4008-98da-745bf9c2ea36");
            }
        }
        /// <summary>
        /// Inside Constants the simple name Security means this class; Common.Objects.Security is
        /// an unrelated Info field with the same simple name.
        /// </summary>
        public static class Security
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info LicenseModule = new Nortavex.Business.Constants.Info("f7623a22-f2e2-4c09-88c3-c428cf13858e");
                public static readonly Nortavex.Business.Constants.Info LicensePackageQuantity = new Nortavex.Business.Constants.Info("f8f7574e-2d10-4bca-bc06-6a787fe2f003");
                public static readonly Nortavex.Business.Constants.Info LicenseContract = new Nortavex.Business.Constants.Info("82918b09-a471-4222-8016-14cc599f8bc2");
                public static readonly Nortavex.Business.Constants.Info LicenseContractItem = new Nortavex.Business.Constants.Info("764c3ade-6e73-41b8-a63e-fe26ea4b6cab");
                public static readonly Nortavex.Business.Constants.Info LicensePackage = new Nortavex.Business.Constants.Info("da7d2cf1-5f5e-4023-8789-cd8a5e3fb097");
                public static readonly Nortavex.Business.Constants.Info LicenseModuleToPackageRelation = new Nortavex.Business.Constants.Info("6ad6164b-1527-435c-8559-8a28efc16f3f");
                public static readonly Nortavex.Business.Constants.Info LicenseRequestAuthentication = new Nortavex.Business.Constants.Info("085ad4cc-4a68-464d-8409-5510b078c428");
                /// <summary>
                /// Same GUID as Common.Objects.ChangePassword, so both resolve to the same id.
                /// </summary>
                public static readonly Nortavex.Business.Constants.Info UserChangePassword = new Nortavex.Business.Constants.Info("8b2eed10-6d30-4a1a-b03d-c1b32523cbf6");
            }
            public static class Roles
            {
                public static readonly Nortavex.Business.Constants.Info ECommerce = new Nortavex.Business.Constants.Info("afba9a4c-afd7-4c8d-9a15-642867e3859b");
                public static readonly Nortavex.Business.Constants.Info MobileDevicesErp = new Nortavex.Business.Constants.Info("1dbccfe4-d7f0-447d-8827-47031cac6c8d");
                public static readonly Nortavex.Business.Constants.Info MobileDevicesCrm = new Nortavex.Business.Constants.Info("ed03a11b-0e8a-479a-8523-6d73554e3866");
                public static readonly Nortavex.Business.Constants.Info MobileDevicesSm = new Nortavex.Business.Constants.Info("013a030d-ca55-4dc2-a63e-02413cc21743");
                public static readonly Nortavex.Business.Constants.Info MobileDevicesWarehouse = new Nortavex.Business.Constants.Info("acfd4691-6089-4b1d-9ea6-3026b7ab6d46");
                public static readonly Nortavex.Business.Constants.Info MobileDevicesExpenses = new Nortavex.Business.Constants.Info("c1509d25-6a47-43d6-9101-68a9465a8a90");
                public static readonly Nortavex.Business.Constants.Info Workflows = new Nortavex.Business.Constants.Info("b95435c5-f6de-4315-8e1b-3d77f8e5daa3");
            }
            public static class Dimensions
            {
                public static readonly Nortavex.Business.Constants.Info LicenseContractStatusInProcess = new Nortavex.Business.Constants.Info("ed05bf48-b83f-43ad-960c-8a61c30a490a");
                public static readonly Nortavex.Business.Constants.Info LicenseContractStatusActive = new Nortavex.Business.Constants.Info("851c6715-a81d-48a4-adaf-df48c2cdd67e");
                public static readonly Nortavex.Business.Constants.Info LicenseContractStatusReleased = new Nortavex.Business.Constants.Info("9764083e-e86a-4c92-98a7-26630174fcb3");
                public static readonly Nortavex.Business.Constants.Info LicenseContractStatusWaiting = new Nortavex.Business.Constants.Info("2c58ea6a-d125-4d13-810d-15f35c08b9e7");
            }
            /// <summary>
            /// PasswordExpirationDays and WarningPasswordExpirationDays are parsed independently on
            /// each read; nothing here relates the two values.
            /// </summary>
            public static class Registry
            {
                /// <summary>
                /// Writable: assigning Value stores the new text at once for every reader, and
                /// nothing here checks that it is a valid URL.
                /// </summary>
                public static readonly Nortavex.Business.Constants.RegistryInfoString LicenseRequestUrl = new Nortavex.Business.Constants.RegistryInfoString("ea31a991-8edb-4f0a-a307-47cd134ce652");
                public static readonly Nortavex.Business.Constants.RegistryInfoBoolean IsPasswordCheckOnExpired = new Nortavex.Business.Constants.RegistryInfoBoolean("8d81480a-d028-4b96-a9b6-9ead2d20ae47");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 PasswordExpirationDays = new Nortavex.Business.Constants.RegistryInfoInt32("9d826386-1ccc-44e5-a7ba-6260b5ed9550");
                public static readonly Nortavex.Business.Constants.RegistryInfoInt32 WarningPasswordExpirationDays = new Nortavex.Business.Constants.RegistryInfoInt32("ba333e47-bd49-4005-8fe9-76fc4b42ae51");
            }
        }
        /// <summary>
        /// This top-level Reports differs from Finance.Reports; within Finance, the simple name
        /// Reports means Finance.Reports.
        /// </summary>
        public static class Reports
        {
            public static class Objects
            {
                public static readonly Nortavex.Business.Constants.Info ActiveReport = new Nortavex.Business.Constants.Info("c056d7b0-5fdc-4404-a16e-4de358242596");
                public static readonly Nortavex.Business.Constants.Info ExcelReport = new Nortavex.Business.Constants.Info("e4d53026-4105-4201-9bae-d54c77bdddbd");
                public static readonly Nortavex.Business.Constants.Info WordReport = new Nortavex.Business.Constants.Info("a4f7a4cd-9658-46e5-9d9d-18c51a1450ad");
                public static readonly Nortavex.Business.Constants.Info HTMLReport = new Nortavex.Business.Constants.Info("5f37b391-5bb1-4b49-a7a1-5ddac3696821");
                public static readonly Nortavex.Business.Constants.Info SpreadSheetReport = new Nortavex.Business.Constants.Info("e6ca5de7-6df6-476f-bc83-9375c52f1989");
            }
            public static class Groups
            {
                /// <summary>
                /// Within Groups the simple name Reports means this field, so the enclosing Reports
                /// class has to be qualified there.
                /// </summary>
                public static readonly Nortavex.Business.Constants.BusinessObjectGroupInfo Reports = new Nortavex.Business.Constants.BusinessObjectGroupInfo("98488c01-b412-4828-8f12-cf2761f35bd7");
            }
        }

        /// <summary>
        /// Property names of the postal code lookup: its language.
        /// </summary>
        public static class Language
        {
            /// <summary>
            /// Inside Constants the simple name Language means this class. Common.Objects.Language
            /// and the Language* dimensions are separate handles reached through their own classes.
            /// </summary>
            public const string Lookup_Language_Dimension_ID = "Lookup_Language_Dimension_ID";
        }

        /// <summary>
        /// Property names of the postal code lookup: its city (the lookup's value, the postal code
        /// being its key).
        /// </summary>
        public static class Address
        {
            public const string City = "Lookup_Value";
        }

        /// <summary>
        /// Browses (search rule sets) of items.
        /// </summary>
        public static class RuleSets
        {
            /// <summary>
            /// The account search (accounts groups, accounts) that account properties browse with.
            /// </summary>
            public static readonly Info RuleSet_Account_SearchItem = new Info("995837f1-b13f-4010-aef1-85d6b56b8797");
        }
    }
}
