/*
 * Collects the data for a new hyperlink in Runtime_ properties that stay on the item after the
 * dialog closes. OnCreate registers those properties, and the link type property drives the form:
 * OnLayout sets the controls for the stored type on first display, while OnPropertyChanged does
 * the same on later type changes and also clears stale values. OnControlEvent handles the OK,
 * Cancel and browse buttons, and OK sets the OK result after checkLink finds a non-empty link. The
 * input icLink is rebound between the free-text link and the anchor list, so checkLink reads its
 * caption key to name whichever field is shown.
 */
namespace Nortavex.Controls.TextEditor.Dialogs
{
    using System;

    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Controls;
    using OblaTec.BW2Browser.Forms;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BW2Browser.Tools;
    
    /// <summary>
    /// Dialog that collects a link of type anchor, email, URL or file, plus text, tooltip, subject
    /// and a new-window flag.
    /// </summary>
    internal class InsertHyperlinkDialog : BusinessItem
    {

        #region Methods

        protected override void OnCreate()
        {
            base.OnCreate();
            // Runtime_Link is the one value checkLink requires; text, tooltip and subject may stay
            // empty.
            this.Properties.Add("Runtime_Link", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("Runtime_Text", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("Runtime_Tooltip", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("Runtime_Subject", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            // Its checkbox is shown in URL mode and hidden for the anchor, email and file types by
            // both OnLayout and OnPropertyChanged.
            this.Properties.Add("Runtime_OpenInNewWindow", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
            var listItems = new ListItems(true);
            // Only URL is added to the type choice here, and the value starts at 0.
            listItems.AddEnum(HyperlinkType.URL, null);
            var setProperty = this.Properties.Add("Runtime_HyperlinkType", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            setProperty.ListItems = listItems;
            // OnLayout reads this starting value to choose which controls the form first shows.
            setProperty.Value = 0;
            // Holds the anchor chosen while icLink is bound to it in anchor mode; on OK its value
            // is copied into Runtime_Link.
            this.Properties.Add("Runtime_ExistingAnchors", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            // Only Click events are handled; the OK, Cancel and browse checks all key on the
            // sender's control name.
            if (e.Name == "Click")
            {
                if (sender.Name == "btnOK")
                {
                    // For anchor links the chosen anchor is copied into Runtime_Link so checkLink
                    // and the caller read one property.
                    if (Convert.ToInt32(this.Properties["Runtime_HyperlinkType"].Value) == (Int32)HyperlinkType.Anchor)
                    {
                        this.Properties["Runtime_Link"].Value = this.Properties["Runtime_ExistingAnchors"].Value;
                    }
                    // When checkLink fails it has already shown a warning, and DialogResult is
                    // left unchanged so the user can correct the link.
                    if (this.checkLink())
                    {
                        this.DialogResult = BW2DialogResult.OK;
                    }
                }
                else if (sender.Name == "btnCancel")
                {
                    // Cancel skips checkLink, so an empty link does not block closing this way.
                    this.DialogResult = BW2DialogResult.Cancel;
                }
                // Checked apart from the OK and Cancel branches, case-insensitively, because the
                // button name is written "BtnOpen" elsewhere.
                if (string.Equals(sender.Name, "btnOpen", StringComparison.InvariantCultureIgnoreCase))
                {
                    // CheckFileExists makes the file dialog refuse names of files that do not
                    // exist, so a path reaching Runtime_Link names an existing file.
                    var dialog = new System.Windows.Forms.OpenFileDialog {CheckFileExists = true};
                    if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        try
                        {
                            // Assigning the value can be refused by validation; the exception is
                            // swallowed and the link stays unchanged.
                            this.Properties["Runtime_Link"].Value = dialog.FileName;
                        }
                        catch (Exception)
                        {
                            // do nothing
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Switching the type clears the link and rebinds the link input to the matching property
        /// and caption; only email keeps the subject enabled.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            if (sender.Name == "Runtime_HyperlinkType")
            {
                // Host can be null, so icLink may be missing; together with a missing subject
                // control this makes the outer check skip the whole switch.
                var runtime_DescriptionControl = this.Properties["Runtime_Subject"].FindControl();
                InputControl runtime_LinkControl = null;
                if (this.Host != null)
                {
                    // The cast to InputControl is needed because PropertyName, CaptionKey and
                    // LayoutHint are set on icLink below.
                    runtime_LinkControl = (InputControl)this.Host["icLink"];
                }
                Control btnOpen = null;
                if (this.Host != null)
                {
                    btnOpen = this.Host["BtnOpen"];
                }
                // Nothing is changed unless both the subject control and the link input exist;
                // btnOpen is used without its own null check.
                if (runtime_DescriptionControl != null && runtime_LinkControl != null)
                {
                    // The stored value goes through Convert.ToInt32 and a cast to HyperlinkType; a
                    // value matching none of the four cases falls through and leaves the controls
                    // as they were.
                    switch ((HyperlinkType)Convert.ToInt32(sender.Value))
                    {
                        case HyperlinkType.Anchor:
                            // Link and subject are both cleared so text entered under one type is
                            // not carried into another.
                            this.Properties["Runtime_Link"].Value = "";
                            this.Properties["Runtime_Subject"].Value = "";
                            if (runtime_DescriptionControl != null)
                            {
                                runtime_DescriptionControl.Enabled = false;
                            }
                            if (runtime_LinkControl != null)
                            {
                                // Anchor mode binds the input to the existing-anchor list instead
                                // of the free-text link.
                                runtime_LinkControl.PropertyName = "Runtime_ExistingAnchors";
                                runtime_LinkControl.CaptionKey = "Anchor";
                            }
                            this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = false;
                            runtime_LinkControl.LayoutHint = "L;X2;R";
                            btnOpen.Visible = false;
                            break;
                        case HyperlinkType.Email:
                            // Unlike the other cases the subject is not cleared, so subject text
                            // entered earlier stays when switching into email mode.
                            this.Properties["Runtime_Link"].Value = "";
                            if (runtime_DescriptionControl != null)
                            {
                                runtime_DescriptionControl.Enabled = true;
                            }
                            if (runtime_LinkControl != null)
                            {
                                runtime_LinkControl.PropertyName = "Runtime_Link";
                                runtime_LinkControl.CaptionKey = "Email";
                            }
                            this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = false;
                            runtime_LinkControl.LayoutHint = "L;X2;R";
                            btnOpen.Visible = false;
                            break;
                        case HyperlinkType.URL:
                            this.Properties["Runtime_Link"].Value = "";
                            this.Properties["Runtime_Subject"].Value = "";
                            if (runtime_DescriptionControl != null)
                            {
                                runtime_DescriptionControl.Enabled = false;
                            }
                            if (runtime_LinkControl != null)
                            {
                                runtime_LinkControl.PropertyName = "Runtime_Link";
                                runtime_LinkControl.CaptionKey = "Link";
                            }
                            // URL is the one type among the four that shows the open-in-new-window
                            // checkbox.
                            this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = true;
                            runtime_LinkControl.LayoutHint = "L;X2;R";
                            btnOpen.Visible = false;
                            break;
                        case HyperlinkType.File:
                            this.Properties["Runtime_Link"].Value = "";
                            this.Properties["Runtime_Subject"].Value = "";
                            if (runtime_DescriptionControl != null)
                            {
                                runtime_DescriptionControl.Enabled = false;
                            }
                            if (runtime_LinkControl != null)
                            {
                                runtime_LinkControl.PropertyName = "Runtime_Link";
                                runtime_LinkControl.CaptionKey = "File";
                            }
                            this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = false;
                            // The "RI" hint leaves room for the browse button, which only the file
                            // type shows.
                            runtime_LinkControl.LayoutHint = "L;X2;RI";
                            btnOpen.Visible = true;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Sets the same control states as OnPropertyChanged for the current type, without clearing
        /// values, so the first display matches the stored type.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();
            // Controls are looked up the same way as in OnPropertyChanged; the two switch
            // statements must be kept in step whenever a type's control states change.
            var runtime_DescriptionControl = this.Properties["Runtime_Subject"].FindControl();
            InputControl runtime_LinkControl = null;
            if (this.Host != null)
            {
                runtime_LinkControl = (InputControl)this.Host["icLink"];
            }
            Control btnOpen = null;
            if (this.Host != null)
            {
                btnOpen = this.Host["BtnOpen"];
            }
            if (runtime_DescriptionControl != null && runtime_LinkControl != null)
            {
                // No values are cleared here, so a link or subject set before layout survives; an
                // unknown type value matches no case and leaves the controls unchanged.
                switch ((HyperlinkType)Convert.ToInt32(this.Properties["Runtime_HyperlinkType"].Value))
                {
                    case HyperlinkType.Anchor:
                        runtime_DescriptionControl.Enabled = false;
                        this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = false;
                        // Binding icLink to the anchor list is what lets the user fill
                        // Runtime_ExistingAnchors, which the OK handler then copies into
                        // Runtime_Link.
                        runtime_LinkControl.PropertyName = "Runtime_ExistingAnchors";
                        runtime_LinkControl.CaptionKey = "Anchor";
                        runtime_LinkControl.LayoutHint = "L;X2;R";
                        btnOpen.Visible = false;
                        break;
                    case HyperlinkType.Email:
                        runtime_DescriptionControl.Enabled = true;
                        this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = false;
                        runtime_LinkControl.PropertyName = "Runtime_Link";
                        runtime_LinkControl.CaptionKey = "Email";
                        runtime_LinkControl.LayoutHint = "L;X2;R";
                        btnOpen.Visible = false;
                        break;
                    case HyperlinkType.URL:
                        runtime_DescriptionControl.Enabled = false;
                        this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = true;
                        runtime_LinkControl.PropertyName = "Runtime_Link";
                        runtime_LinkControl.CaptionKey = "Link";
                        runtime_LinkControl.LayoutHint = "L;X2;R";
                        btnOpen.Visible = false;
                        break;
                    case HyperlinkType.File:
                        runtime_DescriptionControl.Enabled = false;
                        this.Properties["Runtime_OpenInNewWindow"].FindControl().Visible = false;
                        runtime_LinkControl.PropertyName = "Runtime_Link";
                        runtime_LinkControl.CaptionKey = "File";
                        runtime_LinkControl.LayoutHint = "L;X2;RI";
                        btnOpen.Visible = true;
                        break;
                }
            }
        }

        /// <summary>
        /// Requires a non-empty link and names the missing field using the caption of the current
        /// link input.
        /// </summary>
        private bool checkLink()
        {
            // A null link and an empty string both fail; whitespace-only text passes because only
            // IsNullOrEmpty is checked.
            if (string.IsNullOrEmpty((string)this.Properties["Runtime_Link"].Value))
            {
                var control = (InputControl)this.Host["icLink"];
                // Example: in email mode icLink has CaptionKey "Email", so the DataMissing text
                // has its "[{Caption}]" placeholder replaced by the caption found for Email.
                this.ShowInformation<IInteractive>(this.GetCaptionByKey("DataMissing").Replace("[{Caption}]", this.GetCaptionByKey(control.CaptionKey)),
                                                   "MsgBoxWarning",
                                                   true);
                return false;
            }

            return true;
        }

        #endregion
    }
}
