/*
 * Builds an ISO 20022 customer credit transfer initiation XML message from a PaymentInfo and its
 * items. GenerateXmlData validates the input and GetDocument fills the group header.
 * GetPaymentInstructionInformationItems then splits the items into payment information blocks, and
 * GetCreditTransferTransactionInformation emits one transaction per item, drawing on the Get*
 * helpers for charge bearer, payment type, creditor account, agent and remittance data. The debit
 * advice type given to the constructor decides whether items are batched and which proprietary
 * account type code is written. Both generators are lazy iterators, forced with ToArray inside
 * GetDocument before serialization.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.xsd;
using Document = Nortavex.Common.Payments.CustomerCreditTransferInitiation.xsd.Document;
using File = System.IO.File;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// Holds no per-call state, so one instance can generate several messages. The three injected
    /// fields are fixed at construction: the debit advice type, the data provider that supplies
    /// creation time, version and currency decimal places, and the validator that must accept a
    /// payment before any XML is built.
    /// </summary>
    public class PaymentGenerator : IPaymentGenerator
    {
        /// <summary>
        /// Static, so every generator instance traces to the same source.
        /// </summary>
        private static TraceSource traceSource = new TraceSource("Business.Financials.Payments.ISO20022");

        private readonly IPaymentGenerationDataProvider dataProvider;
        private readonly IPaymentValidator paymentValidator;
        private readonly DebitAdviceType debitAdviceType;

        /// <summary>
        /// Maps each debit advice type to whether items are batched and to the code written as the
        /// debtor account's proprietary type. Any DebitAdviceType value missing here makes IsBatch
        /// and the grouping lookups throw KeyNotFoundException.
        /// </summary>
        private static readonly IDictionary<DebitAdviceType, (bool IsBatch, string PaymentInformationType)> debitAdviceTypes =
            new Dictionary<DebitAdviceType, (bool, string)>
            {
                { DebitAdviceType.SingleNoAdvice, (false, "NOA") },
                { DebitAdviceType.SingleAdvice, (false, "SIA") },
                { DebitAdviceType.CollectiveNoAdvice, (true, "NOA") },
                { DebitAdviceType.CollectiveAdviceNoDetails, (true, "CND") },
                { DebitAdviceType.CollectiveAdviceDetails, (true, "CWD") }
            };

        public PaymentGenerator(
            DebitAdviceType debitAdviceType,
            IPaymentGenerationDataProvider dataProvider,
            IPaymentValidator paymentValidator)
        {
            this.debitAdviceType = debitAdviceType;
            this.dataProvider = dataProvider;
            this.paymentValidator = paymentValidator;
        }

        /// <summary>
        /// Looked up on each access rather than cached; the result cannot change because
        /// debitAdviceType is readonly.
        /// </summary>
        private bool IsBatch => debitAdviceTypes[debitAdviceType].IsBatch;

        public string GenerateXmlData(PaymentInfo payment)
        {
            if (payment == null)
            {
                throw new ArgumentNullException(nameof(payment));
            }

            // ToList runs the validator once and keeps the results, so Count and the
            // AggregateException see the same error list.
            var errors = paymentValidator.Validate(payment).ToList();
            if (errors.Count > 0)
            {
                throw new AggregateException(errors);
            }

            traceSource.TraceEvent(TraceEventType.Verbose, 0, "GenerateXml started for message {0}", payment.MessageUniqueId);
            // The whole object graph is built before serialization starts, so a failure in any
            // Get* helper surfaces here and no partial XML is produced.
            var document = GetDocument(payment);
            traceSource.TraceEvent(TraceEventType.Verbose, 0, "XmlDocument serialization started");

            using (var documentStream = new MemoryStream())
            {
                // OmitXmlDeclaration suppresses the writer's own declaration, because the fixed
                // declaration line is written by hand onto the stream just before the XmlWriter is
                // attached.
                var writerSettings = new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true, Encoding = new UTF8Encoding(false) };
                using (var streamWriter = new StreamWriter(documentStream))
                {
                    streamWriter.WriteLine("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
                    using (var xmlWriter = XmlWriter.Create(streamWriter, writerSettings))
                    {
                        var serializer = new XmlSerializer(typeof(Document));
                        serializer.Serialize(xmlWriter, document);

                        // The buffer is read and decoded as UTF-8 while the writers are still
                        // open, and the returned string carries the hand-written declaration
                        // followed by the indented document.
                        return Encoding.UTF8.GetString(documentStream.ToArray());
                    }
                }
            }
        }

        /// <summary>
        /// Fills the group header, initiating party and payment information blocks. Requires at
        /// least one item, because the currency code for the control sum format is taken from
        /// payment.Items.First(), which throws on an empty list.
        /// </summary>
        private Document GetDocument(PaymentInfo payment)
        {
            traceSource.TraceEvent(TraceEventType.Verbose, 0, "XmlDocument generation started");
            var document = new Document
            {
                CstmrCdtTrfInitn = new CustomerCreditTransferInitiationV09
                {
                    GrpHdr = new GroupHeader85
                    {
                        MsgId = payment.MessageUniqueId.DoSwiftConversion().Left(35),
                        CreDtTm = dataProvider.GetCreated()
                    }
                }
            };

            // The transaction count comes from payment.Count, not from the number of items. The
            // sum covers all items but is formatted with the first item's currency decimals. For
            // example, amounts 100 and 20.5 with 2 decimals give CtrlSum "120.50".
            var totals = new
            {
                Count = payment.Count,
                Sum = payment.Items.Sum(i => i.Amount),
                CurrencyCode = payment.Items.First().CurrencyCode
            };
            traceSource.TraceEvent(
                TraceEventType.Verbose,
                0,
                "XmlDocument will contain {0} payments with total sum of {1:f2}",
                totals.Count,
                totals.Sum);

            document.CstmrCdtTrfInitn.GrpHdr.NbOfTxs = totals.Count.ToString();
            // InvariantCulture keeps the decimal separator a dot whatever the thread culture is.
            document.CstmrCdtTrfInitn.GrpHdr.CtrlSum = totals.Sum.ToString(GetAmountFormat(totals.CurrencyCode), CultureInfo.InvariantCulture);
            // Without this flag the serializer would leave CtrlSum out of the header even though
            // it is set.
            document.CstmrCdtTrfInitn.GrpHdr.CtrlSumSpecified = true;

            document.CstmrCdtTrfInitn.GrpHdr.InitgPty = new PartyIdentification135
            {
                Nm = payment.SenderName.DoSwitzerlandConversion(),
                CtctDtls = new Contact4
                {
                    Othr = new[]
                    {
                        new OtherContact1 {ChanlTp = "NAME", Id = "Nortavex Payment Generator"},
                        new OtherContact1 {ChanlTp = "PRVD", Id = "Nortavex AG"},
                        new OtherContact1 {ChanlTp = "VRSN", Id = dataProvider.GetVersion().ToString().DoSwitzerlandConversion()},
                        new OtherContact1 {ChanlTp = "SPSV", Id = "2.1.1"}
                    }
                }
            };

            // ToArray forces the lazy iterator here, so every grouping and transaction is built
            // before the document is returned.
            document.CstmrCdtTrfInitn.PmtInf = GetPaymentInstructionInformationItems(payment).ToArray();
            traceSource.TraceEvent(TraceEventType.Verbose, 0, "ISO20022 payment generation finished");
            return document;
        }

        /// <summary>
        /// Builds a custom numeric format string with one zero per decimal place. For example, 2
        /// gives "0.00", so 5 formats as "5.00", and 0 or any negative count gives "0", which
        /// rounds to a whole number. The provider is queried on every call, with no caching.
        /// </summary>
        private string GetAmountFormat(string currencyCode)
        {
            var decimalPlaces = dataProvider.GetCurrencyDecimalPlaces(currencyCode);
            var numberStringBuilder = new StringBuilder("0");
            if (decimalPlaces <= 0)
            {
                return numberStringBuilder.ToString();
            }

            numberStringBuilder.Append(".");
            for (var i = 0; i < decimalPlaces; i++)
            {
                numberStringBuilder.Append("0");
            }

            return numberStringBuilder.ToString();
        }

        /// <summary>
        /// 1) 1 transaction of any payment type.
        /// 2) A batch (collection of transactions of one payment type) will have the same PaymentInformation.
        /// 3) Batches are grouped by date and each date has separate PaymentInformation.
        /// </summary>
        private IEnumerable<PaymentInstruction30> GetPaymentInstructionInformationItems(PaymentInfo payment)
        {
            // In batch mode the key joins processing date, salary flag, debtor last name and
            // debtor IBAN with "-". Two items sharing all four land in one block, while a
            // different date or IBAN starts a new one. Otherwise each item gets a fresh Guid key
            // and so forms its own block holding one transaction.
            var groupedItems = payment.Items.GroupBy(
                i => debitAdviceTypes[debitAdviceType].IsBatch
                    ? string.Join(
                        "-",
                        i.ProcessingDate,
                        i.IsSalaryPayment,
                        i.Debtor.LastName,
                        i.Debtor.Iban)
                    : Guid.NewGuid().ToString());
            // Attaches the zero-based position of each group, used only in trace output, and
            // materialises each group as a list so it can be counted, summed and enumerated
            // several times.
            var groups = groupedItems.Select((group, index) => new { index = index, Items = group.ToList() });

            foreach (var pair in groups)
            {
                // The block-level fields are taken from the group's first item. In batch mode
                // date, salary flag and debtor are equal across the group because they are part of
                // the key, but currency code is not part of the key.
                var item = pair.Items.First();
                traceSource.TraceEvent(
                    TraceEventType.Verbose,
                    0,
                    "Generating payments batch #{0} for date '{1}'",
                    pair.index,
                    item.ProcessingDate);

                // BtchBookgSpecified is always true, so BtchBookg is written as true or false
                // explicitly. The debtor agent gets a clearing member entry only when the debtor
                // has a clearing number.
                var info = new PaymentInstruction30
                {
                    PmtInfId = item.DocumentId.DoSwiftConversion(),
                    PmtMtd = PaymentMethod3Code.TRF,
                    BtchBookg = IsBatch,
                    BtchBookgSpecified = true,
                    NbOfTxs = pair.Items.Count.ToString(),
                    CtrlSum = pair.Items.Sum(x => x.Amount).ToString(GetAmountFormat(item.CurrencyCode), CultureInfo.InvariantCulture),
                    ReqdExctnDt = new DateAndDateTime2Choice { ItemElementName = ItemChoiceType7.Dt, Item = item.ProcessingDate },
                    Dbtr = new PartyIdentification135 { Nm = item.Debtor.LastName.DoSwitzerlandConversion() },
                    DbtrAcct = new CashAccount38
                    {
                        Id = new AccountIdentification4Choice { Item = item.Debtor.Iban },
                        Tp = new CashAccountType2Choice
                        {
                            ItemElementName = ItemChoiceType9.Prtry,
                            Item = debitAdviceTypes[debitAdviceType].PaymentInformationType
                        }
                    },
                    DbtrAgt = new BranchAndFinancialInstitutionIdentification6
                    {
                        FinInstnId = new FinancialInstitutionIdentification18
                        {
                            BICFI = item.Debtor.Bic,
                            ClrSysMmbId = string.IsNullOrEmpty(item.Debtor.ClearingNumber)
                                              ? null
                                              : new ClearingSystemMemberIdentification2
                                              {
                                                  ClrSysId = new ClearingSystemIdentification2Choice
                                                  {
                                                      ItemElementName = ItemChoiceType2.Cd,
                                                      Item = "CHBCC"
                                                  },
                                                  MmbId = item.Debtor.ClearingNumber
                                              }
                        }
                    }
                };

                // ToDictionary keys by item instance, so the same item object appearing twice in
                // one group would throw ArgumentException.
                var chargeBearerItems = pair.Items.ToDictionary(i => i, GetChargeBearer);
                // The payment type info is built once per distinct payment type in the group,
                // using the first item's salary flag.
                var paymentTypeInfos = pair.Items.GroupBy(i => i.PaymentType)
                    .ToDictionary(i => i.Key, i => GetPaymentTypeInformation(i.Key, item.IsSalaryPayment));

                var hasChargeBearer = false;
                var hasPaymentTypeInfo = false;
                // In batch mode a value shared by all items is moved up to the block and
                // suppressed per transaction. For example, if every item resolves to SLEV, ChrgBr
                // is set once here and each transaction gets null. A mix of SLEV and DEBT leaves
                // the block empty and writes each on its transaction. Outside batch mode
                // everything stays per transaction.
                if (IsBatch)
                {
                    var chargeBearerCodes = chargeBearerItems.Values.Distinct().ToList();
                    if (chargeBearerCodes.Count == 1)
                    {
                        hasChargeBearer = true;
                        // When the single shared charge bearer is null, hasChargeBearer still
                        // becomes true, so neither the block nor any transaction gets a charge
                        // bearer.
                        info.ChrgBrSpecified = chargeBearerCodes[0].HasValue;
                        if (chargeBearerCodes[0].HasValue)
                        {
                            info.ChrgBr = chargeBearerCodes[0].Value;
                        }
                    }

                    if (paymentTypeInfos.Count == 1)
                    {
                        hasPaymentTypeInfo = true;
                        info.PmtTpInf = paymentTypeInfos.Values.First();
                    }
                }

                // ReSharper disable once AccessToModifiedClosure
                info.CdtTrfTxInf = GetCreditTransferTransactionInformation(
                    pair.index,
                    pair.Items,
                    t => hasPaymentTypeInfo ? null : paymentTypeInfos[t],
                    i => hasChargeBearer ? null : chargeBearerItems[i]).ToArray();
                yield return info;
            }
        }

        /// <summary>
        /// SEPA items always get SLEV. Swift and domestic foreign currency items take the code from
        /// their charging rule. All other payment types have no charge bearer.
        /// </summary>
        private ChargeBearerType1Code? GetChargeBearer(PaymentItemInfo item)
        {
            switch (item.PaymentType)
            {
                case PaymentType.Sepa:
                    return ChargeBearerType1Code.SLEV;
                case PaymentType.DomesticPaymentInForeignCurrency:
                case PaymentType.Swift:
                    return GetChargeBearerByPaymentChargingRule(item.PaymentChargingRule);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns null for any rule outside the three handled cases, so such items carry no
        /// ChrgBr.
        /// </summary>
        private ChargeBearerType1Code? GetChargeBearerByPaymentChargingRule(PaymentChargingRule rule)
        {
            switch (rule)
            {
                case PaymentChargingRule.PaidByCreditor:
                    return ChargeBearerType1Code.CRED;
                case PaymentChargingRule.PaidByDebtor:
                    return ChargeBearerType1Code.DEBT;
                case PaymentChargingRule.BreakDownOfCosts:
                    return ChargeBearerType1Code.SHAR;
                default:
                    return null;
            }
        }

        /// <summary>
        /// SEPA adds a service level, instant payments add a local instrument, and other types
        /// start with nothing. A salary flag then adds a category purpose, creating a new object if
        /// needed. A domestic salary payment therefore yields an object holding only CtgyPurp,
        /// while a non-salary domestic payment yields null.
        /// </summary>
        private PaymentTypeInformation26 GetPaymentTypeInformation(PaymentType paymentType, bool isSalaryPayment)
        {
            PaymentTypeInformation26 paymentTypeInformation = null;
            switch (paymentType)
            {
                case PaymentType.Sepa:
                    paymentTypeInformation = new PaymentTypeInformation26 { SvcLvl = new[] { new ServiceLevel8Choice { ItemElementName = ItemChoiceType4.Cd, Item = "SEPA" } } };
                    break;
                case PaymentType.InstantPayment:
                    paymentTypeInformation = new PaymentTypeInformation26 { LclInstrm = new LocalInstrument2Choice { ItemElementName = ItemChoiceType5.Cd, Item = "INST" } };
                    break;
            }

            if (isSalaryPayment)
            {
                if (paymentTypeInformation == null)
                {
                    paymentTypeInformation = new PaymentTypeInformation26();
                }

                paymentTypeInformation.CtgyPurp = new CategoryPurpose1Choice { ItemElementName = ItemChoiceType6.Cd, Item = "SALA" };
            }

            return paymentTypeInformation;
        }

        /// <summary>
        /// Lazily yields one transaction per item in order. Payment type info and charge bearer
        /// come through the two delegates, so the caller decides whether they were already placed
        /// on the block. Each delegate returns null for values held at block level.
        /// </summary>
        private IEnumerable<CreditTransferTransaction34> GetCreditTransferTransactionInformation(
            int groupIndex,
            IEnumerable<PaymentItemInfo> items,
            Func<PaymentType, PaymentTypeInformation26> getPaymentTypeFunc,
            Func<PaymentItemInfo, ChargeBearerType1Code?> getChargeBearerFunc)
        {
            var i = 0;
            foreach (var item in items)
            {
                traceSource.TraceEvent(
                    TraceEventType.Verbose,
                    0,
                    "Generating payment #{0} batch #{1} for id ",
                    groupIndex,
                    i,
                    item.DocumentId);

                // The converted document id serves as both instruction id and end-to-end id.
                var documentId = item.DocumentId.DoSwiftConversion();
                var info = new CreditTransferTransaction34
                {
                    PmtId = new PaymentIdentification6
                    {
                        InstrId = documentId,
                        EndToEndId = documentId
                    },
                    Amt = new AmountType4Choice
                    {
                        Item = new ActiveOrHistoricCurrencyAndAmount
                        {
                            Ccy = item.CurrencyCode,
                            Value = item.Amount.ToString(GetAmountFormat(item.CurrencyCode), CultureInfo.InvariantCulture)
                        }
                    },
                    PmtTpInf = getPaymentTypeFunc(item.PaymentType)
                };

                if (item.IsSalaryPayment)
                {
                    // Set per transaction regardless of batching, alongside any SALA category
                    // purpose on the payment type info.
                    info.Purp = new Purpose2Choice { ItemElementName = ItemChoiceType11.Cd, Item = "SALA" };
                }

                var chargeBearerType1Code = getChargeBearerFunc(item);
                if (chargeBearerType1Code.HasValue)
                {
                    info.ChrgBrSpecified = true;
                    info.ChrgBr = chargeBearerType1Code.Value;
                }

                // A first name is joined to the last name with one space, and an empty first name
                // leaves only the last name. The result is converted, trimmed and passed through
                // Left(70).
                var creditorName = (string.IsNullOrEmpty(item.Creditor.FirstName) ? string.Empty : item.Creditor.FirstName + " ") + item.Creditor.LastName;
                creditorName = creditorName.DoSwitzerlandConversion().Trim().Left(70);

                PostalAddress24 address = null;
                // Swift and SEPA creditors get up to two free-text address lines, street with
                // building number and postal code with city, and any line that ends up empty is
                // dropped. Other types get a structured address only when both country and city
                // are present, with each empty part written as null.
                if (item.PaymentType == PaymentType.Swift ||
                    item.PaymentType == PaymentType.Sepa)
                {
                    address = new PostalAddress24
                    {
                        Ctry = item.Creditor.Country,
                        AdrLine = new[]
                        {
                            string.Join(" ", new[] { item.Creditor.Street, item.Creditor.BuildingNumber }.Where(x => !string.IsNullOrEmpty(x))).DoSwitzerlandConversion().Trim().Left(70),
                            string.Join(" ", new[] { item.Creditor.PostalCode, item.Creditor.City }.Where(x => !string.IsNullOrEmpty(x))).DoSwitzerlandConversion().Trim().Left(70)
                        }.Where(x => !string.IsNullOrEmpty(x)).ToArray()
                    };
                }
                else if (!string.IsNullOrEmpty(item.Creditor.Country) &&
                         !string.IsNullOrEmpty(item.Creditor.City))
                {
                    address = new PostalAddress24
                    {
                        Ctry = item.Creditor.Country,
                        PstCd = GetNullIfEmpty(item.Creditor.PostalCode.DoSwitzerlandConversion().Trim()),
                        TwnNm = GetNullIfEmpty(item.Creditor.City.DoSwitzerlandConversion().Trim()),
                        StrtNm = GetNullIfEmpty(item.Creditor.Street.DoSwitzerlandConversion().Trim()),
                        BldgNb = GetNullIfEmpty(item.Creditor.BuildingNumber.DoSwitzerlandConversion().Trim())
                    };
                }

                info.Cdtr = new PartyIdentification135 { Nm = creditorName, PstlAdr = address };

                traceSource.TraceEvent(
                    TraceEventType.Verbose,
                    0,
                    "Payment type is ISO20022 " + item.PaymentType);

                // Creditor account, agent and remittance data all depend on the payment type and
                // can each be null, in which case the element is left out.
                info.CdtrAcct = GetCreditorAccount(item);
                info.CdtrAgt = GetCreditorAgent(item);
                info.RmtInf = GetRemittanceInformation(item);

                yield return info;
                i++;
            }
        }

        /// <summary>
        /// IBAN-based types use the IBAN directly. Swift falls back to a generic account id holding
        /// the bank account number when the IBAN is empty. Any other payment type gets no creditor
        /// account.
        /// </summary>
        private CashAccount38 GetCreditorAccount(PaymentItemInfo info)
        {
            switch (info.PaymentType)
            {
                case PaymentType.DomesticPaymentInNationalCurrency:
                case PaymentType.DomesticPaymentInForeignCurrency:
                case PaymentType.Sepa:
                case PaymentType.InstantPayment:
                    return new CashAccount38
                    {
                        Id = new AccountIdentification4Choice
                        {
                            Item = info.Creditor.Iban
                        }
                    };
                case PaymentType.Swift:
                    return new CashAccount38
                    {
                        Id = new AccountIdentification4Choice
                        {
                            Item = string.IsNullOrEmpty(info.Creditor.Iban)
                                ? new GenericAccountIdentification1 { Id = info.Creditor.BankAccountNumber }
                                : (object)info.Creditor.Iban
                        }
                    };
                default:
                    return null;
            }
        }

        /// <summary>
        /// For domestic and instant payments a QR creditor gets no agent. Domestic foreign currency
        /// payments always go through the clearing helper, and SEPA uses the BIC alone. For Swift,
        /// an empty BIC switches to bank name, bank address and, when a clearing number exists, a
        /// clearing member entry whose system code comes from GetPaymentExternalCode.
        /// </summary>
        private BranchAndFinancialInstitutionIdentification6 GetCreditorAgent(PaymentItemInfo info)
        {
            switch (info.PaymentType)
            {
                case PaymentType.DomesticPaymentInNationalCurrency:
                case PaymentType.InstantPayment:
                    if (info.Creditor.IsQR)
                    {
                        return null;
                    }

                    return GetBranchAndFinancialInstitutionByCHBCC(info.Creditor.Bic, info.Creditor.ClearingNumber);
                case PaymentType.DomesticPaymentInForeignCurrency:
                    return GetBranchAndFinancialInstitutionByCHBCC(info.Creditor.Bic, info.Creditor.ClearingNumber);
                case PaymentType.Sepa:
                    return new BranchAndFinancialInstitutionIdentification6
                    {
                        FinInstnId = new FinancialInstitutionIdentification18
                        {
                            BICFI = info.Creditor.Bic
                        }
                    };
                case PaymentType.Swift:
                    return new BranchAndFinancialInstitutionIdentification6
                    {
                        FinInstnId = new FinancialInstitutionIdentification18
                        {
                            BICFI = info.Creditor.Bic,
                            Nm = string.IsNullOrEmpty(info.Creditor.Bic) ? info.Creditor.BankName : null,
                            PstlAdr = string.IsNullOrEmpty(info.Creditor.Bic)
                                          ? new PostalAddress24
                                          {
                                              Ctry = info.Creditor.BankCountryCode,
                                              PstCd = GetNullIfEmpty(info.Creditor.BankPostalCode.DoSwitzerlandConversion().Trim()),
                                              TwnNm = GetNullIfEmpty(info.Creditor.BankCity.DoSwitzerlandConversion().Trim()),
                                              StrtNm = GetNullIfEmpty(info.Creditor.BankStreet.DoSwitzerlandConversion().Trim()),
                                              BldgNb = GetNullIfEmpty(info.Creditor.BankBuildingNumber.DoSwitzerlandConversion().Trim())
                                          }
                                          : null,
                            ClrSysMmbId = string.IsNullOrEmpty(info.Creditor.Bic) && !string.IsNullOrEmpty(info.Creditor.ClearingNumber)
                            ? new ClearingSystemMemberIdentification2
                            {
                                MmbId = info.Creditor.ClearingNumber,
                                ClrSysId = new ClearingSystemIdentification2Choice
                                {
                                    ItemElementName = ItemChoiceType2.Cd,
                                    Item = info.Creditor.GetPaymentExternalCode()
                                }
                            }
                            : null
                        }
                    };
                default:
                    return null;
            }
        }

        /// <summary>
        /// Writes the BIC, and adds the clearing member entry with the "CHBCC" code only when the
        /// BIC is empty. A present BIC therefore hides the clearing number.
        /// </summary>
        private BranchAndFinancialInstitutionIdentification6 GetBranchAndFinancialInstitutionByCHBCC(string bic, string clearingNumber)
        {
            return new BranchAndFinancialInstitutionIdentification6
            {
                FinInstnId = new FinancialInstitutionIdentification18
                {
                    BICFI = bic,
                    ClrSysMmbId = string.IsNullOrEmpty(bic)
                                      ? new ClearingSystemMemberIdentification2
                                      {
                                          ClrSysId = new ClearingSystemIdentification2Choice
                                          {
                                              ItemElementName = ItemChoiceType2.Cd,
                                              Item = "CHBCC"
                                          },
                                          MmbId = clearingNumber
                                      }
                                      : null
                }
            };
        }

        /// <summary>
        /// Domestic and instant payments prefer structured reference data for QR creditors or any
        /// creditor with a reference number, and otherwise fall back to the notification text. QR
        /// creditors without a reference number still get a remittance object, but its Strd is
        /// null. Foreign currency, SEPA and Swift use only the notification text.
        /// </summary>
        private RemittanceInformation16 GetRemittanceInformation(PaymentItemInfo info)
        {
            switch (info.PaymentType)
            {
                case PaymentType.DomesticPaymentInNationalCurrency:
                case PaymentType.InstantPayment:
                    if (info.Creditor.IsQR)
                    {
                        return new RemittanceInformation16
                        {
                            Strd = GetCreditorReferenceInformation(info.Creditor)
                        };
                    }

                    if (!string.IsNullOrEmpty(info.Creditor.ReferenceNumber))
                    {
                        return new RemittanceInformation16
                        {
                            Strd = GetCreditorReferenceInformation(info.Creditor)
                        };
                    }

                    if (!string.IsNullOrEmpty(info.NotificationToCreditor))
                    {
                        return new RemittanceInformation16 { Ustrd = FormatNotificationToCreditor(info.NotificationToCreditor) };
                    }

                    return null;
                case PaymentType.DomesticPaymentInForeignCurrency:
                case PaymentType.Sepa:
                case PaymentType.Swift:
                    return GetRemittanceInformation(info.NotificationToCreditor);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns null without a reference number. Otherwise the ScorValidator decides the type: a
        /// valid reference is written with the SCOR enum value and issuer "ISO", and anything else
        /// with the string "QRR" and no issuer.
        /// </summary>
        private StructuredRemittanceInformation16[] GetCreditorReferenceInformation(CreditorInfo creditorInfo)
        {
            if (string.IsNullOrEmpty(creditorInfo.ReferenceNumber))
            {
                return null;
            }

            var isScor = new ScorValidator().IsCorrectReference(creditorInfo.ReferenceNumber);
            return new[]
            {
                new StructuredRemittanceInformation16
                {
                    CdtrRefInf = new CreditorReferenceInformation2
                    {
                        Ref = creditorInfo.ReferenceNumber,
                        Tp = new CreditorReferenceType2
                        {
                            CdOrPrtry = new CreditorReferenceType1Choice
                            {
                                Item = isScor ? (object)DocumentType3Code.SCOR : "QRR"
                            },
                            Issr = isScor ? "ISO" : null
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Always returns a single-element array holding the converted, trimmed text passed through
        /// Left(140).
        /// </summary>
        private string[] FormatNotificationToCreditor(string source)
        {
            return new[] { source.DoSwitzerlandConversion().Trim().Left(140) };
        }

        /// <summary>
        /// Returns null for null or empty text, so no empty remittance element is produced.
        /// </summary>
        private RemittanceInformation16 GetRemittanceInformation(string source)
        {
            if (string.IsNullOrEmpty(source))
            {
                return null;
            }

            return new RemittanceInformation16 { Ustrd = FormatNotificationToCreditor(source) };
        }

        /// <summary>
        /// Turns empty strings into null so that the optional address elements are omitted rather
        /// than written empty.
        /// </summary>
        private string GetNullIfEmpty(string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return null;
            }

            return input;
        }
    }
}
