/*
 * Backs the email activity form: it adds the status-bar toggles for private delivery, read receipt
 * and encryption, binds the recipient tag inputs, and keeps the S/MIME signature and lock icons in
 * step with the record. OnCreate adds the toggles only for sendable mails, and OnLayout picks
 * inbox or outbox recipient controllers. OnLayoutComplete then fills those controllers from the
 * stored rows and any unsaved tags, and refreshes the icons. Property changes re-derive the
 * encrypt, sign and privacy values and redraw the icons. OnBeforeSave writes the tags back and
 * rejects encrypted mails that break the privacy rules. History-entry clicks import or export an
 * attached sender certificate.
 */
#region Using Directives
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Common;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.CRM.Email;
using Nortavex.Controls;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using Constants = Nortavex.Business.Constants;
using MouseButtons = System.Windows.Forms.MouseButtons;
#endregion

namespace Nortavex.Business.CRM.Activity
{
    public partial class Email : EmailBase
    {
        #region Constants and Fields

        /// <summary>
        /// Keys that name the three toggle menu items and the three icon controls looked up on the
        /// host. The same key is used to create, find and unhook each item.
        /// </summary>
        private const string SendAsConfidentialCheckBoxKey = "SendAsConfidentialCheckBox";
        private const string ReadConfirmationCheckBoxKey = "ReadConfirmationCheckBox";
        private const string EncryptCheckBoxKey = "EncryptCheckBox";
        private const string AddSignatureIconKey = "AddSignatureIcon";
        private const string SignatureStateIconKey = "SignatureStateIcon";
        private const string EncryptionIconKey = "EncryptionIcon";
        /// <summary>
        /// Caption keys passed to the menu items and history entries. They are looked up as
        /// captions, not shown as literal text.
        /// </summary>
        private const string SendAsConfidentionalCaptionKey = "Send as private";
        private const string ReadConfirmationCaptionKey = "Require Delivery Notification";
        private const string EncryptCaptionKey = "EncryptEmail";
        private const string AttachedCertificateVerifiedKey = "AttachedCertificateVerified";
        private const string AttachedCertificateNotVerifiedKey = "AttachedCertificateNotVerified";
        private const string CertificateWillExpireSoonCaptionKey = "CertificateWillExpireSoon";

        /// <summary>
        /// Shared by all instances; it logs failures that are swallowed, such as a failed forward,
        /// certificate lookup or recipient check.
        /// </summary>
        private static readonly TraceSource trace =
            new TraceSource("Connectivity.Mail");

        /// <summary>
        /// Built only on first use, so a form that never refreshes a signature icon never resolves
        /// the Portal from the container.
        /// </summary>
        private readonly Lazy<SmimeTooltipHelper> smimeTooltipHelper
            = new Lazy<SmimeTooltipHelper>(() =>
                new SmimeTooltipHelper(
                    ContainerFactory.GetItem<Portal>()));

        /// <summary>
        /// Each controller stays null when its control is missing from the layout. Incoming mails
        /// fill only the two inbox fields, and outgoing mails fill the other three. Every use
        /// therefore goes through a null-conditional call.
        /// </summary>
        private EmailRecipientEmailTagInputController toInputController;
        private EmailRecipientEmailTagInputController ccInputController;
        private EmailRecipientEmailTagInputController bccInputController;
        private EmailRecipientEmailTagInputController toInboxInputController;
        private EmailRecipientEmailTagInputController ccInboxInputController;

        #endregion

        #region Properties

        /// <summary>
        /// A stored assignee id of 0 means no assignee and yields ItemUniqueId.Empty. Any other id
        /// is paired with the BOID the portal reports for it.
        /// </summary>
        public ItemUniqueId AssigneeUniqueId
        {
            get
            {
                var assigneeBoid = Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
                if (assigneeBoid == 0)
                {
                    return ItemUniqueId.Empty;
                }

                return new ItemUniqueId(
                    assigneeBoid,
                    Portal.GetItemBOID(assigneeBoid));
            }
        }

        public bool HasPublicKeyToImport
        {
            get => Properties["Activity3_PublicKey"].ValueAsBoolean;
            set => Properties["Activity3_PublicKey"].Value = value;
        }

        public string SenderEmail =>
            Properties["Activity_From"].ValueAsString;

        /// <summary>
        /// Turning this on also clears ShouldEncrypt, so an already set encrypt flag cannot survive
        /// the prohibition. Turning it off leaves ShouldEncrypt as it is. CanBeSetEncrypted checks
        /// the backing field first.
        /// </summary>
        public bool ProhibitEncryption
        {
            get => prohibitEncryption;
            set
            {
                prohibitEncryption = value;
                
                if (value)
                {
                    ShouldEncrypt = false;
                }
            }
        }

        public virtual bool ShouldEncrypt
        {
            get => Properties["Activity3_Encrypt"].ValueAsBoolean;
            set => Properties["Activity3_Encrypt"].Value = value;
        }

