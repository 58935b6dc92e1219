/*
 * Business object behind the email account form. It keeps the AutoReply and ReceiveOnly flags
 * mutually exclusive through validation, save checks and read-only states. It hashes a typed
 * runtime password into salt and hash properties and shows one of two signature template pages
 * depending on compatibility mode. Before saving it raises PropertyNeedsData for the three
 * rich-text properties so their content can be supplied first. Layout adds Up and Down toolbar
 * items to the email-rule grid, and clicks on them are dispatched through the menuActions map. Two
 * callable actions import or remove a private signing certificate, writing the account and the
 * certificate service's records in one transactional script.
 */
using OblaTec.BW2Global.Security;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Web.Security;
using System.Windows.Forms;
using Nortavex;
using Nortavex.Business.CRM.Activity;
using Nortavex.Utils;
using Control = OblaTec.BW2Browser.Forms.Control;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Business.EmailAccount
{
    public class EmailAccount : BusinessSuiteBase, IRichContentItem
    {
        #region Constants

        private static class EmailAccountConstants
        {
            public static class Properties
            {
                /// <summary>
                /// Placeholder made of three line breaks, put into the runtime password on create.
                /// OnPropertyChanged ignores it and OnControlEvent clears it on focus, so only a
                /// value the user actually typed is hashed.
                /// </summary>
                public static readonly string PasswordInitedValue = Environment.NewLine + Environment.NewLine + Environment.NewLine;
                public const string RuntimePassword = "Runtime_Password";
                public const string SMTPSecureProtocol = "EmailAccount_SMTPSecureProtocol";
                public const string POPSecureProtocol = "EmailAccount_POPSecureProtocol";
                public const string TemplateText = "EmailAccount_TemplateText";
                public const string ReplyText = "EmailAccount_ReplyText";
                public const string AutoReplyText = "EmailAccount_AutoReplyText";
                public const string Email = "EmailAccount_Email";
                public const string Salt = "EmailAccount_Salt";
                public const string PasswordHash = "EmailAccount_PasswordHash";
                public const string CompatibilityMode = "EmailAccount_CompatibilityMode";
                public const string ItemBOId = "EmailAccount_Item_BOID";
                public const string ItemId = "EmailAccount_Item_ID";
                public const string AutoReply = "EmailAccount_AutoReply";
                public const string ReceiveOnly = "EmailAccount_ReceiveOnly";
                public const string Template = "EmailAccount_Template";

                public static class Prefixes
                {
                    public const string SecureProtocol = "EmailAccount_SecureProtocol_";
                }
            }

            public static class Containers
            {
                public const string MultipleSignature = "MultipleSignatureContainer";
            }

            public static class Pages
            {
                public const string Page1 = "Page1";
                public const string Page2 = "Page2";
            }

            public static class Validation
            {
                public const string InvalidEmailAddress = "InvalidEmailAddress";
                public const string InvalidAutoReplyReceiveOnly = "InvalidAutoReplyReceiveOnly";
            }
        }

        #endregion

        #region Events

        public event IRichContentItem.PropertyNeedsDataEventHandler PropertyNeedsData;

        #endregion

        #region Properties

        /// <summary>
        /// True when the EmailAccount_Item_BOID value equals the Team object id; such accounts may
        /// not encrypt by default.
        /// </summary>
        public bool IsTeamEmailAccount => Properties[EmailAccountConstants.Properties.ItemBOId].ValueAsInt64 == Constants.Organization.Objects.Team.Id;   
        public bool ShouldEncryptByDefault => Properties["EmailAccount_Encrypt"].ValueAsBoolean;
        public bool ShouldSignByDefault => Properties["EmailAccount_Sign"].ValueAsBoolean;
        public DateTime? CertificateValidUnil => Properties["EmailAccount_Certificate_ValidUntil"].ValueAsNullableDateTime;
        /// <summary>
        /// Counts the whole expiry day as valid: a ValidUntil of today passes, while yesterday or
        /// null does not.
        /// </summary>
        public bool IsCertificateValid => CertificateValidUnil != null && CertificateValidUnil >= DateTime.Today;
        /// <summary>
        /// Each flag maps to its partner, so validation can look up which flag must not also be on
        /// for whichever of the two changed.
        /// </summary>
        private readonly IDictionary<string, string> mutuallyExclusiveFlags = new Dictionary<string, string>
        {
            { EmailAccountConstants.Properties.AutoReply, EmailAccountConstants.Properties.ReceiveOnly },
            { EmailAccountConstants.Properties.ReceiveOnly, EmailAccountConstants.Properties.AutoReply }
        };

        #endregion

        #region Menus

        /// <summary>
        /// Filled in OnLayout only when the email-rule grid exists; OnMenuItemClickInternal looks
        /// clicked items up here.
        /// </summary>
        private IDictionary<MenuItem, Action> menuActions;

        #endregion

        #region Controls

        private TreeGrid tgRules;

        #endregion

        #region Methods

        /// <summary>
        /// Content is always handled with images inline: no separate image map is returned, setting
        /// one throws, and CSS is not inlined.
        /// </summary>
        public Dictionary<string, byte[]> GetEmbeddedImages(string propertyName) => null;

        public void SetEmbeddedImages(string propertyName, Dictionary<string, byte[]> images)
            => throw new NotImplementedException("Email account requires all images to be embedded");

        public bool RequiresInlineImages(string propertyName) => true;
        public bool InlineCssStyles(string propertyName) => false;

        protected override void OnCreate()
        {
            base.OnCreate();
            // Adds the runtime-only password property and seeds it with the placeholder, so the
            // stored hash and salt stay untouched until a real value is typed.
            Properties.Add(EmailAccountConstants.Properties.RuntimePassword, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, new PropertyInfo.ContentType()).Value = EmailAccountConstants.Properties.PasswordInitedValue;

            ListItems protocols = new ListItems(true);
            // Builds seven protocol choices, values 0 to 6, captioned from the translation keys
            // EmailAccount_SecureProtocol_0 through EmailAccount_SecureProtocol_6.
            for(var i=0L; i<= 6;++i)
                protocols.Add(i, Portal.Translation.GetFieldCurrentCaption($"{EmailAccountConstants.Properties.Prefixes.SecureProtocol}{i}"));
            Properties[EmailAccountConstants.Properties.SMTPSecureProtocol].ListItems = protocols;
            Properties[EmailAccountConstants.Properties.SMTPSecureProtocol].ListStrict = true;
            // POP gets a clone of the list rather than the SMTP list instance.
            Properties[EmailAccountConstants.Properties.POPSecureProtocol].ListItems = protocols.Clone() as ListItems;
            Properties[EmailAccountConstants.Properties.POPSecureProtocol].ListStrict = true;

            var receiveOnlyProp = Properties[EmailAccountConstants.Properties.ReceiveOnly];
            var autoReplyProp = Properties[EmailAccountConstants.Properties.AutoReply];
            // Initial lock: a flag is read-only only while the other is on and it is off. For
            // example, ReceiveOnly true and AutoReply false locks AutoReply and leaves ReceiveOnly
            // editable.
            autoReplyProp.ReadOnly = (receiveOnlyProp.ValueAsBoolean && !autoReplyProp.ValueAsBoolean);
            receiveOnlyProp.ReadOnly = (autoReplyProp.ValueAsBoolean && !receiveOnlyProp.ValueAsBoolean);
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);
            // Raises PropertyNeedsData for each rich-text property before the checks below, giving
            // subscribers the chance to put the current editor content into them.
            OnPropertyNeedsData(EmailAccountConstants.Properties.TemplateText);
            OnPropertyNeedsData(EmailAccountConstants.Properties.ReplyText);
            OnPropertyNeedsData(EmailAccountConstants.Properties.AutoReplyText);

            var receiveOnly = Properties[EmailAccountConstants.Properties.ReceiveOnly].ValueAsBoolean;
            var autoReply = Properties[EmailAccountConstants.Properties.AutoReply].ValueAsBoolean;
            // Fails only when both flags are true; with ReceiveOnly false the save passes whatever
            // AutoReply holds.
            if (receiveOnly && receiveOnly == autoReply)
                throw new BW2CancelledException(EmailAccountConstants.Validation.InvalidAutoReplyReceiveOnly, null);

            // These repeat as save errors the rules SetReadOnly applies as locks: no default
            // encryption on team accounts, and no default signing without a certificate valid
            // today.
            if(IsTeamEmailAccount && ShouldEncryptByDefault)
                throw new BW2CancelledException("Team email account cannot have encryption by default", null);
            if(!IsCertificateValid && ShouldSignByDefault)
                throw new BW2CancelledException("Email signature requires a valid public certificate", null);
        }

        protected override void OnCheckForSave(ref bool DontSave, ref bool Cancel)
        {
            // Makes the same requests as OnBeforeSave, but before the base check so that check
            // sees the current rich-text content.
            OnPropertyNeedsData(EmailAccountConstants.Properties.TemplateText);
            OnPropertyNeedsData(EmailAccountConstants.Properties.ReplyText);
            OnPropertyNeedsData(EmailAccountConstants.Properties.AutoReplyText);
            base.OnCheckForSave(ref DontSave, ref Cancel);
        }

        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            if (sender.Name == EmailAccountConstants.Properties.Email)
            {
                // The new value is cast to string, and an address that TextConverter rejects
                // aborts the change with an InvalidEmailAddress error on the field.
                var email = (string)NewValue;
                if (!TextConverter.ValidateEmailAddress(email))
                    throw new BW2InvalidDataException(sender, sender.FindControl(),
                        new ArgumentException(EmailAccountConstants.Validation.InvalidEmailAddress), string.Empty);
            }
            // For AutoReply or ReceiveOnly, turning the flag on while its partner is already on is
            // refused; turning it off is always allowed.
            if (mutuallyExclusiveFlags.ContainsKey(sender.Name))
            {
                var value = Convert.ToBoolean(NewValue);
                var compatibleValue = Properties[mutuallyExclusiveFlags[sender.Name]].ValueAsBoolean;
                if (value && value == compatibleValue)
                    throw new BW2InvalidDataException(sender, sender.FindControl(),
                        new ArgumentOutOfRangeException(EmailAccountConstants.Validation.InvalidAutoReplyReceiveOnly), string.Empty);
            }
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            // A typed password that is neither empty nor the placeholder is encrypted at once into
            // hash (Item1) and salt (Item2). The early return skips every step below, including
            // the base handler.
            if (sender.Name == EmailAccountConstants.Properties.RuntimePassword
                && !sender.ValueAsString.IsEmpty() && sender.ValueAsString != EmailAccountConstants.Properties.PasswordInitedValue)
            {
                var result = new CryptoProvider().EncryptPassword(sender.Value as string);
                Properties[EmailAccountConstants.Properties.Salt].Value = result.Item2;
                Properties[EmailAccountConstants.Properties.PasswordHash].Value = result.Item1;
                return;
            }

            if (sender.Name == EmailAccountConstants.Properties.CompatibilityMode)
            {
                UpdateTemplateContainersByCompatibilityMode((bool)sender.Value);
            }
            
            // Re-locks the pair after either flag changes, using the stricter rule in
            // InitReadOnlyProperties.
            if (new[] {EmailAccountConstants.Properties.AutoReply, EmailAccountConstants.Properties.ReceiveOnly}.Contains(sender.Name))
                InitReadOnlyProperties();

            base.OnPropertyChanged(sender, OldValue);

            // Runs after the base handler, so SetReadOnly sees the new ItemBOId or Sign value.
            if (sender.Name == EmailAccountConstants.Properties.ItemBOId ||
                sender.Name == "EmailAccount_Sign")
                SetReadOnly();
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // Picks the first tree grid bound to the EmailRule business object. Without one, the
            // form gets no ordering menu items and menuActions stays unset.
            var treeGrids = Host.GetControls().OfType<TreeGrid>().ToList();
            tgRules = treeGrids.FirstOrDefault(i => i.BusinessObjectGUID == Constants.Activities.Objects.EmailRule.Guid);
            if (tgRules == null)
                return;
            menuActions =
                new Dictionary<MenuItem, Action>
                {
                    {
                        Menus.Add("ChangeOrderToUp", "Up", "containermoveup"),
                        () => ChangeEmailRuleOrder(rule => rule.ChangeOrderToUp())
                    },
                    {
                        Menus.Add("ChangeOrderToDown", "Down", "containermovedown"),
                        () => ChangeEmailRuleOrder(rule => rule.ChangeOrderToDown())
                    }
                };
            // Each menu item goes into its own new toolbar cell of the rules grid.
            foreach (var menuItem in menuActions.Keys)
            {
                var cellId = tgRules.ToolBar.AddCell(false);
                tgRules.ToolBar.Add(menuItem, true, cellId);
            }
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // Applies the stored compatibility mode to the signature pages after layout;
            // OnPropertyChanged handles later changes.
            UpdateTemplateContainersByCompatibilityMode(
                (bool)Properties[EmailAccountConstants.Properties.CompatibilityMode].Value);
        }

        protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons Button)
        {
            base.OnMenuItemClickInternal(sender, Button);
            // Clicks on items not in menuActions, such as those handled by the base class, are
            // ignored here.
            if (menuActions.IsEmpty())
                return;
            if (!menuActions.TryGetValue(sender, out var handler))
                return;
            handler?.Invoke();
        }

        private void UpdateTemplateContainersByCompatibilityMode(bool compatibilityMode)
        {
            // Exactly one page of the multiple-signature container is shown: Page2 in
            // compatibility mode, Page1 otherwise.
            Host.get_Page(EmailAccountConstants.Containers.MultipleSignature, EmailAccountConstants.Pages.Page1).Visible = !compatibilityMode;
            Host.get_Page(EmailAccountConstants.Containers.MultipleSignature, EmailAccountConstants.Pages.Page2).Visible = compatibilityMode;
        }

        protected override void OnSyncUIState(BusinessProperty reason)
        {
            base.OnSyncUIState(reason);
            // Any exception from these control lookups and updates is caught and discarded,
            // leaving the UI as it was.
            try
            {
                // A null reason means a full sync, so both updates run; otherwise only the update
                // tied to the changed property runs.
                if (reason == null || reason.Name == EmailAccountConstants.Properties.ItemBOId)
                {
                    (Properties[EmailAccountConstants.Properties.ItemId].FindControl() as InputControl).CurrentCaption =
                        Portal.Cache.GetItemTextMedium(
                            Properties[EmailAccountConstants.Properties.ItemBOId].ValueAsInt64);
                }

                // Hides the container that holds the Template field while the account is
                // receive-only.
                if (reason == null || reason.Name == EmailAccountConstants.Properties.ReceiveOnly)
                    Properties[EmailAccountConstants.Properties.Template].FindControl().Page.Container.Visible =
                        !(bool)Properties[EmailAccountConstants.Properties.ReceiveOnly].Value;

            }
            catch { }
        }

        private void ChangeEmailRuleOrder(Action<IEmailRule> action)
        {
            // A SelectedItemID of 0 means no row is selected.
            if (tgRules.SelectedItemID == 0)
                return;
            var selectedRule = tgRules.OpenItem(tgRules.SelectedItemID);
            if(selectedRule == null)
                return;
            // Only rows that open as IEmailRule are reordered; any other item returns here.
            if (!(selectedRule is IEmailRule rule))
                return;
            try
            {
                // The action moves the rule, the item is saved and closed, and the grid reloads to
                // show the new order. If any step throws, the finally block still closes the item.
                action(rule);
                selectedRule.SaveAndClose();
                tgRules.RefreshData();
            }
            finally
            {
                if(!selectedRule.IsClosed)
                    selectedRule.Close();
            }
        }

        #region Methods

        /// <summary>
        /// Stricter than the lock in OnCreate: each flag is read-only whenever the other is on. For
        /// example, AutoReply on locks ReceiveOnly even though ReceiveOnly is off.
        /// </summary>
        private void InitReadOnlyProperties()
        {
            var receiveOnlyProp = Properties[EmailAccountConstants.Properties.ReceiveOnly];
            var autoReplyProp = Properties[EmailAccountConstants.Properties.AutoReply];
            autoReplyProp.ReadOnly = receiveOnlyProp.ValueAsBoolean;
            receiveOnlyProp.ReadOnly = autoReplyProp.ValueAsBoolean;
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // When the password box gains focus while it still holds the placeholder, it is
            // emptied so the user types into a blank field. OnPropertyChanged ignores that empty
            // value.
            if (sender is InputControl inputControl && inputControl.PropertyName == "Runtime_Password" &&
                e.Name == "SetFocus")
            {
                var pwd = Properties["Runtime_Password"].Value as string;
                if (pwd == EmailAccountConstants.Properties.PasswordInitedValue)
                    Properties["Runtime_Password"].Value = string.Empty;
            }
        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            // For an existing account whose AutoReply flag changed, clearing its rows in
            // terpEmailsAutoReplies is queued in the same script, ahead of the base save.
            if (ID != 0 && Properties[EmailAccountConstants.Properties.AutoReply].HasChanged)
            {
                dbs.AddSQL($"DELETE FROM terpEmailsAutoReplies WHERE EmailAutoReply_EmailAccount_ID = {ID}");
            }
            base.OnSaveInternal(dbs, propertyResolver);
        }
        #endregion
        #endregion

        #region Callable actions

        [CallableAction(CallableActionMode.SaveBeforeInvoke)]
        public void UploadPrivateCertificate()
        {
            // Saves and releases pending changes first, because the certificate is written later
            // through a copy of this item reopened for write by ID.
            if (Reserved || NeedsSave())
                SaveAndUnlock();
            var openFileDialog = new OpenFileDialog
            {
                CheckFileExists = true,
                CheckPathExists = true,
                DereferenceLinks = true,
                Filter = "Personal Information Exchange (*.p12, *.pfx, *.pkcs12)|*.p12;*.pfx;*.pkcs12",
                Multiselect = false
            };
            // Cancelling the file dialog, or giving an empty password, ends the action with
            // nothing changed.
            if (openFileDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                return;
            var password = InputBox("Password", "Password", string.Empty, string.Empty, null, true);
            if (string.IsNullOrEmpty(password))
                return;
            var collection = new X509Certificate2Collection();
            // Exportable storage lets the imported certificates be exported again below.
            collection.Import(openFileDialog.FileName, password, X509KeyStorageFlags.Exportable);
            var cert = new EmailAccountCertificate(collection);
            // Builds the chain with online revocation checks, using the chain certificates from
            // the file as an extra store. A failed build shows each status line and continues only
            // if the answer is Yes.
            var chain = new X509Chain();
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online;
            chain.ChainPolicy.ExtraStore.AddRange(cert.TrustedChainCertificates);
            if (!chain.Build(cert.Certificate))
            {
                var message = GetCaptionByKey("InvalidCertificateImportPrompt");
                if (chain?.ChainStatus.Any() == true)
                    message += (Environment.NewLine + Environment.NewLine) + 
                               string.Join(Environment.NewLine,
                                   chain.ChainStatus.Select(x => x.StatusInformation.Trim()));
                if (Ask(YesNoResult.No, message) != YesNoResult.Yes)
                    return;
            }
            var email = Properties["EmailAccount_Email"].ValueAsString;
            // The file's password is not kept. The certificates are re-exported as PFX under a new
            // 25-character password with at least 10 non-alphanumeric characters, and that
            // password is stored only in encrypted form, with its salt.
            var certificatePassword = Membership.GeneratePassword(25, 10);
            var certificate = collection.Export(X509ContentType.Pfx, certificatePassword);
            var passwordEncryptionResult = new CryptoProvider().EncryptPassword(certificatePassword);
            // The account update and the certificate service's records go into one transactional
            // script and take effect together on Execute.
            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                BusinessItem item = null;
                try
                {
                    item = Portal.OpenItem(ID, BusinessItem.OpenStyle.OpenForWrite);
                    item.Properties["EmailAccount_Certificate"].ManagedValue = certificate;
                    item.Properties["EmailAccount_CertificateSalt"].ManagedValue = passwordEncryptionResult.Item2;
                    item.Properties["EmailAccount_CertificatePasswordEncrypted"].ManagedValue = passwordEncryptionResult.Item1;
                    item.Properties["EmailAccount_Certificate_ValidUntil"].ManagedValue = cert.Certificate.NotAfter;
                    item.Properties["EmailAccount_Sign"].ManagedValue = true;
                    item.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    // Runs even if setting a property throws, so the write-opened item is not left
                    // open.
                    BusinessItem.CloseItemIfOpen(item);
                }
                ContainerFactory.GetItem<IEmailCertificateService>()
                    .CreateCertificateToDbScript(dbs, email, cert.Certificate, cert.TrustedChainCertificates, true);
                dbs.Execute();
            }
        }

        [CallableAction(CallableActionMode.SaveBeforeInvoke)]
        public void DeletePrivateCertificate()
        {
            if (Reserved || NeedsSave())
                SaveAndUnlock();
            var email = Properties["EmailAccount_Email"].ValueAsString;
            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                BusinessItem item = null;
                try
                {
                    item = Portal.OpenItem(ID, BusinessItem.OpenStyle.OpenForWrite);
                    // Clears every certificate property and switches off both the Sign and Encrypt
                    // defaults.
                    item.Properties["EmailAccount_Certificate"].ManagedValue = null;
                    item.Properties["EmailAccount_CertificateSalt"].ManagedValue = 0;
                    item.Properties["EmailAccount_CertificatePasswordEncrypted"].ManagedValue = string.Empty;
                    item.Properties["EmailAccount_Certificate_ValidUntil"].ManagedValue = null;
                    item.Properties["EmailAccount_Sign"].ManagedValue = false;
                    item.Properties["EmailAccount_Encrypt"].ManagedValue = false;
                    item.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(item);
                }
                // Deletes the certificate service's records for the account's email address within
                // the same transaction.
                ContainerFactory.GetItem<IEmailCertificateService>()
                    .DeleteCertificatesToDbScript(dbs, email);
                dbs.Execute();
            }
        }


        protected override void SetReadOnly()
        {
            base.SetReadOnly();
            // Only a flag that is off gets locked here; one already on keeps the state set by the
            // base call. For example, Sign off with ValidUntil null makes Sign read-only.
            if (!ShouldEncryptByDefault)
                Properties["EmailAccount_Encrypt"].ReadOnly = IsTeamEmailAccount;
            if (!ShouldSignByDefault)
                Properties["EmailAccount_Sign"].ReadOnly = !IsCertificateValid;
        }

        /// <summary>
        /// Raises PropertyNeedsData with the property name; nothing happens when no handler is
        /// attached.
        /// </summary>
        protected void OnPropertyNeedsData(string propertyName)
        {
            PropertyNeedsData?.Invoke(this, new RichContentEventArgs(propertyName));
        }

        #endregion
    }
}
