/*
 * Domain objects for dunning: groups of documents to dun, dunning levels with their fees and
 * texts, run parameters, results, and DunningSettings, which gathers levels, thresholds and
 * per-company accounting overrides. Each Add method throws ArgumentException on a duplicate key
 * (level number, currency, company or language), which keeps the SingleOrDefault lookups from
 * meeting more than one match. Tax code and financial account lookups first use a company-specific
 * entry, then fall back to a default where 0 means unset, and throw when neither is available.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>
    /// An append-only group: AddLine is the only way to change it, and its contents are exposed
    /// read-only through the collection interface.
    /// </summary>
    public class DocumentsToDunGroup : IReadOnlyCollection<DocumentToDun>
    {
        private readonly List<DocumentToDun> lines = new List<DocumentToDun>();

        public int Count => lines.Count;

        public void AddLine(DocumentToDun line)
        {
            lines.Add(line);
        }

        /// <summary>
        /// The List enumerator is a struct, so the cast boxes it into the interface type.
        /// </summary>
        public IEnumerator<DocumentToDun> GetEnumerator() => (IEnumerator<DocumentToDun>)lines.GetEnumerator();


        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DocumentToDun
    {
        public long DocumentId { get; }
        public long DocumentBoid { get; }
        public string DebtorRelationGuid { get; }

        public DocumentToDun(long documentId, long documentBoids, string debtorRelationGuid)
        {
            DocumentId = documentId;
            DocumentBoid = documentBoids;
            DebtorRelationGuid = debtorRelationGuid;
        }
    }

    /// <summary>
    /// A per-company override of the financial account and tax code. DunningSettings keeps at most
    /// one of these per company.
    /// </summary>
    public class DunningAccountingInformation
    {
        public long CompanyId { get; }
        public long FinancialAccountId { get; }
        public long TaxCodeId { get; }

        public DunningAccountingInformation(
            long companyId,
            long financialAccountId,
            long taxCodeId)
        {
            CompanyId = companyId;
            FinancialAccountId = financialAccountId;
            TaxCodeId = taxCodeId;
        }
    }
    
    public class DunningLevel
    {
        /// <summary>
        /// Texts are keyed by language number, with at most one text per language.
        /// </summary>
        private readonly Dictionary<int, string> texts;
        private readonly List<CurrencyAmount> fees;

        public long Id { get; }
        public int Level { get; }
        public int DaysUntilNextDunning { get; }
        public IEnumerable<CurrencyAmount> Fees => fees;

        public DunningLevel(
            long id,
            int level,
            int daysUntilNextDunning)
        {
            // The level must be positive; this lets DunningSettings.MaxLevel use 0 to mean that no
            // level applies.
            if (level <= 0)
            {
                throw new ArgumentException(nameof(level));
            }

            Id = id;
            Level = level;
            DaysUntilNextDunning = daysUntilNextDunning;

            fees = new List<CurrencyAmount>();
            texts = new Dictionary<int, string>();
        }

        public void AddFee(CurrencyAmount fee)
        {
            // At most one fee is kept per currency, and a second fee for the same currency throws.
            if (fees.Where(x => x.CurrencyId == fee.CurrencyId).Any())
            {
                throw new ArgumentException($"Fee for currency {fee.CurrencyId} already exists");
            }

            fees.Add(fee);
        }

        public void AddText(int languageNumber, string text)
        {
            // Only language number 0 is refused; any other integer, negative ones included, is
            // accepted.
            if (languageNumber == 0)
            {
                throw new ArgumentException(nameof(languageNumber));
            }

            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentException(nameof(text));
            }

            if (texts.ContainsKey(languageNumber))
            {
                throw new ArgumentException($"Text for languagr {languageNumber} already exists");
            }

            texts.Add(languageNumber, text);
        }

        /// <summary>
        /// Returns null when no text exists for the language, with no fallback to another language.
        /// </summary>
        public string GetText(int languageNumber)
        {
            string text;

            if (texts.TryGetValue(languageNumber, out text))
            {
                return text;
            }

            return null;
        }
    }

    public class DunningParameters
    {
        public long CompanyId { get; }
        public long CompanySiteId { get; }
        public long AccountId { get; }
        public long ContactId { get; }
        public long CurrencyId { get; }
        public long PersonnelId { get; }

        /// <summary>
        /// This is evaluated on every read as the current local date, so two reads on either side
        /// of midnight return different dates.
        /// </summary>
        public DateTime DunningNoticeDate => DateTime.Today;
        
        public DunningParameters(
            long companyId,
            long companySiteId,
            long accountId,
            long currencyId,
            long personnelId,
            long contactId)
        {
            CompanyId = companyId;
            CompanySiteId = companySiteId;
            AccountId = accountId;
            CurrencyId = currencyId;
            PersonnelId = personnelId;
            ContactId = contactId;
        }
    }

    public class DunningResults
    {
        public decimal TotalFee { get;  }
        public int MaxLevel { get; }
        public int DocumentCount { get; }
        public int DocumentRequireDunningCount { get; }
        public Nortavex.ObjectModel.ItemUniqueId DunningNoticeId { get; }
        public IEnumerable<Nortavex.ObjectModel.ItemUniqueId> DunnedDocuments { get; }

        /// <summary>
        /// The empty result has a zero fee and zero counts and uses an empty sequence instead of
        /// null for DunnedDocuments.
        /// </summary>
        public DunningResults()
        {
            DunnedDocuments = Enumerable.Empty<Nortavex.ObjectModel.ItemUniqueId>();
        }

        public DunningResults(
            decimal totalFee,
            int maxLevel,
            int documentCount,
            int documentRequireDunningCount,
            Nortavex.ObjectModel.ItemUniqueId dunningNoticeId,
            IEnumerable<Nortavex.ObjectModel.ItemUniqueId> dunnedDocuments)
        {
            TotalFee = totalFee;
            MaxLevel = maxLevel;
            DocumentCount = documentCount;
            DocumentRequireDunningCount = documentRequireDunningCount;
            DunningNoticeId = dunningNoticeId;
            DunnedDocuments = dunnedDocuments;
        }
    }

    public class DunningSettings
    {
        private List<DunningLevel> levels;
        private List<CurrencyAmount> thresholds;
        private List<DunningAccountingInformation> accountingInformations;

        public long Id { get; }
        public bool NeverDun { get; }
        /// <summary>
        /// Returns 0 when dunning is switched off or no levels exist; otherwise it returns the
        /// highest level number, so levels 1 and 3 give 3 even though level 2 is missing.
        /// </summary>
        public int MaxLevel
        {
            get
            {
                if (NeverDun)
                {
                    return 0;
                }

                if (!Levels.Any())
                {
                    return 0;
                }

                return Levels.Select(x => x.Level).Max();
            }
        }
        public IEnumerable<DunningLevel> Levels => levels;
        public IEnumerable<CurrencyAmount> Thresholds => thresholds;
        /// <summary>
        /// The defaults are private and are only reached as fallbacks inside GetTaxCodeId and
        /// GetFinancialAccountId.
        /// </summary>
        private long DefaultFinancialAccountId { get; }
        private long DefaultTaxCodeId { get; }

        public DunningSettings(
            long id,
            bool neverDun,
            long financialAccountId,
            long taxCodeId)
        {
            Id = id;
            NeverDun = neverDun;

            DefaultFinancialAccountId = financialAccountId;
            DefaultTaxCodeId = taxCodeId;

            levels = new List<DunningLevel>();
            thresholds = new List<CurrencyAmount>();
            accountingInformations = new List<DunningAccountingInformation>();
        }

        /// <summary>
        /// Level numbers must be unique, which GetLevel relies on when it calls SingleOrDefault.
        /// </summary>
        public void AddLevel(DunningLevel dunningLevel)
        {
            if (levels.Where(x => x.Level == dunningLevel.Level).Any())
            {
                throw new ArgumentException($"Level {dunningLevel.Level} already exists");
            }

            levels.Add(dunningLevel);
        }

        public void AddThreshold(CurrencyAmount threshold)
        {
            if (thresholds.Where(x => x.CurrencyId == threshold.CurrencyId).Any())
            {
                throw new ArgumentException($"Threshold for currency {threshold.CurrencyId} already exists");
            }

            thresholds.Add(threshold);
        }

        /// <summary>
        /// At most one accounting entry is allowed per company, so GetCompanyAccountingInformation
        /// never finds two.
        /// </summary>
        public void AddAccountingInformation(DunningAccountingInformation accountingInformation)
        {
            if (accountingInformations.Where(x => x.CompanyId == accountingInformation.CompanyId).Any())
            {
                throw new ArgumentException($"Accounting information for company {accountingInformation.CompanyId} already exists");
            }

            accountingInformations.Add(accountingInformation);
        }

        /// <summary>
        /// Example: if company 5 has an entry with tax code 12, the result is 12; with no entry and
        /// a default of 7, the result is 7; with no entry and a default of 0, the method throws.
        /// </summary>
        public long GetTaxCodeId(long companyId)
        {
            var companyTaxCodeId = GetCompanyAccountingInformation(companyId)?.TaxCodeId;
            if (companyTaxCodeId.HasValue)
            {
                return companyTaxCodeId.Value;
            }

            if (DefaultTaxCodeId != 0)
            {
                return DefaultTaxCodeId;
            }

            throw new InvalidOperationException($"Cannot determine taxcode for company [{companyId}]");
        }

        /// <summary>
        /// Uses the same fallback order as GetTaxCodeId: the company entry first, then a nonzero
        /// default, and otherwise an exception.
        /// </summary>
        public long GetFinancialAccountId(long companyId)
        {
            var companyFinancialAccountId = GetCompanyAccountingInformation(companyId)?.FinancialAccountId;
            if (companyFinancialAccountId.HasValue)
            {
                return companyFinancialAccountId.Value;
            }

            if (DefaultFinancialAccountId != 0)
            {
                return DefaultFinancialAccountId;
            }

            throw new InvalidOperationException($"Cannot determine financial account for company [{companyId}]");
        }

        private DunningAccountingInformation GetCompanyAccountingInformation(long companyId)
        {
            return accountingInformations.Where(x => x.CompanyId == companyId).SingleOrDefault();
        }

        /// <summary>
        /// Goes through GetLevel, so an unknown level throws InvalidOperationException before any
        /// fee is looked up.
        /// </summary>
        public decimal GetFee(long currencyId, int level)
        {
            return GetLevel(level).Fees.Where(x => x.CurrencyId == currencyId).SingleOrDefault().Amount;
        }

        public decimal GetThreshold(long currencyId)
        {
            return thresholds.Where(x => x.CurrencyId == currencyId).SingleOrDefault().Amount;
        }

        /// <summary>
        /// An unknown level throws an exception naming both the level and the settings Id instead
        /// of returning null.
        /// </summary>
        public DunningLevel GetLevel(int level)
        {
            var dunningLevel = levels.Where(x => x.Level == level).SingleOrDefault();
            if (dunningLevel != null)
            {
                return dunningLevel;
            }
            throw new InvalidOperationException($"Cannot find level [{level}] for dunning [{Id}]");
        }
    }
}