        public virtual bool ShouldSign
        {
            get => Properties["Activity3_Sign"].ValueAsBoolean;
            set => Properties["Activity3_Sign"].Value = value;
        }

        /// <summary>
        /// Id of the certificate used to check an incoming signature. It is also the certificate
        /// that the history-entry actions import or save.
        /// </summary>
        public long SignatureVerificationCertificateId => Properties["Activity3_Verification_EmailCertificate_ID"].ValueAsInt64;

        /// <summary>
        /// Written only by SetShouldSignBySenderEmail. A value of 0 means no signing certificate,
        /// which in turn turns ShouldSign off.
        /// </summary>
        public long ToBeSignedByCertificatedId
        {
            get => Properties["Activity3_Sign_EmailCertificate_ID"].ValueAsInt64;
            private set => Properties["Activity3_Sign_EmailCertificate_ID"].Value = value;
        }

        public bool SendEmailAsConfidential
        {
            get => Properties["Activity3_DeliverAsPrivate"].ValueAsBoolean;
            set => Properties["Activity3_DeliverAsPrivate"].Value = value;
        }

        /// <summary>
        /// Read from stored integers. SignatureStatus is tested with HasFlag, so its values can
        /// combine.
        /// </summary>
        public EmailDecryptionStatus DecryptionStatus =>
            (EmailDecryptionStatus)Properties["Activity3_Decrypted"]
                .ValueAsInt32;

        public DigitalSignatureStatus SignatureStatus =>
            (DigitalSignatureStatus)Properties["Activity3_Signature"]
                .ValueAsInt32;

        #endregion

        #region Events Handlers

        /// <summary>
        /// Toggles are added only while the mail can still be sent, so received or sent mails never
        /// get them. Every later lookup by key must therefore allow for a missing item.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();

            if (IsSendableStatus)
            {
                Menus.Add(
                            SendAsConfidentialCheckBoxKey,
                            CheckBoxMenuItem.CheckBoxStyle.Button,
                            false,
                            SendAsConfidentionalCaptionKey,
                            "ClbEmailConfidential")
                        .OnClick += SetSendAsConfidential;

                Menus.Add(
                            ReadConfirmationCheckBoxKey,
                            CheckBoxMenuItem.CheckBoxStyle.Button,
                            false,
                            ReadConfirmationCaptionKey,
                            "ClbEmailReadConfirm")
                        .OnClick += SetReadConfirmation;

                Menus.Add(
                            EncryptCheckBoxKey,
                            CheckBoxMenuItem.CheckBoxStyle.Button,
                            false,
                            EncryptCaptionKey,
                            "ClbEmailEncrypt")
                        .OnClick += SetEncrypt;
            }
        }

        /// <summary>
        /// Exactly one set of controllers is created, so the null checks in later handlers decide
        /// which fields take part.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();

            if (IsIncoming)
            {
                toInboxInputController = CreateTagInputController("TagInputControl_In_To");
                ccInboxInputController = CreateTagInputController("TagInputControl_In_Cc");
                return;
            }

