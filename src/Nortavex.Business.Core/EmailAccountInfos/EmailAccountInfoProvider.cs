/*
 * Loads the active email accounts that are not receive-only for an owner, a single account id or
 * an address. It wraps each account in an info object chosen by compatibility mode and by new
 * versus reply purpose, and tracks one account as the current sender. Constructors only store
 * InitParameters; InitData runs the query once, on the first SetEmailAccountInfo, GetSenderList or
 * GetReplySender call, and then picks the initial current account. Switching the current account
 * resets the old account's signature and passes the old account to the new one. Nested static
 * loaders read template, signature and layout text, choosing Html or Text columns through
 * EmailFormatPostfix.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.EmailAccountInfos
{
    public class EmailAccountInfoProvider : IEmailAccountInfoProvider
    {
        /// <summary>
        /// Guards the one-time load in InitData. It is created in the private constructor that both
        /// public constructors chain to.
        /// </summary>
        private object m_InitLock;
        /// <summary>
        /// The selected account. It stays null until InitData or a SetEmailAccountInfo call picks
        /// one.
        /// </summary>
        private EmailAccountInfo CurrentEmailAccountInfo;
        private OblaTec.BW2Browser.Portal m_Portal;
        /// <summary>
        /// The pending load request. A non-null value means the accounts are not loaded yet, and
        /// InitData sets it to null once it loads them.
        /// </summary>
        private InitParameters m_lazyInitData;
        public EmailFormat Format { get; private set; }
        public EmailPurpose Purpose { get; private set; }
        public OriginalEmailContent OriginalContent { get; private set; }
        /// <summary>
        /// The loaded accounts, keyed by EmailAccount_ID and added in the query's ORDER BY order.
        /// </summary>
        private Dictionary<long, EmailAccountInfo> m_EmailAccountInfos = new Dictionary<long, EmailAccountInfo>();


        private EmailAccountInfoProvider(OblaTec.BW2Browser.Portal Portal, EmailFormat Context, EmailPurpose Purpose, OriginalEmailContent originalContent)
        {
            m_InitLock = new object();
            m_Portal = Portal;
            Format = Context;
            this.Purpose = Purpose;
            OriginalContent = originalContent;
        }

        /// <summary>
        /// The id is read as an email account id when its boid is the email account object, and
        /// otherwise as an owner id. With an owner id, loading makes no account current, so callers
        /// must choose one.
        /// </summary>
        public EmailAccountInfoProvider(OblaTec.BW2Browser.Portal Portal, EmailFormat Context, EmailPurpose Purpose, OriginalEmailContent originalContent, Nortavex.ObjectModel.ItemUniqueId IuId) : this(Portal, Context, Purpose, originalContent)
        {
            if (IuId.Boid == Constants.Activities.Objects.EmailAccount.Id)
            {
                m_lazyInitData = new InitParameters(0, IuId.Id, null);
            }
            else
            {
                m_lazyInitData = new InitParameters(IuId.Id, 0, null);
            }
        }

        /// <summary>
        /// Loads only the account whose address equals EmailAccount and, if it is found, makes it
        /// current on first use.
        /// </summary>
        public EmailAccountInfoProvider(OblaTec.BW2Browser.Portal Portal, EmailFormat Context, EmailPurpose Purpose, OriginalEmailContent originalContent, string EmailAccount) : this(Portal, Context, Purpose, originalContent)
        {
            m_lazyInitData = new InitParameters(0, 0, EmailAccount);
        }

        private class InitParameters
        {
            public readonly long OwnerId;
            public readonly long EmailAccountId;
            public readonly string EmailAddress;

            public InitParameters(long ownerId, long emailAccountId, string emailAddress)
            {
                OwnerId = ownerId;
                EmailAccountId = emailAccountId;
                EmailAddress = emailAddress;
            }
        }

        /// <summary>
        /// Uses a double-checked lock so that concurrent first calls load only once. The id and
        /// address are copied and m_lazyInitData is cleared before SetEmailAccountInfo runs,
        /// because that method calls InitData again. The lock is re-entrant for the same thread, so
        /// the inner call sees null and returns instead of loading a second time.
        /// </summary>
        private void InitData()
        {
            if (m_lazyInitData != null)
            {
                lock (m_InitLock)
                {
                    if (m_lazyInitData != null)
                    {
                        LoadEmailAccounts(m_lazyInitData.OwnerId, m_lazyInitData.EmailAccountId, m_lazyInitData.EmailAddress);
                        long emailAccountId = m_lazyInitData.EmailAccountId;
                        string emailAddress = m_lazyInitData.EmailAddress;
                        m_lazyInitData = null;
                        // An account id takes precedence over an address. With neither, as in the
                        // owner-id case, no current account is set.
                        if (emailAccountId != 0)
                        {
                            SetEmailAccountInfo(emailAccountId);
                        }
                        else if (!string.IsNullOrEmpty(emailAddress))
                        {
                            SetEmailAccountInfo(emailAddress);
                        }
                    }
                }
            }
        }

        public class EmailTemplateInfoLoader
        {
            /// <summary>
            /// A format value of 0 reads the terpEmailAccounts columns; any other value reads the
            /// mobile template columns of twofEmailAccounts3. For a new email, the account text is
            /// returned only when EmailAccount_Template is non-zero, otherwise the CASE yields an
            /// empty string. Replies and forwards use the reply text. A null table or a table with
            /// no rows returns "".
            /// </summary>
            public static string GetEmailTemplate(OblaTec.BW2Browser.Portal portal, Int64 emailAccountId, EmailFormat Context, EmailPurpose Purpose)
            {
                string SQL = "SELECT ";
                if (Context == 0)
                {
                    if ((Purpose == EmailPurpose.New))
                    {
                        SQL += " CASE WHEN EmailAccount_Template=0 THEN '' ELSE EmailAccount_TemplateText END AS EmailAccount_TemplateText";
                    }
                    else
                    {
                        SQL += " EmailAccount_ReplyText AS EmailAccount_TemplateText";
                    }
                    SQL += " FROM terpEmailAccounts WHERE EmailAccount_Id=" + emailAccountId;
                }
                else
                {
                    if ((Purpose == EmailPurpose.New))
                    {
                        SQL += " EmailAccount3_MobileTemplateTextNew AS EmailAccount_TemplateText";
                    }
                    else
                    {
                        SQL += " EmailAccount3_MobileTemplateTextReplyForward AS EmailAccount_TemplateText";
                    }
                    SQL += " FROM twofEmailAccounts3 WHERE EmailAccount3_Id=" + emailAccountId;
                }
                OblaTec.BW2Browser.Tools.Table tTable = portal.GetTable(SQL);
                if ((tTable == null) || (tTable.RowCount == 0))
                {
                    return "";
                }
                return Convert.ToString(tTable.GetValue(0, 0));
            }
        }

        public static class EmailSignatureInfoLoader
        {
            /// <summary>
            /// Selects the account's active signatures that have either no primary purpose or the
            /// given purposeId, without their text. The result is keyed by signature id, and each
            /// EmailSignatureInfo later loads its own text through GetEmailSignature.
            /// </summary>
            public static Dictionary<long, EmailSignatureInfo> GetEmailSignatures(OblaTec.BW2Browser.Portal portal, Int64 emailAccountId, Int64 purposeId, EmailFormat Context)
            {
                // do SQL
                string sql = "SELECT EmailSignature_ID, EmailSignature_Name, EmailSignature_PrimaryPurpose_Dimension_ID, EmailSignature_Language_Dimension_ID, EmailSignature_NodeOrder";
                sql += " FROM terpEmailSignatures";
                sql += " WHERE EmailSignature_Active = 1 AND EmailSignature_EmailAccount_ID = " + emailAccountId;
                sql += " AND (EmailSignature_PrimaryPurpose_Dimension_ID IS NULL OR EmailSignature_PrimaryPurpose_Dimension_ID = " + purposeId + ")";
                OblaTec.BW2Browser.Tools.Table table = portal.GetTable(sql);
                Dictionary<long, EmailSignatureInfo> signatures = new Dictionary<long, EmailSignatureInfo>(table.RowCount);
                for (int i = 0; i <= table.RowCount - 1; i++)
                {
                    string name = Convert.ToString(table.GetValue(i, "EmailSignature_Name"));
                    long primaryPurposeId = Convert.ToInt64(table.GetValue(i, "EmailSignature_PrimaryPurpose_Dimension_ID"));
                    long languageId = Convert.ToInt64(table.GetValue(i, "EmailSignature_Language_Dimension_ID"));
                    decimal nodeOrder = Convert.ToDecimal(table.GetValue(i, "EmailSignature_NodeOrder"));
                    long signatureId = Convert.ToInt64(table.GetValue(i, "EmailSignature_ID"));
                    EmailSignatureInfo signature = new EmailSignatureInfo(name, languageId, primaryPurposeId, nodeOrder, portal, signatureId, Context);
                    signatures.Add(signatureId, signature);
                }
                // done
                return signatures;
            }

            /// <summary>
            /// Reads EmailSignature_Html or EmailSignature_Text; for example, format 1 gives
            /// EmailSignature_Text. The format's integer value must be 0 or 1 to index
            /// EmailFormatPostfix, and a null table or no row returns "".
            /// </summary>
            public static string GetEmailSignature(OblaTec.BW2Browser.Portal portal, Int64 signatureId, EmailFormat Context)
            {
                string SQL = "SELECT EmailSignature_" + EmailFormatPostfix[(int)Context] + " FROM terpEmailSignatures WHERE EmailSignature_ID=" + signatureId;
                OblaTec.BW2Browser.Tools.Table tTable = portal.GetTable(SQL);
                if ((tTable == null) || (tTable.RowCount == 0))
                {
                    return "";
                }
                return Convert.ToString(tTable.GetValue(0, 0));
            }
        }

        public static class EmailLayoutLoader
        {
            /// <summary>
            /// Looks up the layout in two steps. First it takes the layout linked to the account,
            /// for new emails or for replies, through a left join. If that yields null or empty
            /// text, it falls back to the active layout whose purpose dimension matches the
            /// new-email or forward-and-reply id.
            /// </summary>
            public static string GetEmailLayout(OblaTec.BW2Browser.Portal portal, Int64 emailAccountId, EmailFormat Context, EmailPurpose Purpose)
            {
                string selectFieldName = " SELECT EmailLayout_" + EmailFormatPostfix[(int)Context] + " AS EmailLayout";
                string sql;
                OblaTec.BW2Browser.Tools.Table Table;
                // 1. get email account specific layout
                sql = selectFieldName;
                sql += " FROM terpEmailAccounts ";
                if ((Purpose == EmailPurpose.New))
                {
                    sql += " LEFT OUTER JOIN terpEmailLayouts ON EmailAccount_New_EmailLayout_ID=EmailLayout_ID";
                }
                else
                {
                    sql += " LEFT OUTER JOIN terpEmailLayouts ON EmailAccount_Reply_EmailLayout_ID=EmailLayout_ID ";
                }
                sql += " WHERE EmailAccount_Id=" + emailAccountId;
                Table = portal.GetTable(sql);
                string emailLayout = null;
                if ((Table != null) && (Table.RowCount > 0))
                {
                    emailLayout = Convert.ToString(Table.GetValue("EmailLayout"));
                }
                if (!string.IsNullOrEmpty(emailLayout))
                {
                    return emailLayout;
                }
                // 2. use default layout
                sql = "SELECT EmailLayout_" + EmailFormatPostfix[(int)Context] + " FROM terpEmailLayouts WHERE EmailLayout_Active=1 AND EmailLayout_PrimaryPurpose_Dimension_ID=";
                if ((Purpose == EmailPurpose.New))
                {
                    sql += Constants.Activities.Dimensions.EmailLayoutPurposeNewEmail.Id;
                }
                else
                {
                    sql += Constants.Activities.Dimensions.EmailLayoutPurposeForwardAndReply.Id;
                }
                Table = portal.GetTable(sql);
                return Convert.ToString(Table.GetValue(0, 0));
            }
        }

        /// <summary>
        /// SetEmailAccountInfo writes its verbose messages to the Connectivity.Mail trace source.
        /// </summary>
        private static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Connectivity.Mail");

        /// <summary>
        /// Indexed by the integer value of EmailFormat: 0 gives "Html" and 1 gives "Text". The
        /// result is appended to column prefixes such as EmailLayout_.
        /// </summary>
        private static string[] EmailFormatPostfix = new [] { "Html", "Text" };

        /// <summary>
        /// The WHERE filter depends on which argument is set, taking owner first, then account id,
        /// then address; if all three are empty, only the active and not-receive-only conditions
        /// apply. An owner filter admits accounts owned by that id or by teams where the id is a
        /// member or is the Team_Personnel_ID. Pref marks the personnel's default account and Pers
        /// the owner's own accounts, so the ORDER BY lists the default first, then the owner's own
        /// accounts, then the rest by address.
        /// </summary>
        private void LoadEmailAccounts(long AssignedToId, long emailAccountId, string emailAccount)
        {
            // load accounts
            string sql = "SELECT EmailAccount_Email, EmailAccount_ID, EmailAccount_Template, EmailAccount_Private_Dimension_ID, EmailAccount_Item_ID, EmailAccount_CompatibilityMode" +
                "\r\n" + ", EmailAccount_Encrypt, EmailAccount_Sign" +
                "\r\n" + ", Pers = CASE WHEN EmailAccount_Item_ID = " + AssignedToId + " THEN 1 ELSE 0 END" +
                "\r\n" + ", Pref = CASE WHEN EmailAccount_ID = Personnel_Default_EmailAccount_ID THEN 1 ELSE 0 END" +
                "\r\n" + ", EmailAccount_HasPrivateKey = CASE WHEN EmailAccount_CertificateSalt <> 0 THEN 1 ELSE 0 END" +
                "\r\n" + "FROM terpEmailAccounts" +
                "\r\n" + "LEFT OUTER JOIN terpPersonnels ON Personnel_ID = " + AssignedToId +
                "\r\n" + "WHERE EmailAccount_Active = 1 AND EmailAccount_ReceiveOnly = 0 ";

            if (AssignedToId != 0)
            {
                sql += " AND (EmailAccount_Item_ID=" + AssignedToId + " OR EmailAccount_Item_ID IN (SELECT TeamMember_Team_ID AS Team_ID " +
                       " FROM terpTeamsMembers WHERE TeamMember_Personnel_ID = " + AssignedToId + " UNION SELECT Team_ID FROM terpTeams WHERE Team_Personnel_ID = " + AssignedToId + ")) ";
            }
            else if (emailAccountId != 0)
            {
                sql += " AND EmailAccount_ID=" + emailAccountId;
            }
            else if (!string.IsNullOrEmpty(emailAccount))
            {
                sql += " AND EmailAccount_Email = " + OblaTec.BW2Global.BW2GlobalModule.CDBStr(emailAccount);
            }
            sql += " ORDER BY Pref DESC, Pers DESC, EmailAccount_Email ASC";
            OblaTec.BW2Browser.Tools.Table Table = m_Portal.GetTable(sql);
            // Clearing first means a reload replaces the previous accounts rather than adding to
            // them; otherwise Add would throw on a repeated id.
            m_EmailAccountInfos.Clear();
            // Runs once per load, before any reply account info receives this OriginalContent.
            if (Purpose == EmailPurpose.ForwardAndReply && OriginalContent != null)
            {
                OriginalContent.RemoveBookmarks();
            }
            for (int i = 0; i <= Table.RowCount - 1; i++)
            {
                long emailId = Table.GetValueAsInt64(i, "EmailAccount_ID");
                string email = Table.GetValueAsString(i, "EmailAccount_Email");
                long securityId = Table.GetValueAsInt64(i, "EmailAccount_Private_Dimension_ID");
                long ownerId = Table.GetValueAsInt64(i, "EmailAccount_Item_ID");
                bool emailInCompatibilityMode = Table.GetValueAsBoolean(i, "EmailAccount_CompatibilityMode");
                bool hasPrivateKey = Table.GetValueAsBoolean(i, "EmailAccount_HasPrivateKey");
                bool encryptByDefault = Table.GetValueAsBoolean(i, "EmailAccount_Encrypt");
                bool signByDefault = Table.GetValueAsBoolean(i, "EmailAccount_Sign");
                EmailAccountInfo emailInfo;
                // Compatibility mode and purpose pick one of four account info classes. Only the
                // reply variants get OriginalContent, and all four receive the settings assigned
                // below.
                if (emailInCompatibilityMode)
                {
                    if (Purpose == EmailPurpose.New)
                    {
                        emailInfo = new EmailAccountInfoCompatibilityModeNew(m_Portal, emailId, email);
                    }
                    else
                    {
                        emailInfo = new EmailAccountInfoCompatibilityModeReply(m_Portal, emailId, email)
                        {
                            OriginalContent = OriginalContent
                        };
                    }
                }
                else
                {
                    if (Purpose == EmailPurpose.New)
                    {
                        emailInfo = new EmailAccountInfoMultipleSignaturesNew(m_Portal, emailId, email);
                    }
                    else
                    {
                        emailInfo = new EmailAccountInfoMultipleSignaturesReply(m_Portal, emailId, email)
                        {
                            OriginalContent = OriginalContent
                        };
                    }
                }
                emailInfo.SecurityId = securityId;
                emailInfo.OwnerId = ownerId;
                emailInfo.Format = Format;
                emailInfo.HasPrivateKey = hasPrivateKey;
                emailInfo.EncryptByDefault = encryptByDefault;
                emailInfo.SignByDefault = signByDefault;
                m_EmailAccountInfos.Add(emailId, emailInfo);
            }
        }


        /// <summary>
        /// Compares addresses ignoring case, and null or empty returns false. An address equal to
        /// the current one changes nothing and returns true. Otherwise the current signature is
        /// reset first; a matching loaded account is then given the previous account, becomes
        /// current, and true is returned. With no match, the previous account stays current with
        /// its signature reset: for example, with current a@x and a request for b@y that is not
        /// loaded, the result is true, while with no current account it is false.
        /// </summary>
        public bool SetEmailAccountInfo(string emailAddress)
        {
            InitData();
            if (string.IsNullOrEmpty(emailAddress))
            {
                return false;
            }
            trace.Verbose0(string.Format("Setting current account for email [{0}], original [{1}]", emailAddress, CurrentEmailAccountInfo));
            if (!string.Equals(emailAddress, CurrentEmailAccountInfo?.Email, StringComparison.InvariantCultureIgnoreCase))
            {
                CurrentEmailAccountInfo?.ResetCurrentSignature();
                foreach (var accountInfo in m_EmailAccountInfos.Values)
                {
                    if (string.Equals(emailAddress, accountInfo.Email, StringComparison.InvariantCultureIgnoreCase))
                    {
                        accountInfo.SetReplaceSignatureRequiresTemplateReplacement(CurrentEmailAccountInfo);
                        CurrentEmailAccountInfo = accountInfo;
                        return true;
                    }
                }
            }
            return CurrentEmailAccountInfo != null;
        }

        /// <summary>
        /// Unlike the address overload, this returns false when the id is already current, and also
        /// when the id is not loaded. In the not-loaded case, the previous account stays current
        /// after its signature is reset.
        /// </summary>
        public bool SetEmailAccountInfo(long emailAccountId)
        {
            InitData();
            if (CurrentEmailAccountInfo == null || emailAccountId != CurrentEmailAccountInfo.EmailAccountId)
            {
                CurrentEmailAccountInfo?.ResetCurrentSignature();
                if (m_EmailAccountInfos.ContainsKey(emailAccountId))
                {
                    var accountInfo = m_EmailAccountInfos[emailAccountId];
                    accountInfo.SetReplaceSignatureRequiresTemplateReplacement(CurrentEmailAccountInfo);
                    CurrentEmailAccountInfo = accountInfo;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Does not call InitData, so it returns null until another method has triggered loading
        /// and an account has been chosen.
        /// </summary>
        public EmailAccountInfo GetEmailAccountInfo()
        {
            return CurrentEmailAccountInfo;
        }

        public string[] GetSenderList()
        {
            InitData();
            return m_EmailAccountInfos.Values.Select(x => x.Email).ToArray();
        }

        /// <summary>
        /// Matches OwnerId exactly, so a person's id does not return accounts owned by that
        /// person's teams.
        /// </summary>
        public string[] GetSenderList(long ownerId)
        {
            InitData();
            return m_EmailAccountInfos.Values.Where(x => x.OwnerId == ownerId).Select(x => x.Email).ToArray();
        }

        public string GetReplySender(string[] recipientEmails)
        {
            if (recipientEmails.Any())
            {
                var senderList = GetSenderList().ToHashSet(StringComparer.InvariantCultureIgnoreCase);
                foreach (var recipientEmail in recipientEmails)
                {
                    if (senderList.Contains(recipientEmail ))
                    {
                        return senderList.Single(x => string.Equals(recipientEmail, x, StringComparison.InvariantCultureIgnoreCase));
                    }
                }
            }
            return GetSenderList().FirstOrDefault();
        }

        public override string ToString()
        {
            return string.Format("Provider {0} {1}, current account: [{2}]", Format, Purpose, CurrentEmailAccountInfo);
        }
    }
}
