/*
 * Hosts a dashboard editor inside a dialog and passes configuration between the dialog's caller
 * and the business item of the embedded DashBoardHost named "EditorDashBoard". The caller sets the
 * object GUID and the XML first. The GUID is pushed into the host before layout, and the XML goes
 * to the inner editor once layout is complete. Validation is handed to the inner editor, and
 * clicking btnOk copies its XML back and closes the dialog with OK.
 */
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Connectivity.DataImport
{
    public class DashBoardConfigurationEditor : BusinessItem, IElementConfigurationEditor
    {
        /// <summary>
        /// Write-only and read only in OnBeforeLayout, so it must be set before layout runs or the
        /// host never receives it.
        /// </summary>
        public string ConfigurationObjectGuid
        {
            set { m_ConfigurationObjectGuid = value; }
        }

        public string ConfigurationXml
        {
            get { return m_ConfigurationXml; }
            set { m_ConfigurationXml = value; }
        }

        protected override void OnBeforeLayout()
        {
            base.OnBeforeLayout();

            if (DashBoardControl != null)
            {
                DashBoardControl.StaticItemGuid = m_ConfigurationObjectGuid;
            }
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            if (DashBoardControl != null)
            {
                // The XML is passed only when the host's business item implements
                // IElementConfigurationEditor; otherwise it is dropped without error.
                IElementConfigurationEditor editor = (DashBoardControl.BusinessItem as IElementConfigurationEditor);
                
                if (editor != null)
                {
                    editor.ConfigurationXml = m_ConfigurationXml;
                }
            }
        }

        public bool ValidateConfiguration()
        {
            if (DashBoardControl != null)
            {
                IElementConfigurationEditor editor = (DashBoardControl.BusinessItem as IElementConfigurationEditor);

                if (editor != null)
                {
                    return editor.ValidateConfiguration();
                }
            }

            // A missing host control or a missing inner editor counts as invalid configuration.
            return false;
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender.Name == "btnOk" && e.Name == "Click")
            {
                if (DashBoardControl != null)
                {
                    IElementConfigurationEditor editor = (DashBoardControl.BusinessItem as IElementConfigurationEditor);

                    if (editor != null)
                    {
                        // The edited XML is copied before the result is set, so a caller reading
                        // ConfigurationXml after OK gets the new value. Without an inner editor
                        // the click leaves both the XML and the dialog result unchanged.
                        m_ConfigurationXml  = editor.ConfigurationXml;
                        base.DialogResult = BusinessItem.BW2DialogResult.OK;
                    }
                }
            }
        }

        /// <summary>
        /// Looks the control up by name on every access. Returns null when there is no Host, or
        /// when the named control is missing or is not a DashBoardHost.
        /// </summary>
        private DashBoardHost DashBoardControl
        {
            get
            {
                if (Host != null)
                {
                    return Host["EditorDashBoard"] as DashBoardHost;
                }
                else
                {
                    return null;
                }
            }
        }

        private string      m_ConfigurationObjectGuid;
        private string      m_ConfigurationXml;
    }
}
