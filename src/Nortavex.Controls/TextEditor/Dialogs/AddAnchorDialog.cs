/*
 * A dialog business item for entering a new anchor name. On layout, it fills a list control with
 * existing anchors. It validates each entered name against a pattern and against that list. On OK,
 * it lowercases the name and closes with OK, or warns when the name is empty.
 */
namespace Nortavex.Controls.TextEditor.Dialogs
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Controls;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BW2Browser.Tools;
    using OblaTec.BW2Browser.Forms;

    using System.Text.RegularExpressions;
    using System.Globalization;

    public class AddAnchorDialog : BusinessItem
    {

        #region Methods

        protected override void OnCreate()
        {
            base.OnCreate();
            // Holds the name the user types; its validation runs through OnPropertyValidate below.
            this.Properties.Add("Runtime_AnchorName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);
            // Its ListItems carry the anchors that already exist; OnLayout copies them into the
            // visible list.
            this.Properties.Add("Runtime_Anchors", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            if (e.Name == "Click")
            {
                if (sender.Name == "btnOK")
                {
                    // An empty name shows a warning and leaves DialogResult unset, so the dialog
                    // stays open.
                    if (!string.IsNullOrEmpty((string)this.Properties["Runtime_AnchorName"].Value))
                    {
                        // The name is stored in lowercase, which matches the lowercase key lookup
                        // in checkAnchorName.
                        this.Properties["Runtime_AnchorName"].Value = ((string)this.Properties["Runtime_AnchorName"].Value).ToLower(CultureInfo.InvariantCulture);
                        this.DialogResult = BW2DialogResult.OK;
                    }
                    else
                    {
                        // The DataMissing caption contains a [{Caption}] placeholder, which is
                        // replaced by the AnchorName caption.
                        this.ShowInformation<IInteractive>(this.GetCaptionByKey("DataMissing").Replace("[{Caption}]", this.GetCaptionByKey("AnchorName")),
                                                           "MsgBoxWarning",
                                                           true);
                    }
                }
                else if (sender.Name == "btnCancel")
                {
                    this.DialogResult = BW2DialogResult.Cancel;
                }
            }
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // checkAnchorName reads this field, so validation depends on OnLayout having run
            // before.
            this.m_lstAnchors = (List)this.Host["lstAnchors"];
            if (this.Properties["Runtime_Anchors"].ListItems != null && this.Properties["Runtime_Anchors"].ListItems.Count > 0)
            {
                for (var i = 0; i < this.Properties["Runtime_Anchors"].ListItems.Count; i++)
                {
                    this.m_lstAnchors.abf.Add(this.Properties["Runtime_Anchors"].ListItems[i]);
                }
            }
        }

        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);

            // A false result cancels the new value. The warning has already been shown inside
            // checkAnchorName.
            cancel = !this.checkAnchorName((string)NewValue);
        }

        private bool checkAnchorName(string anchor)
        {
            // The pattern requires an ASCII letter first, followed only by letters, digits or
            // underscores. For example, "top_1" passes, while "1top", "my-anchor" and the empty
            // string fail.
            var regex = new Regex("^[a-zA-Z][a-zA-Z0-9_]*$");
            if (!regex.IsMatch(anchor))
            {
                this.ShowInformation<IInteractive>("ForbiddenAnchorName", "MsgBoxWarning", true);
                return false;
            }
            // The lowercased name is looked up as a key. Typing "Top" is therefore rejected when
            // the list holds the key "top".
            if (this.m_lstAnchors.abf.KeyExists(anchor.ToLower(CultureInfo.InvariantCulture)))
            {
                this.ShowInformation<IInteractive>("AnchorAlreadyExist", "MsgBoxWarning", true);
                return false;
            }
            return true;
        }

        #endregion

        #region Fields

        private List m_lstAnchors;

        #endregion
    }
}
