/*
 * Collects the input arguments for starting a workflow and shows a dialog only when some are
 * missing. GetArguments drives the flow: SetArgs turns each dynamic activity property into a
 * business property, fills in what the caller supplied and records the names in fields. OnLayout
 * builds one input row per entry in that list, and the Confirm and Cancel handlers set
 * DialogResult and hide the form. GetResultsFromProperties then converts the values back to each
 * argument's type; a cancelled dialog yields null instead.
 */
namespace Nortavex.Workflows
{
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Controls;
    using OblaTec.BW2Browser.Forms;

    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Drawing;
    using System.Activities;

    public class WorkflowArguments : BusinessItem
    {
        /// <summary>
        /// Holds the argument names in the order of the activity properties. It is set by SetArgs
        /// and read by OnLayout and GetResultsFromProperties, so SetArgs must run before either of
        /// them.
        /// </summary>
        private List<string> fields;

        protected override void OnCreate()
        {
            base.OnCreate();
            // OnLayout reads this to decide whether a Cancel button is shown next to Confirm.
            Properties.Add("Runtime_WorkflowArgument_CanCancel", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
        }

        /// <summary>
        /// Returns true only when inputs has a key for every property name, which means no dialog
        /// is needed. An empty property collection also returns true.
        /// </summary>
        private bool SetArgs(KeyedCollection<string, DynamicActivityProperty> properties, Dictionary<string, object> inputs)
        {
            bool fullyDefined = true;
            fields = new List<string>();

            foreach (DynamicActivityProperty p in properties)
            {
                fields.Add(p.Name);
                // The argument's value type is the first generic argument of the property type, so
                // InArgument<long> gives long. Ints and longs ending in _ID become ID properties,
                // other ints and longs become integers, and every other type becomes a string
                // property.
                Type argType = p.Type.GenericTypeArguments[0];

                if ((argType == typeof(int)) || (argType == typeof(long)))
                {
                    if (p.Name.EndsWith("_ID"))
                    {
                        Properties.Add(p.Name, BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
                    }
                    else
                    {
                        Properties.Add(p.Name, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
                    }
                }
                else
                {
                    Properties.Add(p.Name, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
                }
                Properties[p.Name].ReadOnly = false;
                Properties[p.Name].RequiresValue = true;
                Properties[p.Name].MustNotSave = false;

                // For a name ending in _ID, the argument's expression is run with WorkflowInvoker
                // to get a business object ID, which links the property to that object type. The
                // id stays 0 when the type is neither int nor long or when the argument has no
                // expression.
                if (p.Name.EndsWith("_ID"))
                {
                    long id = 0;

                    if (argType == typeof(int))
                    {
                        InArgument<int> iv = (InArgument<int>)p.Value;
                        if (iv.Expression != null)
                        {
                            id = System.Activities.WorkflowInvoker.Invoke<int>(iv.Expression);
                        }
                    }
                    else if (argType == typeof(long))
                    {
                        InArgument<long> iv = (InArgument<long>)p.Value;
                        if (iv.Expression != null)
                        {
                            id = System.Activities.WorkflowInvoker.Invoke<long>(iv.Expression);
                        }
                    }

                    Properties[p.Name].RelationBusinessObject = Portal.ConfigurationInfo.BusinessObjectInfos[id];
                }

                // A supplied value is fixed as read-only, so the dialog still shows it but only
                // the missing arguments can be edited.
                if (inputs.ContainsKey(p.Name))
                {
                    Properties[p.Name].Value = inputs[p.Name];
                    Properties[p.Name].ReadOnly = true;
                }
                else
                {
                    fullyDefined = false;
                }
            }

            return fullyDefined;
        }

        protected override void OnLayout()
        {
            Container dialogContainer = Host.FirstContainer;

            // Rows stack down from y = 10, each ControlBaseHeight plus 2 apart. With a base height
            // of 20 and three fields, the rows sit at 10, 32 and 54 and the buttons at 76.
            int y = 10;

            for (int i = 0; i < fields.Count; i++)
            {
                InputControl ip = (InputControl)Application.Controls.CreateInstance("InputControl", dialogContainer);
                ip.Position = new Point(dialogContainer.LeftBorder, y);
                ip.Size = new Size(dialogContainer.GetRectangle().Width, Host.Skin.ControlSkin.ControlBaseHeight);
                ip.CaptionKey = fields[i];
                ip.PropertyName = fields[i];
                ip.CaptionWidth = 90;
                ip.Anchor = new Anchor(true, false, true, false);
                // Tab order follows the argument order starting at 1; Confirm then gets count + 1
                // and Cancel count + 2.
                ip.TabIndex = i + 1;
                ip.Enabled = true;
                ip.OriginalSize = ip.Size;
                ip.EditOnce = false;
                dialogContainer.Add(ip);

                y = y + Host.Skin.ControlSkin.ControlBaseHeight;
                y = y + 2;
            }

            Button btnConfirm = (Button)Application.Controls.CreateInstance("Button", dialogContainer);
            btnConfirm.Position = new Point(dialogContainer.LeftBorder, y);
            btnConfirm.Size = new Size(70, Host.Skin.ControlSkin.ControlBaseHeight);
            btnConfirm.CaptionKey = "Confirm";
            btnConfirm.Anchor = new Anchor(true, false, false, false);
            btnConfirm.TabIndex = fields.Count + 1;
            btnConfirm.Enabled = true;
            btnConfirm.OriginalSize = btnConfirm.Size;
            btnConfirm.Click += new OblaTec.BW2Browser.Forms.IButton.ClickEventHandler(ConfirmClick);
            dialogContainer.Add(btnConfirm);

            if (Convert.ToBoolean(Properties["Runtime_WorkflowArgument_CanCancel"].Value))
            {
                Button btnCancel = (Button)Application.Controls.CreateInstance("Button", dialogContainer);
                // Cancel sits 4 pixels to the right of the 70-wide Confirm button, on the same
                // row.
                btnCancel.Position = new Point(dialogContainer.LeftBorder + 70 + 4, y);
                btnCancel.Size = new Size(70, Host.Skin.ControlSkin.ControlBaseHeight);
                btnCancel.CaptionKey = "Cancel";
                btnCancel.Anchor = new Anchor(true, false, false, false);
                btnCancel.TabIndex = fields.Count + 2;
                btnCancel.Enabled = true;
                btnCancel.OriginalSize = btnCancel.Size;
                btnCancel.Click += new OblaTec.BW2Browser.Forms.IButton.ClickEventHandler(CancelClick);
                dialogContainer.Add(btnCancel);
            }

            dialogContainer.SetActivePage(dialogContainer.Page.Key);
            Host.Recalculate();
        }

        private Dictionary<string, object> GetResultsFromProperties(KeyedCollection<string, DynamicActivityProperty> properties)
        {
            Dictionary<string, object> results = new Dictionary<string, object>();

            foreach (string p in fields)
            {
                Type argType = properties[p].Type.GenericTypeArguments[0];
                // Convert.ChangeType turns each stored value into the argument's own type; for
                // example, a string property holding "2.5" becomes a double for an
                // InArgument<double>. The keys follow the order of fields.
                results.Add(p, Convert.ChangeType(Properties[p].Value, argType));
            }
            return results;
        }

        public Dictionary<string, object> GetArguments(KeyedCollection<string, DynamicActivityProperty> properties, Dictionary<string, object> inputs)
        {
            if (SetArgs(properties, inputs))
            {
                return GetResultsFromProperties(properties); // we already have all the arguments from the inputs
            }

            ShowDialog();

            // Confirm and Cancel both set DialogResult before hiding the form, and that value
            // decides the branch below.
            if (DialogResult == BW2DialogResult.Cancel)
            {
                return null; // indicates abort
            }
            else
            {
                return GetResultsFromProperties(properties);
            }
        }

        private void ConfirmClick(OblaTec.BW2Browser.Forms.Control sender)
        {
            CheckDataComplete();
            base.DialogResult = BW2DialogResult.OK;
            Hide();
        }

        private void CancelClick(OblaTec.BW2Browser.Forms.Control sender)
        {
            base.DialogResult = BW2DialogResult.Cancel;
            Hide();
        }
    }
}
