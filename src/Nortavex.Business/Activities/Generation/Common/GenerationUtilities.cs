/*
 * Opens a serial letter document by guid and runs its data merge. It then marks the document
 * deactivated and clears its automation configuration before saving and closing it. The finally
 * block closes the document if an exception leaves it open.
 */
using OblaTec.BusinessSuite.Documents;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;


namespace Nortavex.Business.Activities.Generation.Common
{
    class GenerationUtilities
    {
        public void PerfromSerialLetter(string guid)
        {
            DocumentBase serialLetter = null;
            {
                try
                {
                    serialLetter = (DocumentBase)Portal.CurrentInstance.OpenItem(guid, BusinessItem.OpenStyle.Normal);
                    serialLetter.m_CheckOutWithoutOpen = true;
                    serialLetter.CheckOut();
                    serialLetter.MergeSerialLetterData();
                    serialLetter.CheckIn();

                    // These values are set after CheckIn, so the status change and the cleared
                    // configuration are written by SaveAndClose rather than as part of the merge
                    // check-in.
                    serialLetter.Properties["Document_SerialLetter_Status_Dimension_ID"].Value = DocumentBase.SerialLetterStatus.ID.Deactivated;
                    serialLetter.Properties["Document_WordAutomationConfigurationXML"].Value = "";

                    serialLetter.SaveAndClose();
                }
                finally
                {
                    if (serialLetter != null && !serialLetter.IsClosed)
                    {
                        serialLetter.Close();
                    }
                }
            }
        }
    }

}
