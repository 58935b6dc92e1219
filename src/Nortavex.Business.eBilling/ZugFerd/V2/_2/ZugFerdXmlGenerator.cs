#region

using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using OblaTec.BW2Browser;
using Nortavex.Business.eBilling.Generators;
using Nortavex.Connectivity.eBilling.Interfaces;

#endregion

namespace Nortavex.Business.eBilling.ZugFerd.V2._2
{
    /// <remarks />
    [GeneratedCode("xsd", "4.8.3928.0")]
    [Serializable]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public class SupplyChainTradeLineItemType
    {
        private DocumentLineDocumentType associatedDocumentLineDocumentField;
        private TradeProductType specifiedTradeProductField;
        private LineTradeAgreementType specifiedLineTradeAgreementField;
        private LineTradeDeliveryType specifiedLineTradeDeliveryField;
        private LineTradeSettlementType specifiedLineTradeSettlementField;

        /// <remarks />
        public DocumentLineDocumentType AssociatedDocumentLineDocument
        {
            get { return associatedDocumentLineDocumentField; }
            set { associatedDocumentLineDocumentField = value; }
        }

        /// <remarks />
        public TradeProductType SpecifiedTradeProduct
        {
            get { return specifiedTradeProductField; }
            set { specifiedTradeProductField = value; }
        }

        /// <remarks />
        public LineTradeAgreementType SpecifiedLineTradeAgreement
        {
            get { return specifiedLineTradeAgreementField; }
            set { specifiedLineTradeAgreementField = value; }
        }

        /// <remarks />
        public LineTradeDeliveryType SpecifiedLineTradeDelivery
        {
            get { return specifiedLineTradeDeliveryField; }
            set { specifiedLineTradeDeliveryField = value; }
        }

        /// <remarks />
        public LineTradeSettlementType SpecifiedLineTradeSettlement
        {
            get { return specifiedLineTradeSettlementField; }
            set { specifiedLineTradeSettlementField = value; }
        }
    }

    /// <remarks />
    [GeneratedCode("xsd", "4.8.3928.0")]
    [Serializable]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public class SupplyChainTradeTransactionType
    {
        private SupplyChainTradeLineItemType[] includedSupplyChainTradeLineItemField;
        private HeaderTradeAgreementType applicableHeaderTradeAgreementField;
        private HeaderTradeDeliveryType applicableHeaderTradeDeliveryField;
        private HeaderTradeSettlementType applicableHeaderTradeSettlementField;

        /// <remarks />
        [XmlElement("IncludedSupplyChainTradeLineItem")]
        public SupplyChainTradeLineItemType[] IncludedSupplyChainTradeLineItem
        {
            get { return includedSupplyChainTradeLineItemField; }
            set { includedSupplyChainTradeLineItemField = value; }
        }

        /// <remarks />
        public HeaderTradeAgreementType ApplicableHeaderTradeAgreement
        {
            get { return applicableHeaderTradeAgreementField; }
            set { applicableHeaderTradeAgreementField = value; }
        }

        /// <remarks />
        public HeaderTradeDeliveryType ApplicableHeaderTradeDelivery
        {
            get { return applicableHeaderTradeDeliveryField; }
            set { applicableHeaderTradeDeliveryField = value; }
        }

        /// <remarks />
        public HeaderTradeSettlementType ApplicableHeaderTradeSettlement
        {
            get { return applicableHeaderTradeSettlementField; }
            set { applicableHeaderTradeSettlementField = value; }
        }
    }

