/*
 * Declares one parameterless web operation that returns the country list as a bare TitleList.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Nortavex.Mobile.Entities;

namespace Nortavex.Mobile.Services
{
	[ServiceContract(Namespace="")]
	public interface ICountryService
	{
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		TitleList GetCountryList();
	}
}
