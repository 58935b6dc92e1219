/*
 * Client side of a remote license contract service reached over WCF with an HTTPS basic binding.
 * Logon returns a token string from the service, and every other operation takes a token that it
 * forwards with its request. Each call builds a new LicenseContractServiceCaller, which opens a
 * new channel factory and channel and runs one service operation. The caller maps WCF failures to
 * application exceptions and closes both the channel and the factory. Service wire types are
 * mapped into the local data classes here, and mapped back when a contract is created.
 * LicenseContractData.CompareTo reports whether two contracts agree in currency, support type and
 * nonzero lines.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.ServiceModel;
using System.Threading.Tasks;
using Nortavex.WS.Entities.Licenses;
using Nortavex.WS.Services;
using Nortavex.Diagnostics.Extensions;
using NortavexDiag = Nortavex.Diagnostics;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.License
{
	public class MobileApplicationRegistration
	{
		public long UserId { get; set; }
		public string ApplicationCode { get; set; }
	}

	public class MobileClientFamily
	{
		/// <summary>
		/// Holds the array passed to the constructor by reference; AllModuleNumbers exposes that
		/// same array, and ContainsModuleNumber scans it linearly.
		/// </summary>
		private readonly int[] ModuleNumbers;

		public string Name { get; private set; }

		public MobileClientFamily(string name, int[] moduleNumbers)
		{
			Name = name;
			ModuleNumbers = moduleNumbers;
		}

		public bool ContainsModuleNumber(int moduleNumber)
		{
			return ModuleNumbers.Contains(moduleNumber);
		}

		public IEnumerable<int> AllModuleNumbers { get { return ModuleNumbers; } }

		public override string ToString()
		{
			return "Family [" + Name + "] (" + string.Join(",", ModuleNumbers) + ")";
		}
	}

	/// <summary>
	/// Equality, and so the hash code, uses only PackageId and Quantity, so two lines for the same
	/// package and quantity but with different Price or Amount count as equal.
	/// </summary>
	public class LicenseContractLineData
	{
		public Int64 PackageId { get; private set; }
		public int Quantity { get; private set; }

		public decimal Price { get; private set; }

		public decimal Amount { get; private set; }

		public LicenseContractLineData(Int64 packageId, int quantity, decimal price, decimal amount)
		{
			this.PackageId = packageId;
			this.Quantity = quantity;
			this.Price = price;
			this.Amount = amount;
		}

		public override bool Equals(object obj)
		{
			LicenseContractLineData valueObj = obj as LicenseContractLineData;
			return valueObj != null && PackageId == valueObj.PackageId && Quantity == valueObj.Quantity;
		}

		public override int GetHashCode()
		{
			// Combines the same two fields that Equals compares, so equal lines always hash alike.
			var hashCode = 1078087006;
			hashCode = hashCode * -1521134295 + PackageId.GetHashCode();
			hashCode = hashCode * -1521134295 + Quantity.GetHashCode();
			return hashCode;
		}
	}

	public class LicenseContractData : IComparable
	{
		public DateTime DateFrom { get; private set; }
		public string CurrencyCode { get; private set; }

		public IEnumerable<LicenseContractLineData> Lines { get; private set; }

		public LicenseContractSupportType SupportType { get; private set; }

		public LicenseContractData(DateTime dateFrom, string currencyCode,
			IEnumerable<LicenseContractLineData> lines, LicenseContractSupportType supportType)
		{
			// A null line set is rejected here, so HasEqualLine and CompareTo can enumerate Lines
			// without null checks; note the exception type is ArgumentException.
			if (lines == null)
			{
				throw new ArgumentException("lines");
			}
			DateFrom = dateFrom;
			CurrencyCode = currencyCode;
			Lines = lines;
			SupportType = supportType;
		}

		/// <summary>
		/// A source line with quantity zero counts as matched. Otherwise it takes the first target
		/// with the same PackageId and compares package and quantity; with no such target
		/// FirstOrDefault yields null, and Equals then returns false.
		/// </summary>
		public bool HasEqualLine(LicenseContractLineData source, IEnumerable<LicenseContractLineData> targets)
		{
			if (source.Quantity == 0)
			{
				return true;
			}

			var currentEqualLine = targets.Where(x => x.PackageId == source.PackageId).FirstOrDefault();
			return source.Equals(currentEqualLine);
		}

		/// <summary>
		/// Only tests for a match: it returns 0 when currency, support type and lines agree and 1
		/// otherwise, never -1, so it defines no sort order and ignores DateFrom. Lines are matched
		/// in both directions, skipping zero quantities. Example: this {P1×2, P2×0} against {P1×2}
		/// gives 0, while against {P1×3} it gives 1.
		/// </summary>
		public int CompareTo(object obj)
		{
			LicenseContractData valueObj = obj as LicenseContractData;
			if (valueObj == null || CurrencyCode != valueObj.CurrencyCode || SupportType != valueObj.SupportType)
			{
				return 1;
			}

			if (!(Lines.All(x => HasEqualLine(x, valueObj.Lines))
				&& valueObj.Lines.All(x => HasEqualLine(x, Lines))))
			{
				return 1;
			}

			return 0;
		}
	}

	/// <summary>
	/// Wraps one service operation in a short-lived channel; T is that operation's result type.
	/// </summary>
	class LicenseContractServiceCaller<T>
	{
		/// <summary>
		/// Read once, when the caller instance is created.
		/// </summary>
		private readonly string url = Constants.Security.Registry.LicenseRequestUrl.Value;

		/// <summary>
		/// Static inside a generic class, so each closed type T gets its own TraceSource instance,
		/// all sharing one source name.
		/// </summary>
		private static readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Business.Licensing");
		
		/// <summary>
		/// Runs the blocking Call on a thread-pool thread; any exception from Call surfaces when
		/// the task is awaited.
		/// </summary>
		public async Task<T> CallAsync(Func<ILicenseContractService, T> func)
		{
			return await Task.Run(() =>
			{
				return Call(func);
			});
		}

		/// <summary>
		/// No channel or factory is reused between operations. On failure the exception is logged,
		/// and known WCF types are replaced by application exceptions; other exceptions are
		/// rethrown unchanged.
		/// </summary>
		public T Call(Func<ILicenseContractService, T> func)
		{
			ChannelFactory<ILicenseContractService> channelFactory = GetChannelFactory(url);
			ILicenseContractService client = null;
			try
			{
				client = channelFactory.CreateChannel();

				return func(client);
			}
			catch (Exception ex)
			{
				// Throws its own exception for the types it recognises; when it returns, the
				// original exception is rethrown with its stack trace kept.
				ProcessException(ex);
				throw;
			}
			finally
			{
				// Runs after both success and failure. Errors here are swallowed, including the
				// one raised when client is still null because CreateChannel threw.
				try
				{
					((IClientChannel)client).Close();
					((IClientChannel)client).Dispose();
				}
				catch
				{
				}
				// The factory is closed after the channel; its errors are also ignored, so they
				// never replace the result or the original exception.
				if (channelFactory != null)
				{
					try
					{
						channelFactory.Close();
					}
					catch
					{
					}
				}
			}
		}

		/// <summary>
		/// Logs every failure, then maps by type. Message-security failures become
		/// AuthenticationException, faults become a localizable error carrying the fault message,
		/// and other communication errors become a generic connection error. FaultException derives
		/// from CommunicationException, so its check must stay before the CommunicationException
		/// check.
		/// </summary>
		private void ProcessException(Exception ex)
		{
			ts.Error<Exception>(ex, "LicenseContractService call failed");

			if (ex is System.ServiceModel.Security.MessageSecurityException)
			{
				throw new Nortavex.Business.License.AuthenticationException();
			}
			if (ex is System.ServiceModel.FaultException)
			{
				var convertException = new LocalizableException("LicenseServiceRequestFailed",
					"Operation failed: [{reason}]");
				convertException.LocalizableMessage.SetString("reason", ex.Message);
				throw convertException;
			}
			if (ex is CommunicationException)
			{
				throw new LocalizableException("ConnectionFailed", "Connection failed");
			}
		}

		private ChannelFactory<ILicenseContractService> GetChannelFactory(string url)
		{
			EndpointAddress address = new EndpointAddress(url);
			// Transport mode means HTTPS, so the configured address must use the https scheme; no
			// client credential is sent at the transport level.
			BasicHttpBinding basicHttpBinding = new BasicHttpBinding(BasicHttpSecurityMode.Transport);
			basicHttpBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.None;
			return new ChannelFactory<ILicenseContractService>(basicHttpBinding, address);
		}
	}

	public class AuthenticationException : Exception
	{
		public AuthenticationException() : base() { }
	}

	public class LicensePackageData
	{
		public Int64 Id;
		public string Code;
		public string Name;
		public string PictureName;
		public double Order;

		public Int64 Version;

		public IEnumerable<int> Modules;

		public IEnumerable<LicensePackageQuantityData> Quantities;
	}

	public class LicensePackageQuantityData
	{
		public LicensePackageQuantityType Type { get; private set; }
		public int Quantity { get; private set; }
		public double Order { get; private set; }

		public LicensePackageQuantityData(LicensePackageQuantityType type, int quantity, double Order)
		{
			this.Type = type;
			this.Quantity = quantity;
			this.Order = Order;
		}
	}

	public class LicenseRequesterData
	{
		public string Requester;
		public string Version;
		public string LicenseType;
		public string CurrencyCode;
		public LicenseContractSupportType SupportType;
		public Int32 SalesContractNumber;
	}

	public class LicenseContractClientService : ILicenseContractClientService
	{
		/// <summary>
		/// Its GUID is sent along with the logon credentials.
		/// </summary>
		private OblaTec.BW2Browser.Portal portal;

		public LicenseContractClientService(OblaTec.BW2Browser.Portal portal)
		{
			this.portal = portal;
		}

		/// <summary>
		/// Sends the username, the password copied out of the SecureString and the portal GUID; the
		/// returned string is the token the other methods take.
		/// </summary>
		public async Task<string> LogonAsync(string username, SecureString password)
		{
			var caller = new LicenseContractServiceCaller<string>();
			return await caller.CallAsync(client =>
				client.CustomerLogon(new LicenseContractServiceCredentials()
				{
					username = username,
					password = SecureStringToString(password),
					portalGuid = portal.GUID
				}));
		}

		public string Logon(string username, SecureString password)
		{
			var caller = new LicenseContractServiceCaller<string>();
			return caller.Call(client =>
				client.CustomerLogon(new LicenseContractServiceCredentials()
				{
					username = username,
					password = SecureStringToString(password),
					portalGuid = portal.GUID
				}));
		}

		/// <summary>
		/// A result id of 0 is treated as a rejected request; the exception it throws passes
		/// through the caller's catch, where it is logged. The lambda returns null only because the
		/// caller needs a result type.
		/// </summary>
		public async Task CreateLicenseRequestAsync(string token, LicenseContractData contract)
		{
			var caller = new LicenseContractServiceCaller<object>();
			await caller.CallAsync(client =>
			{
				var requestResult = client.CreateLicenseContract(ConvertLicenseContract(contract), token);
				if (requestResult.id == 0)
				{
					throw new LocalizableException("LicenseRequesFailed", "Failed to process license request");
				}
				return null;
			});
		}

		/// <summary>
		/// Unlike the Async methods, this blocks the calling thread for the whole service round
		/// trip.
		/// </summary>
		public decimal GetLicensePackagePrice(string token, long packageId, long quantity)
		{
			var caller = new LicenseContractServiceCaller<decimal>();
			return caller.Call(client => client.GetPackagePrice(packageId, quantity, token));
		}

		public async Task<IEnumerable<LicensePackageData>> GetLicensePackagesAsync(string token)
		{
			var caller = new LicenseContractServiceCaller<IEnumerable<LicensePackageData>>();
			return await caller
				.CallAsync(client => ConvertLicensePackageList(client.GetActualLicensePackages(token)));
		}

		public async Task<LicenseRequesterData> GetRequesterInfoAsync(string token)
		{
			var caller = new LicenseContractServiceCaller<LicenseRequesterData>();
			return await caller.CallAsync(client => ConvertLicenseRequesterInfo(client.GetLicenseRequesterInfo(token)));
		}

		public async Task<LicenseContractData> GetActiveLicenseContractAsync(string token)
		{
			var caller = new LicenseContractServiceCaller<LicenseContractData>();
			return await caller.CallAsync(client => ConvertLicenseContractData(client.GetActiveLicenseContract(token)));
		}

		public async Task<bool> RevokeLicenseContractRequestAsync(string token)
		{
			var caller = new LicenseContractServiceCaller<bool>();
			return await caller.CallAsync(client => client.RevokeLicenseContractRequest(token));
		}

		public async Task<IEnumerable<LicensePackageData>> GetLicensePackagesAsync(string token, IEnumerable<Int64> nortavexIds)
		{
			var caller = new LicenseContractServiceCaller<IEnumerable<LicensePackageData>>();
			return await caller
				.CallAsync(client => ConvertLicensePackageList(client.GetLicensePackages(nortavexIds, token)));
		}

		public async Task<LicenseRequestStatus> GetLicenseRequestStatusAsync(string token)
		{
			var caller = new LicenseContractServiceCaller<LicenseRequestStatus>();
			return await caller.CallAsync(client => client.GetLicenseRequestStatus(token));
		}

		/// <summary>
		/// Copies the secret into an unmanaged Unicode buffer and builds a managed string from it.
		/// The finally block zeroes and frees the buffer even when conversion fails, but the
		/// returned string stays in managed memory.
		/// </summary>
		private string SecureStringToString(SecureString value)
		{
			IntPtr valuePtr = IntPtr.Zero;
			try
			{
				valuePtr = System.Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(value);
				return System.Runtime.InteropServices.Marshal.PtrToStringUni(valuePtr);
			}
			finally
			{
				System.Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(valuePtr);
			}
		}

		private LicenseContract ConvertLicenseContract(LicenseContractData data)
		{
			LicenseContract converted = new LicenseContract()
			{
				currencyCode = data.CurrencyCode,
				datefrom = data.DateFrom,
				lines = new List<LicenseContractLine>(),
				supportType = data.SupportType
			};

			foreach (var item in data.Lines)
			{
				converted.lines.Add(ConvertLicenseContractLine(item));
			}

			return converted;
		}

		private LicenseContractLine ConvertLicenseContractLine(LicenseContractLineData data)
		{
			return new LicenseContractLine()
			{
				amount = data.Amount,
				packageId = data.PackageId,
				price = data.Price,
				quantity = data.Quantity
			};
		}

		/// <summary>
		/// Builds a complete list at once, so the service result is fully read while the caller's
		/// channel is still open.
		/// </summary>
		private IEnumerable<LicensePackageData> ConvertLicensePackageList(LicensePackagesList packageList)
		{
			var convertedPackages = new List<LicensePackageData>();
			foreach (LicensePackage item in packageList)
			{
				convertedPackages.Add(ConvertLicensePackage(item));
			}
			return convertedPackages;
		}

		private LicensePackageData ConvertLicensePackage(LicensePackage package)
		{
			return new LicensePackageData()
			{
				Id = package.id,
				Code = package.code,
				Name = package.name,
				PictureName = package.picturename,
				Order = package.order,
				Version = package.version,
				Modules = package.modules,
				Quantities = ConvertLicensePackageQuantity(package.quantities)
			};
		}

		/// <summary>
		/// Select is deferred, so the result is rebuilt each time Quantities is enumerated and
		/// keeps a reference to the service's collection; Modules likewise references the service's
		/// own collection.
		/// </summary>
		private IEnumerable<LicensePackageQuantityData> ConvertLicensePackageQuantity(IEnumerable<LicensePackageQuantity> data)
		{
			return data.Select(x => new LicensePackageQuantityData(x.type, x.quantity, x.order));
		}

		private LicenseRequesterData ConvertLicenseRequesterInfo(LicenseRequesterInfo info)
		{
			return new LicenseRequesterData()
			{
				CurrencyCode = info.currency,
				LicenseType = info.licensetype,
				Requester = info.requester,
				Version = info.version,
				SupportType = info.supportType,
				SalesContractNumber = info.contractNumber
			};
		}

		/// <summary>
		/// Returns null when the service returns no contract, so GetActiveLicenseContractAsync can
		/// complete with null; the lines are copied into a new list.
		/// </summary>
		private LicenseContractData ConvertLicenseContractData(LicenseContract data)
		{
			if (data == null)
			{
				return null;
			}

			var convertedLineData = new List<LicenseContractLineData>();
			foreach (var line in data.lines)
			{
				convertedLineData.Add(ConvertLicenseContractLineData(line));
			}
			
			return new LicenseContractData(data.datefrom, data.currencyCode, convertedLineData, data.supportType);
		}

		private LicenseContractLineData ConvertLicenseContractLineData(LicenseContractLine data)
		{
			return new LicenseContractLineData(data.packageId, data.quantity, data.price, data.amount);
		}
	}
}
