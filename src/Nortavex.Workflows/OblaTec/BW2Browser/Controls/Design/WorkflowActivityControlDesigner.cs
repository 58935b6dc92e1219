/*
 * Declares seven design-time settings for a workflow activity edit control. Four of the string
 * settings can be edited only while IsInstance is true, and a Changed handler on IsInstance
 * switches their ReadOnly flags together.
 */
namespace OblaTec.BW2Browser.Controls.Design
{
    using OblaTec.BW2Browser.BusinessObjects;

    internal class WorkflowActivityControlDesigner : EditControlItem
    {
        protected override void OnCreate()
        {
            // All seven are added with the same flags and content type. Only their data types
            // differ: one boolean, one integer and five strings.
            Properties.Add("IsInstance", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("CaptionWidth", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("PropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("ActivityPropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("VariablesPropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("ExceptionPropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("StatusPropertyName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

            // The handler is attached before IsInstance is set to false, so that assignment can
            // already run through it; the explicit ReadOnly lines below make sure the four names
            // start read-only whether or not Changed fired.
            Properties["IsInstance"].Changed += new BusinessProperty.ChangedEventHandler(WorkflowActivityControlDesigner_Changed);
            Properties["IsInstance"].Value = false;

            Properties["ActivityPropertyName"].ReadOnly = true;
            Properties["VariablesPropertyName"].ReadOnly = true;
            Properties["ExceptionPropertyName"].ReadOnly = true;
            Properties["StatusPropertyName"].ReadOnly = true;
        }

        /// <summary>
        /// Runs only for IsInstance, the one property it is attached to: true unlocks the four name
        /// properties and returns early, and false locks them again, so their editability follows
        /// the latest IsInstance value.
        /// </summary>
        private void WorkflowActivityControlDesigner_Changed(BusinessProperty sender, object OldValue)
        {
            if ((bool)sender.Value)
            {
                Properties["ActivityPropertyName"].ReadOnly = false;
                Properties["VariablesPropertyName"].ReadOnly = false;
                Properties["ExceptionPropertyName"].ReadOnly = false;
                Properties["StatusPropertyName"].ReadOnly = false;
                return;
            }

            Properties["ActivityPropertyName"].ReadOnly = true;
            Properties["VariablesPropertyName"].ReadOnly = true;
            Properties["ExceptionPropertyName"].ReadOnly = true;
            Properties["StatusPropertyName"].ReadOnly = true;
        }
    }
}
