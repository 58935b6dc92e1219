/*
 * Event argument named OnFilterWizardKey that carries one string, FilterWizardKey, in the base's
 * keyed storage.
 */
using OblaTec.BW2Browser.Forms;
using System;

namespace Nortavex.Controls
{
    public abstract class OnFilterWizardKeyBase : ControlEventArg
    {
        public OnFilterWizardKeyBase() : base("OnFilterWizardKey") { }

        public string FilterWizardKey
        {
            get { return Convert.ToString(this["FilterWizardKey"]); }
            set { this["FilterWizardKey"] = value; }
        }
    }
}
