/*
 * Dialog business object for a license request login. On creation it adds two string properties
 * for a user name and a password, and clicking btnOk sets the dialog result to OK.
 */
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Licensing
{
    public class LicenseRequestAuthentication : OblaTec.BusinessSuite.BusinessSuiteBase
    {
        protected override void OnCreate()
        {
            base.OnCreate();

            this.Properties.Add("Runtime_Username", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            this.Properties.Add("Runtime_Password", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

        }
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender.Name == "btnOk" && e.Name == "Click")
            {
                // Only btnOk sets a result, and the base handler has already run.
                DialogResult = BW2DialogResult.OK;
            }
        }
    }
}