            toInputController = CreateTagInputController("TagInputControlTo");
            ccInputController = CreateTagInputController("TagInputControlCc");
            bccInputController = CreateTagInputController("TagInputControlBcc");
        }

        /// <summary>
        /// The recipient rows are loaded once and split by type for each controller. Unsaved tags
        /// from the Recipients collections are merged in, and RecipientsToTagData clears those
        /// collections as it reads them.
        /// </summary>
        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            var recipients = LoadRecipients();
            toInputController?.SetEmailRecipients(RecipientsToTagData(RecipientType.EmailTo, recipients));
            ccInputController?.SetEmailRecipients(RecipientsToTagData(RecipientType.EmailCc, recipients));
            bccInputController?.SetEmailRecipients(RecipientsToTagData(RecipientType.EmailBcc, recipients));
            
            toInboxInputController?.SetEmailRecipients(RecipientsToTagData(RecipientType.EmailTo, recipients));
            ccInboxInputController?.SetEmailRecipients(RecipientsToTagData(RecipientType.EmailCc, recipients));
            
            UpdateSmimeIcons();
            // Offers the certificate import through a history entry whose key is later matched in
            // OnControlEvent. Only an exact Signed status counts as verified; any other status,
            // such as one with further flags set, gets the not-verified entry, whose click saves
            // the key to a file instead.
            if (PublicKeyCanBeImported())
            {
                if (SignatureStatus
                    == DigitalSignatureStatus.Signed)
                {
                    Host.AddHistoryEntry(
                        AttachedCertificateVerifiedKey,
                        GetCaptionByKey(
                            AttachedCertificateVerifiedKey + ".ClickToImport"),
                        "ActionInfo",
                        ID);
                }
                else
                {
                    Host.AddHistoryEntry(
                        AttachedCertificateNotVerifiedKey,
                        GetCaptionByKey(
                            AttachedCertificateNotVerifiedKey + ".ClickToImport"),
                        "ActionInfo",
                        ID);
                }
            }
        }

        /// <summary>
        /// Each toggle found is placed after a separator and then synced from its property. A
        /// toggle that OnCreate did not add is skipped.
        /// </summary>
        protected override void UpdateStatusBarItems(FormHost host)
        {
            base.UpdateStatusBarItems(host);
            
            // Returns early when there is no host or status bar, so nothing is placed after the
            // base call.
            if (Host?.StatusBar == null)
            {
                return;
            }

            var sendAsPrivateCheckBox = Menus.FindMenuItem(SendAsConfidentialCheckBoxKey);
            var readConfirmationCheckBox = Menus.FindMenuItem(ReadConfirmationCheckBoxKey);
            var encryptCheckBox = Menus.FindMenuItem(EncryptCheckBoxKey);

            if (sendAsPrivateCheckBox != null)
            {
                host.AddStatusBarSeparator();
                host.AddStatusBarItem(sendAsPrivateCheckBox, true);
                SetSendAsConfidentialCheckBox();
            }

            if (readConfirmationCheckBox != null)
            {
                host.AddStatusBarSeparator();
                host.AddStatusBarItem(readConfirmationCheckBox, true);
                readConfirmationCheckBox.Checked = Properties["Activity3_RequiresMDN"].ValueAsBoolean;
            }

            if (encryptCheckBox != null)
            {
                host.AddStatusBarSeparator();
                host.AddStatusBarItem(encryptCheckBox, true);
                SetEncryptCheckBox();
            }
        }

        /// <summary>
        /// Each setter repeats the host check and returns early on the wrong direction or a missing
        /// icon, so calling all three is harmless for either inbound or outbound mail.
        /// </summary>
        private void UpdateSmimeIcons()
        {
            if (Host == null)
            {
                return;
            }

            SetAddSignatureIcon();
            SetSignatureStateIcon();
            SetEncryptionIcon();
        }

        /// <summary>
        /// Outgoing mails only. Grey means no signing, green means the chosen certificate is valid
        /// now and its subject email matches the sender ignoring case, and red covers every other
        /// case, including a missing certificate.
        /// </summary>
        private void SetAddSignatureIcon()
        {
            if (Host == null)
            {
                return;
            }

            if (IsIncoming)
            {
                return;
            }

            if (!(Host[AddSignatureIconKey] is Picture icon))
            {
                return;
            }

            if (!ShouldSign)
            {
                icon.PictureKey = "GenSealGrey";
                icon.TooltipText = smimeTooltipHelper.Value.GetSignatureTooltipText(false, SenderEmail);
                // Clears any leftover expiry warning when signing is switched off.
                SetCertificateWillExpireSoonHistoryEntry(false);
                return;
            }

            var certificateMetadata = certificateMetadataService.Value.GetCertificateMetadata(ToBeSignedByCertificatedId);
            icon.TooltipText = smimeTooltipHelper.Value.GetSignatureTooltipText(certificateMetadata, SenderEmail);

            if (certificateMetadata != null
                && certificateMetadata.IsValidNow
                && string.Equals(
                    certificateMetadata.SubjectEmail,
                    SenderEmail,
                    StringComparison.InvariantCultureIgnoreCase))
            {
                icon.PictureKey = "GenSealGreen";
            }
            else
            {
                icon.PictureKey = "GenSealRed";
            }

            // Warns when the certificate expires within 20 days or has already expired. For
            // example, if ValidUntil is 15 days away, then ValidUntil minus 20 days lies 5 days in
            // the past, which is before now, so the warning shows.
            if (IsSendableStatus)
            {
                var shouldPresentCertificateWillExpireSoon = certificateMetadata != null
                                                             && certificateMetadata.ValidUntil.AddDays(-20) < DateTime.Now;

                SetCertificateWillExpireSoonHistoryEntry(shouldPresentCertificateWillExpireSoon);
            }
        }

        /// <summary>
        /// Adds or removes the single expiry entry. Each case first checks whether the entry
        /// exists, so repeated calls never duplicate or fail.
        /// </summary>
        private void SetCertificateWillExpireSoonHistoryEntry(bool entryShouldExist)
        {
            if (Host == null)
            {
                return;
            }

            if (entryShouldExist)
            {
                if (!Host.HasHistoryEntry(CertificateWillExpireSoonCaptionKey))
                {
                    Host.AddHistoryEntry(
                        CertificateWillExpireSoonCaptionKey,
                        GetCaptionByKey(CertificateWillExpireSoonCaptionKey),
                        "msgbox1");
                }
            }
            else
            {
                if (Host.HasHistoryEntry(CertificateWillExpireSoonCaptionKey))
                {
                    Host.RemoveHistoryEntry(CertificateWillExpireSoonCaptionKey);
                }
            }
        }

        /// <summary>
        /// Incoming mails only. Without the Signed flag the icon is grey. It is green only when the
        /// status is exactly Signed and the verifying certificate is valid now. Any other combined
        /// status or an invalid certificate gives red.
        /// </summary>
        private void SetSignatureStateIcon()
        {
            if (Host == null)
            {
                return;
            }

            if (!IsIncoming)
            {
                return;
            }

            if (!(Host[SignatureStateIconKey] is Picture icon))
            {
                return;
            }

            var signatureStatus = SignatureStatus;

            if (!signatureStatus.HasFlag(DigitalSignatureStatus.Signed))
            {
                icon.PictureKey = "GenSealGrey";
                icon.TooltipText = smimeTooltipHelper.Value.GetSignatureTooltipText(false, SenderEmail);
                return;
            }

            var certificateMetadata = certificateMetadataService.Value.GetCertificateMetadata(SignatureVerificationCertificateId);
            icon.TooltipText = smimeTooltipHelper.Value.GetSignatureTooltipText(certificateMetadata, signatureStatus, SenderEmail);

            if (certificateMetadata != null
                && certificateMetadata.IsValidNow
                && signatureStatus == DigitalSignatureStatus.Signed)
            {
                icon.PictureKey = "GenSealGreen";
            }
            else
            {
                icon.PictureKey = "GenSealRed";
            }
        }


        /// <summary>
        /// Outgoing mails show green or grey from the ShouldEncrypt flag alone. Incoming mails map
        /// DecryptionStatus, and any value not listed falls to the default grey case.
        /// </summary>
        private void SetEncryptionIcon()
        {
            if (Host == null)
            {
                return;
            }

            if (!(Host[EncryptionIconKey] is Picture icon))
            {
                return;
            }

            if (!IsIncoming)
            {
                if (ShouldEncrypt)
                {
                    icon.PictureKey = "GenLockGreen";
                    icon.TooltipText = GetCaptionByKey(EncryptCaptionKey);
                }
                else
                {
                    icon.PictureKey = "GenLockGrey";
                    icon.TooltipText = string.Empty;
                }
                return;
            }

            switch (DecryptionStatus)
            {
                default:
                case EmailDecryptionStatus.None:
                    icon.PictureKey = "GenLockGrey";
                    icon.TooltipText = string.Empty;
                    break;
                    
                case EmailDecryptionStatus.Decrypted:
                    icon.PictureKey = "GenLockGreen";
                    icon.TooltipText = GetCaptionByKey("Decrypted");
                    break;
                
                case EmailDecryptionStatus.CanNotDecrypt:
                    icon.PictureKey = "GenLockRed";
                    icon.TooltipText = GetCaptionByKey("Encrypted");
                    break;
                
                case EmailDecryptionStatus.DecryptedInvalidCertificate:
                    icon.PictureKey = "GenLockRed";
                    icon.TooltipText = GetCaptionByKey("UntrustedCertificate");
                    break;
            }
        }

        /// <summary>
        /// Unhooks the click handlers attached in OnCreate before base disposal, skipping toggles
        /// that were never created.
        /// </summary>
        protected override void OnDispose()
        {
            var sendAsPrivateCheckBox = Menus.FindMenuItem(SendAsConfidentialCheckBoxKey);
            var readConfirmationCheckBox = Menus.FindMenuItem(ReadConfirmationCheckBoxKey);
            var encryptCheckBox = Menus.FindMenuItem(EncryptCheckBoxKey);

            if (sendAsPrivateCheckBox != null)
            {
                sendAsPrivateCheckBox.OnClick -= SetSendAsConfidential;
            }

            if (readConfirmationCheckBox != null)
            {
                readConfirmationCheckBox.OnClick -= SetReadConfirmation;
            }

            if (encryptCheckBox != null)
            {
                encryptCheckBox.OnClick -= SetEncrypt;
            }

            base.OnDispose();
        }

        /// <summary>
        /// Returns null when the host has no TagInputControl under that name, which leaves the
        /// matching controller field null.
        /// </summary>
        private EmailRecipientEmailTagInputController CreateTagInputController(string controlName)
        {
            if (!(Host[controlName] is TagInputControl))
            {
                return null;
            }

            return new EmailRecipientEmailTagInputController(this, controlName);
        }

        /// <summary>
        /// Takes stored recipients of one type and appends unsaved tags of that type. Union drops
        /// duplicates by equality, so a recipient that is both stored and unsaved shows once.
        /// </summary>
        private List<EmailRecipient> RecipientsToTagData(RecipientType recipientType,
            IReadOnlyList<ValueTuple<RecipientType, EmailRecipient>> recipients)
        {
            return
                recipients
                    .Where(x => x.Item1 == recipientType)
                    .Select(x => x.Item2)
                    .Union(GetNotSavedRecipients(recipientType))
                    .ToList();
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            
            // Every controller sees each event first. Tab and history-click handling below then
            // run even if a controller has reacted.
            toInputController?.OnControlEvent(sender, e);
            ccInputController?.OnControlEvent(sender, e);
            bccInputController?.OnControlEvent(sender, e);
            toInboxInputController?.OnControlEvent(sender, e);
            ccInboxInputController?.OnControlEvent(sender, e);

            // Tab order: from To it moves to Cc, or to the subject when Cc has focus turned off.
            // From Bcc it moves to the subject. If the Cc controller is null, the To case leaves
            // focusControl null and Tab falls through unhandled.
            if (e.Name == "CheckHotKey" && e.get_StringArgument("Shortcut") == "Tab")
            {
                var ccTagInputControl = ccInputController?.tagInputControl;
                var focusControl = default(Control);

                if (FormHost.FocusControl == toInputController?.tagInputControl)
                {
                    focusControl = ccTagInputControl?.FocusEnabled == false
                        ? Host["InputControlSubject"] : ccTagInputControl;
                }
                else if (FormHost.FocusControl == bccInputController?.tagInputControl)
                {
                    focusControl = Host["InputControlSubject"];
                }

                if (focusControl != null)
                {
                    FormHost.FocusControl.LeaveFocus();
                    focusControl.SetFocus();
                    e.Handled = true;
                }
            }

            // Matches the history entries added in OnLayoutComplete. The HasPublicKeyToImport
            // check keeps clicks on stale entries from acting.
            if (sender.Name == "ActionHistory" && e.Name == "Click" && HasPublicKeyToImport)
            {
                var actionKey = Convert.ToString(e["Key"]);
                if (actionKey == AttachedCertificateVerifiedKey)
                {
                    e.Handled = true;
                    AskAndImportPublicKey();
                }
                else if (actionKey == AttachedCertificateNotVerifiedKey)
                {
                    e.Handled = true;
                    SavePublicKeyAsFile();
                }
            }
        }

        /// <summary>
        /// Tag contents are copied into the Recipients collections before the checks. A sendable
        /// encrypted mail must be confidential, private and not sent from a team address, and any
        /// breach throws rather than setting Cancel.
        /// </summary>
        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            AddRecipients(RecipientType.EmailTo, toInputController?.tagInputControl);
            AddRecipients(RecipientType.EmailCc, ccInputController?.tagInputControl);
            AddRecipients(RecipientType.EmailBcc, bccInputController?.tagInputControl);

            if (IsSendableStatus && ShouldEncrypt)
            {
                if (!SendEmailAsConfidential)
                {
                    throw new InvalidOperationException(
                        "Encrypted emails should be sent as confidential");
                }

                if (!this.IsPrivate())
                {
                    throw new InvalidOperationException(
                        "Encrypted emails should be private");
                }

                if (IsActivityFromTeamEmailAddress())
                {
                    throw new InvalidOperationException(
                        "Encrypted emails cannot be sent from a team email");
                }
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Does nothing if the dialog returns no path.
        /// </summary>
        [CallableAction(CallableActionMode.None)]
        public void SaveAsRfc822File()
        {
            string newFilePath = FileDialog.SaveAsDialog(
                "Save Email",
                string.Empty,
                string.Empty,
                "MIME Files (*.eml)|*.eml");
            if (!string.IsNullOrEmpty(newFilePath))
            {
                SaveAsRfc822FileAtLocation(newFilePath);
            }
        }

        /// <summary>
        /// A path ending in .eml is used as given. Any other path is treated as a folder and gets a
        /// file named from the subject: empty subjects become NoSubject, longer ones are cut to 150
        /// characters and then made file-name safe. For example, a folder plus subject "Report"
        /// gives folder\Report.eml. An existing file is overwritten.
        /// </summary>
        public string SaveAsRfc822FileAtLocation(string emlFilePath)
        {
            if (string.IsNullOrEmpty(emlFilePath))
            {
                throw new ArgumentException(
                    "A valid path for eml file is required");
            }

            if (!emlFilePath.EndsWith(".eml", StringComparison.InvariantCultureIgnoreCase))
            {
                var subject = Properties["Activity_Subject"].ValueAsString;
                subject = string.IsNullOrWhiteSpace(subject)
                    ? "NoSubject"
                    : subject.TruncateTo(150, false);

                // Some characters are not allowed in file names
                subject = subject.ValidateFileName();

                emlFilePath = Path.Combine(emlFilePath, subject + ".eml");
            }

            File.WriteAllBytes(emlFilePath, ConvertToBytes());
            return emlFilePath;
        }

        /// <summary>
        /// The serialisation is left to the IEmailConverter from the container. Subclasses can
        /// override this to supply other bytes.
        /// </summary>
        protected virtual byte[] ConvertToBytes()
        {
            var converter = ContainerFactory.GetItem<IEmailConverter>();
            return converter.ConvertToBytes(this);
        }

        /// <summary>
        /// Builds one new email and attaches each selected email to it as an .eml file, all within
        /// one DB script. The script begins a transaction and commits on Execute. Any exception is
        /// only logged, so the new mail is then not shown.
        /// </summary>
        [CallableAction(CallableActionMode.SharedAction, "FORWARD_ATTACHMENT")]
        public static void ForwardAsAttachments(ActionCallerInfo aci)
        {
            try
            {
                var portal = aci.GetCallingBusinessItem().Portal;

                var newEmail = portal.CreateItem(Constants.Activities.Objects.Email.Guid);
                // A single space is used as the subject instead of an empty one.
                newEmail.Properties["Activity_Subject"].Value = " ";

                using (var dbs = portal.CreateDBScript())
                {
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();

                    newEmail.SaveToDBScript(dbs, false);

                    var documentService = ContainerFactory.GetItem<IDocumentService>();
                    foreach (long emailId in aci.RelatedItemIDRange)
                    {
                        var email = (Email) portal.OpenItem(emailId);
                        try
                        {
                            // TempPath does not end in .eml, so each file is named from its source
                            // subject.
                            var emlFilePath = email.SaveAsRfc822FileAtLocation(portal.TempPath);
                            documentService.CreateAttachment(
                                dbs,
                                new ResolveID(newEmail.UniqueId),
                                emlFilePath);
                        }
                        finally
                        {
                            // Each source email is closed even if export or attaching fails.
                            email.Close();
                        }
                    }

                    newEmail.CloseToDBScript(dbs);

                    dbs.Execute();
                }

                portal.OpenItem(newEmail.GUID).Show();
            }
            catch (Exception e)
            {
                trace.Error(e, "Failed to forward email as attachment");
            }
        }

        #endregion

        #region Utilities Methods

        /// <summary>
        /// Returns an empty list for an unsaved mail (ID 0), since there are no rows yet. ID is a
        /// number, so placing it in the SQL yields a plain numeric filter. The LEFT JOIN keeps
        /// recipients that have no linked item.
        /// </summary>
        IReadOnlyList<ValueTuple<RecipientType, EmailRecipient>> LoadRecipients()
        {
            if (ID == 0)
            {
                return new List<ValueTuple<RecipientType, EmailRecipient>>();
            }

            var sql = $"SELECT Item_ID, Item_BOID, EmailRecipient_Email, EmailRecipient_Type\r\n" +
                      $"FROM terpEmailsRecipients\r\n" +
                      $"LEFT JOIN tbw2Items ON Item_ID = EmailRecipient_Related_Item_ID\r\n" +
                      $"WHERE EmailRecipient_Item_ID = {ID}";

            return Portal.GetTableNoCacheUpdate(sql)
                .GetTableRows()
                .Select(table => ValueTuple.Create(
                    (RecipientType)Convert.ToInt64(table["EmailRecipient_Type"]),
                    new EmailRecipient(
                        new ItemUniqueId(
                            Convert.ToInt64(table["Item_ID"]),
                            Convert.ToInt64(table["Item_BOID"])),
                        Convert.ToString(table["EmailRecipient_Email"])
                    )))
                .ToList();
        }

        /// <summary>
        /// Reads the pending tag inputs of one type as recipients and then clears the collection. A
        /// second call for the same type returns nothing.
        /// </summary>
        IReadOnlyList<EmailRecipient> GetNotSavedRecipients(RecipientType recipientType)
        {
            var recipientsCollection = Recipients.GetCollection(recipientType);
            var notSavedTagInputs
                = recipientsCollection.TagInputs
                    .Select(r => new EmailRecipient(
                        new ItemUniqueId(r.ItemID, r.ItemBOID),
                        r.get_CustomString("Email")))
                    .ToList();

            recipientsCollection.Clear();

            return notSavedTagInputs;
        }

        /// <summary>
        /// Replaces the collection's contents with the control's current tags and marks the control
        /// unmodified. A missing control or collection leaves the recipients untouched.
        /// </summary>
        private void AddRecipients(RecipientType recipientType, TagInputControl tagInputControl)
        {
            if (tagInputControl == null)
            {
                return;
            }

            var recipientsCollection = Recipients.GetCollection(recipientType);
            if (recipientsCollection != null)
            {
                recipientsCollection.Clear();
                recipientsCollection.AddRange(tagInputControl.Tags);
                tagInputControl.Modified = false;
            }
        }

        /// <summary>
        /// Runs only while the mail is sendable. Each watched property triggers its own chain of
        /// derived values, and most chains finish by resyncing the toggles and icons.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            
            if (IsSendableStatus)
            {
                if (sender.Name.Equals("Activity3_Encrypt"))
                {
                    SetEncryptionIcon();
                    SetEncryptCheckBox();

                    // Encrypting forces confidential delivery. It also sets the private security
                    // dimension unless the mail is assigned to a team.
                    if (sender.ValueAsBoolean)
                    {
                        SendEmailAsConfidential = true;

                        if (Properties["Activity_AssignedTo_Team_ID"].IsEmpty)
                        {
                            Properties["Activity_Private_Dimension_ID"].Value = Constants.Common.Dimensions.SecurityPrivate.Id;
                        }
                    }

                    SetSendAsConfidentialCheckBox();
                    // Re-evaluates read-only state so the private dimension is locked while
                    // encryption is on.
                    SetReadOnly();
                }
                
                if (sender.Name.Equals("Activity3_DeliverAsPrivate"))
                {
                    if (sender.ValueAsBoolean)
                    {
                        if (Properties["Activity_AssignedTo_Team_ID"].IsEmpty)
                        {
                            Properties["Activity_Private_Dimension_ID"].Value = Constants.Common.Dimensions.SecurityPrivate.Id;
                        }
                    }
                    else
                    {
                        // Turning confidentiality off restores the account's security dimension.
                        // With no account info it falls back to the private dimension.
                        Properties["Activity_Private_Dimension_ID"].Value = CurrentEmailAccountInfo?.SecurityId
                            ?? Constants.Common.Dimensions.SecurityPrivate.Id;
                    }

                    SetSendAsConfidentialCheckBox();
                    SetReadOnly();
                }

                if (sender.Name.Equals("Activity_From"))
                {
                    // A new sender can change both the signing certificate and the default
                    // encryption. Encryption stays on only if the account encrypts by default and
                    // CanBeSetEncrypted allows it.
                    SetShouldSignBySenderEmail();
                    ShouldEncrypt = (CurrentEmailAccountInfo?.EncryptByDefault ?? false) && CanBeSetEncrypted();

                    SetAddSignatureIcon();
                    SetEncryptionIcon();
                    SetEncryptCheckBox();
                }
                
                // A changed recipient can add one without a public certificate, so the encrypt
                // flag is re-derived the same way.
                if (RecipientEmailAddressPropertyNames.Contains(sender.Name))
                {
                    ShouldEncrypt = (CurrentEmailAccountInfo?.EncryptByDefault ?? false) && CanBeSetEncrypted();

                    SetEncryptionIcon();
                    SetEncryptCheckBox();
                }
            }
        }

        /// <summary>
        /// True only for an incoming mail flagged as carrying a public key, with a sender address
        /// and no active certificate for that address yet.
        /// </summary>
        private bool PublicKeyCanBeImported()
        {
            if (!HasPublicKeyToImport)
            {
                return false;
            }

            if (!IsIncoming)
            {
                return false;
            }

            if (string.IsNullOrEmpty(SenderEmail))
            {
                return false;
            }

            if (certificateService.Value.ActiveCertificateExists(SenderEmail))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Both prompts default to No. A certificate that fails verification needs a second
        /// explicit Yes, with any verification messages appended below the prompt, before it is
        /// activated.
        /// </summary>
        private void AskAndImportPublicKey()
        {
            var answer = Ask<IInteractive>(
                YesNoResult.No,
                message: "EmailPublicKeyImport");
            if (answer == YesNoResult.No)
            {
                return;
            }

            var verificationResult = certificateService.Value.VerifyCertificateById(SignatureVerificationCertificateId);
            if (verificationResult.HasErrors)
            {
                string askMoreText = GetCaptionByKey("InvalidCertificateImportPrompt");
                if (verificationResult.Messages.Any())
                {
                    askMoreText = askMoreText
                        + Environment.NewLine
                        + Environment.NewLine
                        + string.Join(Environment.NewLine, verificationResult.Messages);
                }

                var answerMore = Ask<IInteractive>(
                    YesNoResult.No,
                    message: askMoreText);
                if (answerMore != YesNoResult.Yes)
                {
                    return;
                }
            }

            certificateService.Value.ActivateCertificate(SignatureVerificationCertificateId);
            Host.RemoveHistoryEntry(AttachedCertificateVerifiedKey);
        }

        /// <summary>
        /// Throws when no verification certificate id is stored or none could be opened. The
        /// certificate item is closed even if saving fails.
        /// </summary>
        public void SavePublicKeyAsFile()
        {
            var emailCertificate = SignatureVerificationCertificateId != default
                ? Portal.OpenTypedItem<EmailCertificate>(SignatureVerificationCertificateId, Constants.Activities.Objects.EmailCertificate.Id)
                : default;

            if (emailCertificate == default)
            {
                throw new InvalidOperationException(
                    $"Signature verification certificate not found by id [{SignatureVerificationCertificateId}]");
            }

            try
            {
                emailCertificate.SaveAsFile();
                Host.RemoveHistoryEntry(AttachedCertificateNotVerifiedKey);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(emailCertificate);
            }
        }

        #region Flags

        /// <summary>
        /// The toggles write their checked state straight into the properties. OnPropertyChanged
        /// then reacts to these writes.
        /// </summary>
        private void SetSendAsConfidential(MenuItem sender, MouseButtons b)
        {
            SendEmailAsConfidential = Menus[SendAsConfidentialCheckBoxKey].Checked;
        }

        private void SetReadConfirmation(MenuItem sender, MouseButtons b)
        {
            Properties["Activity3_RequiresMDN"].Value = Menus[ReadConfirmationCheckBoxKey].Checked;
        }

        private void SetEncrypt(MenuItem sender, MouseButtons b)
        {
            Properties["Activity3_Encrypt"].Value = Menus[EncryptCheckBoxKey].Checked;
        }

        /// <summary>
        /// Returns null before a host exists, so the checkbox sync methods do nothing until the
        /// form is shown.
        /// </summary>
        private MenuItem GetCheckBox(string checkBoxKey)
        {
            if (Host == null)
            {
                return null;
            }

            return Menus.FindMenuItem(checkBoxKey);
        }

        private void SetEncryptCheckBox()
        {
            var chbEncrypt = GetCheckBox(EncryptCheckBoxKey);
            if (chbEncrypt == null)
            {
                return;
            }

            // Enabled only when encryption is possible, while the checked state mirrors the stored
            // flag.
            chbEncrypt.Enabled = CanBeSetEncrypted();
            chbEncrypt.Checked = ShouldEncrypt;
        }

        private void SetSendAsConfidentialCheckBox()
        {
            var checkBox = GetCheckBox(SendAsConfidentialCheckBoxKey);
            if (checkBox == null)
            {
                return;
            }

            // Disabled while encrypting, because encryption forces confidential delivery and the
            // user must not clear it.
            checkBox.Enabled = IsSendableStatus && !ShouldEncrypt;
            checkBox.Checked = SendEmailAsConfidential;
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            // Keeps the privacy dimension locked while a sendable mail is encrypted, preserving
            // the rule that OnBeforeSave enforces.
            Properties["Activity_Private_Dimension_ID"].ReadOnly
                = ShouldEncrypt && IsSendableStatus;
        }

        private bool prohibitEncryption;

        /// <summary>
        /// Encryption needs: no prohibition, a sendable mail, a sender that is not a team address,
        /// at least one recipient, and a public certificate for every recipient. A failure while
        /// checking recipients is logged and counts as false.
        /// </summary>
        public virtual bool CanBeSetEncrypted()
        {
            if (prohibitEncryption)
            {
                return false;
            }

            if (!IsSendableStatus)
            {
                return false;
            }

            if (IsActivityFromTeamEmailAddress())
            {
                return false;
            }

            try
            {
                if (!AllRecipientEmailAddresses.Any())
                {
                    return false;
                }

                if (RecipientEmailAddressesWithoutPublicCertificates().Any())
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                trace.Error(ex, "Failed to check email recipients for private certificates.");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Only sendable mails with a sender are touched. Signing is wanted only when the account
        /// has a private key and signs by default.
        /// </summary>
        private void SetShouldSignBySenderEmail()
        {
            if (!IsSendableStatus)
            {
                return;
            }

            if (string.IsNullOrEmpty(SenderEmail))
            {
                return;
            }

            bool senderHasPrivateKey = false;
            if (CurrentEmailAccountInfo != null)
            {
                senderHasPrivateKey = CurrentEmailAccountInfo.HasPrivateKey
                                      && CurrentEmailAccountInfo.SignByDefault;
            }

            if (senderHasPrivateKey)
            {
                try
                {
                    var activeCertificates =
                        certificateService.Value
                            .GetCertificateMetadataByEmail(SenderEmail)
                            .Where(x => x.Active)
                            .ToList();

                    // More than one active certificate is ambiguous. The exception is caught
                    // below, so the id becomes 0. For example, two active certificates lead to id
                    // 0 and ShouldSign false.
                    if (activeCertificates.Count > 1)
                    {
                        throw new InvalidOperationException(
                            $"[{activeCertificates.Count}] active certificates found for email [{SenderEmail}]");
                    }

                    ToBeSignedByCertificatedId = activeCertificates.SingleOrDefault()?.Id ?? 0;

                    if (ToBeSignedByCertificatedId == 0)
                    {
                        trace.Warning("Public certificate not found for sender email [" + SenderEmail + "]");
                    }
                }
                catch (Exception ex)
                {
                    trace.Error(ex, "Failed to load public certificate for sender email [" + SenderEmail + "]");
                    ToBeSignedByCertificatedId = 0;
                }
            }
            else
            {
                ToBeSignedByCertificatedId = 0;
            }

            // Signing follows whether a certificate was found, so ShouldSign and the certificate
            // id always agree after this method.
            ShouldSign = ToBeSignedByCertificatedId != 0;
        }

        #endregion
        
        #endregion
    }
}
