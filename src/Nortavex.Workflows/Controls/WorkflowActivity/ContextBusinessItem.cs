using System;
using System.Activities.Presentation;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Workflows.Controls.WorkflowActivity
{
    /// <summary>
    /// Designer context item that hands the business item hosting the workflow designer to the
    /// activity designers.
    /// </summary>
    public class ContextBusinessItem : ContextItem
    {
        public BusinessItem BusinessItem { get; set; }

        public override Type ItemType
        {
            get { return typeof(ContextBusinessItem); }
        }
    }
}
