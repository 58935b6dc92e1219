// Stand-in for the Subsembly EBICS client library (no registry serves it). The real transport
// posts the request to the bank's URL; no bank can be had here, so this transport hands the
// request to a folder-based bank (Client/EbicsFolderBank) whose folder a setting names: the
// environment variable SUBSEMBLY_EBICS_BANK_FOLDER or the app setting Subsembly.EBICS.BankFolder.
// The contact's URL is only written to the trace.
using System;
using System.Text;
using System.Xml;
using Subsembly.EBICS.Client;

namespace Subsembly.EBICS
{
    public interface IEbicsTransport
    {
        XmlDocument SendRequest(EbicsTrace aTrace, XmlDocument xmlRequest, string sUrl);
    }

    public class EbicsTransport : IEbicsTransport
    {
        public XmlDocument SendRequest(EbicsTrace aTrace, XmlDocument xmlRequest, string sUrl)
        {
            var sFolder = EbicsFolderBank.GetConfiguredFolder();
            if (string.IsNullOrEmpty(sFolder))
                throw new InvalidOperationException(
                    $"No EBICS bank folder: set {EbicsFolderBank.FolderVariable} or the app setting {EbicsFolderBank.FolderAppSetting}.");

            aTrace?.Write($"Request to {sUrl} (bank folder {sFolder}):");
            aTrace?.Write(xmlRequest.OuterXml);
            var xmlResponse = new EbicsFolderBank(sFolder).Process(xmlRequest);
            aTrace?.Write("Response:");
            aTrace?.Write(xmlResponse.OuterXml);
            return xmlResponse;
        }
    }

    /// <summary>Collects the text of one EBICS transaction.</summary>
    public class EbicsTrace
    {
        private readonly StringBuilder m_sb = new StringBuilder();

        public void Write(string sText)
        {
            m_sb.AppendLine(sText);
        }

        public override string ToString()
        {
            return m_sb.ToString();
        }
    }
}