    /// <remarks />
    [GeneratedCode("xsd", "4.8.3928.0")]
    [Serializable]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public class ExchangedDocumentType
    {
        private IDType idField;
        private TextType nameField;
        private DocumentCodeType typeCodeField;
        private DateTimeType issueDateTimeField;
        private IndicatorType copyIndicatorField;
        private IDType[] languageIDField;
        private NoteType[] includedNoteField;
        private SpecifiedPeriodType effectiveSpecifiedPeriodField;

        /// <remarks />
        public IDType ID
        {
            get { return idField; }
            set { idField = value; }
        }

        /// <remarks />
        public TextType Name
        {
            get { return nameField; }
            set { nameField = value; }
        }

        /// <remarks />
        public DocumentCodeType TypeCode
        {
            get { return typeCodeField; }
            set { typeCodeField = value; }
        }

        /// <remarks />
        public DateTimeType IssueDateTime
        {
            get { return issueDateTimeField; }
            set { issueDateTimeField = value; }
        }

        /// <remarks />
        public IndicatorType CopyIndicator
        {
            get { return copyIndicatorField; }
            set { copyIndicatorField = value; }
        }

        /// <remarks />
        [XmlElement("LanguageID")]
        public IDType[] LanguageID
        {
            get { return languageIDField; }
            set { languageIDField = value; }
        }

        /// <remarks />
        [XmlElement("IncludedNote")]
        public NoteType[] IncludedNote
        {
            get { return includedNoteField; }
            set { includedNoteField = value; }
        }

        /// <remarks />
        public SpecifiedPeriodType EffectiveSpecifiedPeriod
        {
            get { return effectiveSpecifiedPeriodField; }
            set { effectiveSpecifiedPeriodField = value; }
        }
    }

    /// <remarks />
    [GeneratedCode("xsd", "4.8.3928.0")]
    [Serializable]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
    public class DocumentContextParameterType
    {
        private IDType idField;

        /// <remarks />
        public IDType ID
        {
            get { return idField; }
            set { idField = value; }
        }
    }

    public class ZugFerdXmlGenerator : IZugFerdXmlGenerator, IEBillInvoiceXMLGenerator
    {
        private static readonly TraceSource ts = new TraceSource("Business.Logistics.eBilling");
        private readonly XmlWriterSettings xmlWriterSettings = new XmlWriterSettings
        {
            Indent = true,
            OmitXmlDeclaration = false,
            Encoding = new UTF8Encoding(false)
        };

        protected readonly Portal portal;

        public ZugFerdXmlGenerator(Portal portal)
        {
            this.portal = portal;
        }

