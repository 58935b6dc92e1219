/*
 * Maps a calculated VatDeclarationModel onto the XML-serializable VATDeclaration object graph.
 * GetDeclaration fills the effective reporting method block, the turnover computation block, the
 * general information header and, when needed, other flows of funds. Every amount becomes an
 * invariant-culture string with two decimals through FormatAmountValue. Optional amounts go
 * through FillOptionalField, which pairs each value with its Specified flag so that XmlSerializer
 * leaves out zero or missing amounts.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.VatDeclaration
{
    internal class VatDeclarationBuilder
    {
        public VATDeclaration GetDeclaration(VatDeclarationModel data)
        {
            // Supplies per tax rate take each entry's Percent and acquisition tax entries take
            // AcquisitionPercent; both lists keep the model's order.
            var effectiveReporting = new effectiveReportingMethodType
            {
                grossOrNet = 1, //brutto
                suppliesPerTaxRate = GetTurnoverTaxRateType(data.SuppliesPerTaxRate, x => x.Percent),
                acquisitionTax = GetTurnoverTaxRateType(data.AcquisitionTax, x => x.AcquisitionPercent)
            };
            // Each call below follows the same pattern: the model value and its matching Specified
            // setter are handed over as two lambdas.
            FillOptionalField(data.Opted, val =>
            {
                effectiveReporting.opted = val;
            }, val =>
            {
                effectiveReporting.optedSpecified = val;
            });

            // Fed from the combined property, so acquisition tax is added to the material and
            // services input tax; 1000 plus 80 is written as "1080.00".
            FillOptionalField(data.InputTaxMaterialAndServicesWithAcquisitionTax, val =>
            {
                effectiveReporting.inputTaxMaterialAndServices = val;
            }, val =>
            {
                effectiveReporting.inputTaxMaterialAndServicesSpecified = val;
            });

            FillOptionalField(data.InputTaxInvestments, val =>
            {
                effectiveReporting.inputTaxInvestments = val;
            }, val =>
            {
                effectiveReporting.inputTaxInvestmentsSpecified = val;
            });

            FillOptionalField(data.SubsequentInputTaxDeduction, val =>
            {
                effectiveReporting.subsequentInputTaxDeduction = val;
            }, val =>
            {
                effectiveReporting.subsequentInputTaxDeductionSpecified = val;
            });

            FillOptionalField(data.InputTaxCorrections, val =>
            {
                effectiveReporting.inputTaxCorrections = val;
            }, val =>
            {
                effectiveReporting.inputTaxCorrectionsSpecified = val;
            });

            FillOptionalField(data.InputTaxReductions, val =>
            {
                effectiveReporting.inputTaxReductions = val;
            }, val =>
            {
                effectiveReporting.inputTaxReductionsSpecified = val;
            });

            // Total consideration is always written, even as "0.00", and includes the taxable
            // turnover plus every deduction computed in the model.
            var turnoverComputation = new turnoverComputationType //Will never be null //Due to ESTV specification either this or reporting method has to be filled!
            {
                totalConsideration = FormatAmountValue(data.TotalTurnover)
            };

            FillOptionalField(data.SuppliesToForeignCountries, val =>
            {
                turnoverComputation.suppliesToForeignCountries = val;
            }, val =>
            {
                turnoverComputation.suppliesToForeignCountriesSpecified = val;
            });

            FillOptionalField(data.SuppliesAbroad, val =>
            {
                turnoverComputation.suppliesAbroad = val;
            }, val =>
            {
                turnoverComputation.suppliesAbroadSpecified = val;
            });

            FillOptionalField(data.TransferNotificationProcedure, val =>
            {
                turnoverComputation.transferNotificationProcedure = val;
            }, val =>
            {
                turnoverComputation.transferNotificationProcedureSpecified = val;
            });

            FillOptionalField(data.SuppliesExemptFromTax, val =>
            {
                turnoverComputation.suppliesExemptFromTax = val;
            }, val =>
            {
                turnoverComputation.suppliesExemptFromTaxSpecified = val;
            });

            FillOptionalField(data.ReductionOfConsideration, val =>
            {
                turnoverComputation.reductionOfConsideration = val;
            }, val =>
            {
                turnoverComputation.reductionOfConsiderationSpecified = val;
            });

            // Unlike the flat fields, this is a nested object without a Specified flag; it is
            // created only for a non-zero amount, otherwise the field keeps its default.
            if (data.VariousDeduction.HasValue && data.VariousDeduction.Value != 0)
            {
                turnoverComputation.variousDeduction = new variousDeductionType
                {
                    amountVariousDeduction = FormatAmountValue(data.VariousDeduction.Value)
                };
            }

            // The UID category is fixed to CHE, generation time is the local current time and the
            // product version is read from the executing assembly. payableTax takes the model's
            // decimal rather than a formatted string, and Item holds the effective reporting
            // block.
            var declaration = new VATDeclaration
            {
                generalInformation = new generalInformationType
                {
                    uid = new uidStructureType
                    {
                        uidOrganisationId = data.CompanyUid,
                        uidOrganisationIdCategorie = uidOrganisationIdCategorieType.CHE,
                    },
                    organisationName = data.CompanyName,
                    generationTime = DateTime.Now,
                    reportingPeriodFrom = data.ReportingFrom,
                    reportingPeriodTill = data.ReportingTill,
                    typeOfSubmission = 1,
                    formOfReporting = 1,
                    businessReferenceId = data.VatDeclarationUniqueId,
                    sendingApplication = new sendingApplicationType
                    {
                        manufacturer = "Nortavex AG",
                        product = "Prime",
                        productVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString(),
                    }
                },

                turnoverComputation = turnoverComputation,

                payableTax = data.PayableTax,

                Item = effectiveReporting
            };

            // The block is created when either amount has a value, even zero, but each field is
            // still filled on its own; Subsidies of 0 with no Donations gives a block with both
            // flags false.
            if (data.Subsidies.HasValue || data.Donations.HasValue)
            {
                declaration.otherFlowsOfFunds = new otherFlowsOfFundsType();

                FillOptionalField(data.Subsidies, val =>
                {
                    declaration.otherFlowsOfFunds.subsidies = val;
                }, val =>
                {
                    declaration.otherFlowsOfFunds.subsidiesSpecified = val;
                });

                FillOptionalField(data.Donations, val =>
                {
                    declaration.otherFlowsOfFunds.donations = val;
                }, val =>
                {
                    declaration.otherFlowsOfFunds.donationsSpecified = val;
                });
            }

            return declaration;
        }

        /// <summary>
        /// A value of 250.5 sets "250.50" and the flag true; null or 0 sets "0.00" and the flag
        /// false, so the string is never left null.
        /// </summary>
        private void FillOptionalField(decimal? value, Action<string> setValue, Action<bool> setSpecified)
        {
            if (value != null && value.Value != 0) //Skip values that have 0 value, because codes mean something were not used not nullable ones
            {
                setValue(FormatAmountValue(value.Value));
                setSpecified(true);
            }
            else
            {
                setValue(FormatAmountValue(0));
                setSpecified(false);
            }
        }

        /// <summary>
        /// Builds one turnover and rate pair per input entry in order, with the selector choosing
        /// which percentage is written; an empty input gives an empty array.
        /// </summary>
        private turnoverTaxRateType[] GetTurnoverTaxRateType(IEnumerable<TaxRateData> amounts, Func<TaxRateData, decimal> getPercent)
        {
            var list = new List<turnoverTaxRateType>();

            foreach (var taxData in amounts)
            {
                list.Add(new turnoverTaxRateType
                {
                    turnover = FormatAmountValue(taxData.AmountBase),
                    taxRate = FormatAmountValue(getPercent(taxData))
                });
            }

            return list.ToArray();
        }

        /// <summary>
        /// Uses the invariant culture's decimal separator and rounds to two places, so 1234.567
        /// becomes "1234.57".
        /// </summary>
        private string FormatAmountValue(decimal value)
        {
            return value.ToString("0.00", CultureInfo.InvariantCulture);
        }
    }
}
