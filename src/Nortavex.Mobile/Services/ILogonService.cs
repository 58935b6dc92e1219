/*
 * Declares session sign-on and sign-off. Both logon variants take wrapped credentials and return a
 * SessionInfo, and LogonWithVersion accepts only user, password and version.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Nortavex.Mobile.Entities;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Logon/off
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface ILogonService
    {
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        SessionInfo Logon(string user, string password, string version, string deviceId, string applicationCode);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        SessionInfo LogonWithVersion(string user, string password, string version);

        /// <summary>
        /// An empty WebInvoke keeps the default Bare style, which fits an operation that has no
        /// parameters and no result.
        /// </summary>
        [WebInvoke()]
        [OperationContract]
        void LogOff();
    }
}