        public virtual byte[] GetInvoiceXML(long invoiceId, string identifier)
        {
            CrossIndustryInvoiceType crossIndustryInvoiceObject = GenerateXmlDocument(invoiceId, identifier);

            ts.TraceEvent(TraceEventType.Verbose, 0, "XmlDocument serialization started");
            using (MemoryStream ms = new MemoryStream())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(ms, xmlWriterSettings))
                {
                    var xmlSerializerNamespaces = new XmlSerializerNamespaces();
                    xmlSerializerNamespaces.Add("rsm", "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100");
                    xmlSerializerNamespaces.Add("qdt", "urn:un:unece:uncefact:data:standard:QualifiedDataType:100");
                    xmlSerializerNamespaces.Add("ram", "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100");
                    xmlSerializerNamespaces.Add("udt", "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100");

                    var serializer = new XmlSerializer(typeof(CrossIndustryInvoiceType));
                    serializer.Serialize(xmlWriter, crossIndustryInvoiceObject, xmlSerializerNamespaces);
                    return ms.ToArray();
                }
            }
        }

        protected virtual CrossIndustryInvoiceType GenerateXmlDocument(long documentId, string identifier)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, $"Started InvoiceXML generation for document [{documentId}]] with identifier=[{identifier}]. Collecting data now");
            ZugFerdDataLoader dataLoader = new ZugFerdDataLoader(portal);
            EBillingData dataModel = dataLoader.Load(documentId);

            const string customizationId =
                "urn:cen.eu:en16931:2017#conformant#urn:factur-x.eu:1p0:extended";

            ts.TraceEvent(TraceEventType.Verbose, 0, "Started to create XML");
            var crossIndustryInvoice = new CrossIndustryInvoiceType
            {
                ExchangedDocumentContext = new ExchangedDocumentContextType
                {
                    GuidelineSpecifiedDocumentContextParameter = new DocumentContextParameterType
                    {
                        ID = new IDType
                        {
                            Value = customizationId
                        }
                    }
                }
            };

            crossIndustryInvoice.ExchangedDocument = new ExchangedDocumentType();
            crossIndustryInvoice.ExchangedDocument.ID = new IDType
            {
                Value = dataModel.Number
            };

            crossIndustryInvoice.ExchangedDocument.Name = new TextType();
            crossIndustryInvoice.ExchangedDocument.TypeCode = new DocumentCodeType();

            var isRevert = false;
            if (dataModel.DocumentType == EBillingDocumentType.Invoice)
            {
                crossIndustryInvoice.ExchangedDocument.Name.Value = "INVOICE";
                crossIndustryInvoice.ExchangedDocument.TypeCode.Value = DocumentCodeContentType.Item380;
            }
            else
            {
                crossIndustryInvoice.ExchangedDocument.Name.Value = "CREDIT NOTE";
                crossIndustryInvoice.ExchangedDocument.TypeCode.Value = DocumentCodeContentType.Item381;
                isRevert = true;
            }

            crossIndustryInvoice.ExchangedDocument.IssueDateTime = new DateTimeType
            {
                Item = GetDateTimeString(dataModel.DocumentDate)
            };
            crossIndustryInvoice.ExchangedDocument.IncludedNote = new[]
            {
                new NoteType
                {
                    Content = new TextType
                    {
                        Value = identifier
                    }
                },
                new NoteType
                {
                    Content = new TextType
                    {
                        Value = Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers.IdConversionHelper.DocumentIdToSwiftString( documentId )
                    }
                }
            };


            crossIndustryInvoice.SupplyChainTradeTransaction = new SupplyChainTradeTransactionType();
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeAgreement = new HeaderTradeAgreementType();
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeAgreement.SellerTradeParty = new TradePartyType
            {
                Name = new TextType
                {
                    Value = dataModel.CreditorName
                },
                PostalTradeAddress = GetTradeAddressTypeNode(dataModel.CreditorAddress),
                SpecifiedTaxRegistration = new[] { new TaxRegistrationType { ID = new IDType { schemeID = "VA", Value = dataModel.CreditorVatNumber } }
                }
            };
            if (!string.IsNullOrEmpty(dataModel.CreditorBic))
            {
                crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeAgreement.SellerTradeParty.GlobalID = new[]
                {
                    new IDType
                    {
                        schemeID = "0021",
                        Value = dataModel.CreditorBic
                    }
                };
            }
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeAgreement.BuyerTradeParty = new TradePartyType
            {
                Name = new TextType
                {
                    Value = dataModel.DebtorName
                },
                PostalTradeAddress = GetTradeAddressTypeNode(dataModel.DebtorAddress)
            };

            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeDelivery = new HeaderTradeDeliveryType();
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement = new HeaderTradeSettlementType
            {
                InvoiceCurrencyCode = new CurrencyCodeType
                {
                    Value = GetCurrencyCodeContentType(dataModel.CurrencyCode)
                }
            };
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradeSettlementPaymentMeans = new[]
            {
                new TradeSettlementPaymentMeansType
                {
                    TypeCode = new PaymentMeansCodeType
                    {
                        Value = PaymentMeansCodeContentType.Item10
                    },
                    PayeePartyCreditorFinancialAccount = new CreditorFinancialAccountType
                    {
                        IBANID = new IDType
                        {
                            Value = dataModel.CreditorIban
                        }
                    },
                    PayeeSpecifiedCreditorFinancialInstitution = !string.IsNullOrEmpty(dataModel.CreditorBic) ? new CreditorFinancialInstitutionType
                    {
                        BICID = new IDType
                        {
                            Value = dataModel.CreditorBic
                        }
                    } : null
                }
            };
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradeSettlementHeaderMonetarySummation =
                new TradeSettlementHeaderMonetarySummationType
                {
                    LineTotalAmount = GetAmountTypeNode(dataModel.Amount - dataModel.AmountTax, isRevert),
                    TaxBasisTotalAmount = GetAmountsTypeNode(dataModel.Amount - dataModel.AmountTax, isRevert),
                    TaxTotalAmount = GetAmountsTypeNode(dataModel.AmountTax, isRevert, dataModel.CurrencyCode),
                    GrandTotalAmount = GetAmountsTypeNode(dataModel.Amount, isRevert),
                    DuePayableAmount = GetAmountTypeNode(dataModel.Amount, isRevert)
                };
            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.SpecifiedTradePaymentTerms = new[]
            {
                new TradePaymentTermsType
                {
                    DueDateDateTime = new DateTimeType
                    {
                        Item = GetDateTimeString(dataModel.DateDue)
                    }
                }
            };

            TaxData[] taxes = CalculateTaxes(dataModel.Rows).ToArray();

            var tradeTaxes = new List<TradeTaxType>(taxes.Length);
            foreach (TaxData tax in taxes)
            {
                var tradeTax = new TradeTaxType
                {
                    RateApplicablePercent = new PercentType
                    {
                        Value = tax.TaxPercent
                    },
                    BasisAmount = GetAmountTypeNode(tax.BaseAmount, isRevert),
                    CalculatedAmount = GetAmountTypeNode(tax.TaxAmount, isRevert),
                    TypeCode = new TaxTypeCodeType
                    {
                        Value = TaxTypeCodeContentType.VAT
                    },
                    CategoryCode = new TaxCategoryCodeType
                    {
                        Value =
                            (tax.TaxPercent == 0) ? TaxCategoryCodeContentType.Z : TaxCategoryCodeContentType.S
                    }
                };

                tradeTaxes.Add(tradeTax);
            }

            crossIndustryInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeSettlement.ApplicableTradeTax =
                tradeTaxes.ToArray();

            var supplyChainTradeLineItem = new List<SupplyChainTradeLineItemType>(dataModel.Rows.Count());
            var i = 0;
            foreach (EBillingDataRow row in dataModel.Rows)
            {
                SupplyChainTradeLineItemType item;

                supplyChainTradeLineItem.Add(item = new SupplyChainTradeLineItemType
                {
                    AssociatedDocumentLineDocument = new DocumentLineDocumentType
                    {
                        LineID = new IDType { Value = i.ToString() },
                        IncludedNote = string.IsNullOrEmpty(row.Text) ? null : new[] { new NoteType { Content = new TextType { Value = row.Text } } }
                    },
                    SpecifiedLineTradeAgreement = new LineTradeAgreementType
                    {
                        GrossPriceProductTradePrice = new TradePriceType
                        {
                            ChargeAmount = GetAmountTypeNode(row.PriceNetBeforeDiscount, false),
                            BasisQuantity = GetQuantityTypeNode(row.PriceBasis, row.UnitCode),
                            AppliedTradeAllowanceCharge = new[]
                            {
                                new TradeAllowanceChargeType
                                {
                                    ChargeIndicator = new IndicatorType { Item = false },
                                    ActualAmount = GetAmountTypeNode(row.PriceDiscount, false)
                                }
                            }
                        },
                        NetPriceProductTradePrice = new TradePriceType
                        {
                            ChargeAmount = GetAmountTypeNode(row.PriceNet, false),
                            BasisQuantity = GetQuantityTypeNode(row.PriceBasis, row.UnitCode)
                        }
                    },
                    SpecifiedLineTradeDelivery = new LineTradeDeliveryType
                    {
                        BilledQuantity = GetQuantityTypeNode(row.Quantity, row.UnitCode)
                    },
                    SpecifiedLineTradeSettlement = new LineTradeSettlementType
                    {
                        ApplicableTradeTax = new[]
                        {
                            new TradeTaxType
                            {
                                BasisAmount = GetAmountTypeNode(row.AmountNet, isRevert),
                                CalculatedAmount = GetAmountTypeNode(row.AmountTax, isRevert),
                                RateApplicablePercent = new PercentType { Value = row.TaxPercent },
                                TypeCode = new TaxTypeCodeType
                                {
                                    Value = TaxTypeCodeContentType.VAT
                                },
                                CategoryCode = new TaxCategoryCodeType
                                {
                                    Value = (row.TaxPercent == 0) ? TaxCategoryCodeContentType.Z : TaxCategoryCodeContentType.S
                                }
                            }
                        },
                        SpecifiedTradeSettlementLineMonetarySummation = new TradeSettlementLineMonetarySummationType
                        {
                            LineTotalAmount = GetAmountTypeNode(row.AmountNet, isRevert),
                            TotalAllowanceChargeAmount = GetAmountTypeNode(row.DiscountAmount, !isRevert)
                        }
                    },
                    SpecifiedTradeProduct = new TradeProductType
                    {
                        Name = new TextType
                        {
                            Value = row.ProductCode
                        },
                        SellerAssignedID = new IDType
                        {
                            Value = row.ProductCode
                        },
                        IncludedReferencedProduct = string.IsNullOrEmpty(row.ProductVariantCode) ? null : new[]
                        {
                            new ReferencedProductType
                            {
                                Name = new[]
                                {
                                    new TextType
                                    {
                                        Value = row.ProductVariantCode
                                    }
                                },
                                SellerAssignedID = new IDType
                                {
                                    Value = row.ProductVariantCode
                                }
                            }
                        }
                    }
                });

                i++;
            }

            crossIndustryInvoice.SupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem = supplyChainTradeLineItem.ToArray();
            return crossIndustryInvoice;
        }

        protected AmountType GetAmountTypeNode(decimal amount, bool negative, string currencyCode = null)
        {
            return new AmountType
            {
                currencyID = string.IsNullOrEmpty(currencyCode) ? null : currencyCode,
                Value = (Math.Abs(amount) * (negative ? -1 : 1)).ToString("0.00",
                    CultureInfo.InvariantCulture)
            };
        }

        protected QuantityType GetQuantityTypeNode(decimal quantity, string unitCode)
        {
            return new QuantityType
            {
                Value = quantity,
                unitCode = unitCode
            };
        }

        protected AmountType[] GetAmountsTypeNode(decimal amount, bool negative, string currencyCode = null)
        {
            return new[]
            {
                GetAmountTypeNode(amount, negative, currencyCode)
            };
        }

        protected TradeAddressType GetTradeAddressTypeNode(EbillingDataAddress address)
        {
            var tradeAddressType = new TradeAddressType
            {
                CityName = new TextType
                {
                    Value = address.City
                },
                PostcodeCode = new CodeType
                {
                    Value = address.PostalCode
                },
                CountryID = new CountryIDType
                {
                    Value = GetCountryIdContentType(address.CountryCode)
                },
                LineOne = new TextType
                {
                    Value = address.AddressLineOne
                }
            };

            if (!string.IsNullOrEmpty(address.AddressLineTwo))
            {
                tradeAddressType.LineTwo = new TextType
                {
                    Value = address.AddressLineTwo
                };
            }

            return tradeAddressType;
        }

        protected CountryIDContentType GetCountryIdContentType(string countryCode)
        {
            return ((CountryIDContentType[])Enum.GetValues(typeof(CountryIDContentType))).FirstOrDefault(x =>
                            countryCode.Equals(Enum.GetName(typeof(CountryIDContentType), x),
                                StringComparison.InvariantCultureIgnoreCase));
        }

        protected CurrencyCodeContentType GetCurrencyCodeContentType(string currencyCode)
        {
            return ((CurrencyCodeContentType[])Enum.GetValues(typeof(CurrencyCodeContentType))).FirstOrDefault(x => currencyCode.Equals(Enum.GetName(typeof(CurrencyCodeContentType), x), StringComparison.InvariantCultureIgnoreCase));
        }

        protected DateTimeTypeDateTimeString GetDateTimeString(DateTime dateTime)
        {
            return new DateTimeTypeDateTimeString
            {
                format = "102",
                Value = dateTime.ToString("yyyyMMdd")
            };
        }

        protected class TaxData
        {
            public readonly decimal TaxPercent;
            public decimal BaseAmount;
            public decimal TaxAmount;

            public TaxData(decimal taxPercent)
            {
                TaxPercent = taxPercent;
                BaseAmount = 0;
                TaxAmount = 0;
            }
        }

        protected IEnumerable<TaxData> CalculateTaxes(IEnumerable<EBillingDataRow> rows)
        {
            var taxes = new Dictionary<decimal, TaxData>();
            foreach (EBillingDataRow row in rows)
            {
                if (!taxes.ContainsKey(row.TaxPercent))
                {
                    taxes.Add(row.TaxPercent, new TaxData(row.TaxPercent));
                }

                taxes[row.TaxPercent].BaseAmount += row.AmountNet;
                taxes[row.TaxPercent].TaxAmount += row.AmountTax;
            }

            return taxes.Values;
        }
    }
}
