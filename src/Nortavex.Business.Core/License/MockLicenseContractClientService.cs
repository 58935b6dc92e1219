/*
 * Implements the license contract client interface with fixed in-process data and no network
 * calls. Logon always yields one constant token, and contract requests and revocations complete
 * without effect. Requester info, the active contract and the package catalogue are hard-coded, so
 * results never depend on the token. Package versions come from a portal query for the highest
 * Item_ID in tbw2Items, so both package methods need a working portal connection. The Async
 * methods wrap their fixed results in Task.Run.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Threading.Tasks;

namespace Nortavex.Business.License
{
	public class MockLicenseContractClientService : ILicenseContractClientService
	{
		private const string Token = "token";

		private OblaTec.BW2Browser.Portal portal;

		public MockLicenseContractClientService(OblaTec.BW2Browser.Portal portal)
		{
			this.portal = portal;
		}

		/// <summary>
		/// Credentials are ignored; every logon succeeds with the same token.
		/// </summary>
		public string Logon(string username, SecureString password)
		{
			return Token;
		}

		public async Task<string> LogonAsync(string username, SecureString password)
		{
			return await Task.Run(() =>
			{
				return Logon(username, password);
			});
		}

		/// <summary>
		/// Accepts any contract and completes without keeping it.
		/// </summary>
		public async Task CreateLicenseRequestAsync(string token, LicenseContractData contract)
		{
			await Task.Run(() =>
			{
				return;
			});
		}

		/// <summary>
		/// The price depends only on packageId and quantity: below 3 it is max(100 + id, 1) / 2,
		/// otherwise max(89 + id, 1) / 2. For id -1, quantity 2 gives 99 / 2 = 49.5 and quantity 3
		/// gives 88 / 2 = 44. The floor of 1 keeps very negative ids positive, so id -200 gives
		/// 0.5.
		/// </summary>
		public decimal GetLicensePackagePrice(string token, long packageId, long quantity)
		{
			if (quantity < 3)
			{
				return (Math.Max(100m + packageId, 1m)) / 2;
			}
			else
			{
				return (Math.Max(90m + packageId - 1, 1m)) / 2;
			}
		}

		public async Task<IEnumerable<LicensePackageData>> GetLicensePackagesAsync(string token)
		{
			return await Task.Run(() =>
			{
				var items = new List<LicensePackageData>();

				// Every package in this result gets this same version, the largest Item_ID.
				var maxRevision = Convert.ToInt64(portal.GetSQLValue("SELECT MAX(Item_ID) FROM tbw2Items"));
				// The catalogue uses ids -1 to -5, the same negative ids used by the contract
				// lines and by the id-based overload.
				var test1 = new LicensePackageData()
				{
					Id = -1,
					Code = "LIPR-BA",
					Name = "Package One",
					PictureName = "",
					Order = 1,
					Version = maxRevision,
					Modules = new List<int>() { 1, 2, 3 },
					Quantities = new List<LicensePackageQuantityData>()
				};
				var test2 = new LicensePackageData()
				{
					Id = -2,
					Code = "LIPR-CRMMC-W",
					Name = "Package Two",
					PictureName = "",
					Order = 2,
					Version = maxRevision,
					Modules = new List<int>() { 1, 3, 4, 5, 6 },
					Quantities = new List<LicensePackageQuantityData>()
				};

				var test3 = new LicensePackageData()
				{
					Id = -3,
					Code = "LIPR-CRMMS-W",
					Name = "Package Three",
					PictureName = "",
					Order = 3,
					Version = maxRevision,
					Modules = new List<int>() { 3, 7, 8 },
					Quantities = new List<LicensePackageQuantityData>()
				};

				// Quota packages have no modules. Quantities are in megabytes: 50 × 1024 = 51200
				// for the archive and 10 × 1024 = 10240 for the database, with Order values 2 and
				// 1.
				var test4 = new LicensePackageData()
				{
					Id = -4,
					Code = "LIPR-LOG-W",
					Name = "10Gb database quota + 50Gb archive quota",
					PictureName = "",
					Order = 4,
					Version = maxRevision,
					Modules = new List<int>() { },
					Quantities = new List<LicensePackageQuantityData>()
					{
						new LicensePackageQuantityData(LicensePackageQuantityType.ArchiveQuotaMb, 50 * 1024, 2),
						new LicensePackageQuantityData(LicensePackageQuantityType.DatabaseQuotaMb, 10 * 1024, 1)
					}
				};

				var test5 = new LicensePackageData()
				{
					Id = -5,
					Code = "LIPR-FIN-W",
					Name = "50Gb archive quota",
					PictureName = "",
					Order = 5,
					Version = maxRevision,
					Modules = new List<int>() { },
					Quantities = new List<LicensePackageQuantityData>()
					{
						new LicensePackageQuantityData(LicensePackageQuantityType.ArchiveQuotaMb, 50 * 1024, 2)
					}
				};

				items.Add(test1);
				items.Add(test2);
				items.Add(test3);
				items.Add(test4);
				items.Add(test5);

				return items;
			});
		}

		/// <summary>
		/// The requester's currency differs from the active contract's CHF, while both use Silver
		/// support.
		/// </summary>
		public async Task<LicenseRequesterData> GetRequesterInfoAsync(string token)
		{
			return await Task.Run(() =>
			{
				return new LicenseRequesterData()
				{
					Requester = "Requster Smith",
					Version = "4.11.0.test_beta2.100500",
					LicenseType = "On site",
					CurrencyCode = "MNT",
					SupportType = LicenseContractSupportType.Silver,
					SalesContractNumber = 1337
				};
			});
		}

		public async Task<bool> RevokeLicenseContractRequestAsync(string token)
		{
			return await Task.Run(() =>
			{
				return true;
			});
		}

		/// <summary>
		/// Each line's amount equals quantity × price, for example 2 × 20 = 40 and 2 × 3 = 6. Line
		/// -6 has no package in the parameterless catalogue but is returned by the id-based
		/// overload, and -3 is in the catalogue but not in the contract. The date is ten days after
		/// today, so it moves with the run date.
		/// </summary>
		public async Task<LicenseContractData> GetActiveLicenseContractAsync(string token)
		{
			return await Task.Run(() =>
			{
				var lines = new List<LicenseContractLineData>();
				var line1 = new LicenseContractLineData(-1, 1, 10, 10);
				var line2 = new LicenseContractLineData(-2, 2, 20, 40);
				var line3 = new LicenseContractLineData(-4, 1, 100, 100);
				var line4 = new LicenseContractLineData(-5, 1, 32, 32);
				var line5 = new LicenseContractLineData(-6, 2, 3, 6);
				lines.Add(line1);
				lines.Add(line2);
				lines.Add(line3);
				lines.Add(line4);
				lines.Add(line5);

				return new LicenseContractData(DateTime.Today.AddDays(10), "CHF", lines,
					LicenseContractSupportType.Silver);
			});
		}

		/// <summary>
		/// Returns packages for the requested ids in input order; unknown ids, including -3, are
		/// skipped, and a repeated id yields a repeated package. The version is read from the
		/// portal once per call.
		/// </summary>
		public async Task<IEnumerable<LicensePackageData>> GetLicensePackagesAsync(string token, IEnumerable<Int64> nortavexIds)
		{
			return await Task.Run(() =>
			{
				var maxRevision = Convert.ToInt64(portal.GetSQLValue("SELECT MAX(Item_ID) FROM tbw2Items"));
				var items = new List<LicensePackageData>();

				foreach (var id in nortavexIds)
				{
					if (id == -1)
					{
						items.Add(new LicensePackageData()
						{
							Id = -1,
							Code = "LIPR-BA",
							Name = "Package One",
							PictureName = "",
							Order = 1,
							Version = maxRevision,
							Modules = new List<int>() { 1, 2, 3 },
							Quantities = new List<LicensePackageQuantityData>()
						});
					}

					if (id == -2)
					{
						items.Add(new LicensePackageData()
						{
							Id = -2,
							Code = "LIPR-CRMMC-W",
							Name = "Package Two",
							PictureName = "",
							Order = 2,
							Version = maxRevision,
							Modules = new List<int>() { 1, 3, 4, 5, 6 },
							Quantities = new List<LicensePackageQuantityData>()
						});
					}

					if (id == -4)
					{
						items.Add(new LicensePackageData()
						{
							Id = -4,
							Code = "LIPR-LOG-W",
							Name = "10Gb database quota + 50Gb archive quota",
							PictureName = "",
							Order = 4,
							Version = maxRevision,
							Modules = new List<int>() { },
							Quantities = new List<LicensePackageQuantityData>()
							{
								new LicensePackageQuantityData(LicensePackageQuantityType.ArchiveQuotaMb, 50 * 1024, 2),
								new LicensePackageQuantityData(LicensePackageQuantityType.DatabaseQuotaMb, 10 * 1024, 1)
							}
						});
					}

					if (id == -5)
					{
						items.Add(new LicensePackageData()
						{
							Id = -5,
							Code = "LIPR-FIN-W",
							Name = "50Gb archive quota",
							PictureName = "",
							Order = 5,
							Version = maxRevision,
							Modules = new List<int>() { },
							Quantities = new List<LicensePackageQuantityData>()
							{
								new LicensePackageQuantityData(LicensePackageQuantityType.ArchiveQuotaMb, 50 * 1024, 2)
							}
						});
					}

					if (id == -6)
					{
						items.Add(new LicensePackageData()
						{
							Id = -6,
							Code = "TEST",
							Name = "TEST",
							PictureName = "",
							Order = 6,
							Version = maxRevision,
							Modules = new List<int>(1),
							Quantities = new List<LicensePackageQuantityData>()
						});
					}
				}
				return items;
			});
		}

		public async Task<LicenseRequestStatus> GetLicenseRequestStatusAsync(string token)
		{
			return await Task.Run(() =>
			{
				// Returns the same status for every token.
				return LicenseRequestStatus.None;
			});
		}
	}
}
