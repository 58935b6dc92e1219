/*
 * Editor item that keeps an entry's configuration XML in a runtime string property and closes with
 * an OK result when the control named btnOk is clicked.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using System.Data.SqlClient;
using Nortavex.Connectivity.DataImport;
using OblaTec.BW2Browser.Infos;
namespace Nortavex.Connectivity.DataImport
{
    //https://www.oblatec.com/api/index.html?page=program_sample_configurationXmlEditor.htm&tocpath=Integration%20SDK%7CCode%20Samples%7CConfiguration%20XML%7C_____4

   /// <summary>
    /// Edit a <code>IBW2IO</code> configuration element configuration XML.
    /// </summary>
    public class XmlConfigurationEditor : BusinessItem, IElementConfigurationEditor
    {
        protected override void OnCreate()
        {
            base.OnCreate();

            // The property is added on creation, so ConfigurationXml has a backing value to read
            // and write.
            base.Properties.Add("Runtime_ConfigurationXml", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal);
        }

        public String ConfigurationXml
        {
            // Convert.ToString turns a null value into an empty string, so an unset property reads
            // as empty.
            get { return Convert.ToString(Properties["Runtime_ConfigurationXml"].Value); }
            set { Properties["Runtime_ConfigurationXml"].Value = value; }
        }
        public Boolean ValidateConfiguration()
        {            
            // Any content is accepted, and no XML parsing is done here.
            return true;
           
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // Only the Click event of the control named btnOk sets the result; every other event
            // gets only the base handling.
            if (sender.Name == "btnOk" && e.Name == "Click")
            {
                this.DialogResult = BW2DialogResult.OK;
            }
        }
    }
}
