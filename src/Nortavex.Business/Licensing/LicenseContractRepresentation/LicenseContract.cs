/*
 * Holds one license contract as the spreadsheet view loads it: header values set once in the
 * constructor, plus its lines.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.License;

namespace Nortavex.Business.Licensing.LicenseContractRepresentation
{
    public class LicenseContract
    {
        /// <summary>
        /// Keyed by package code: CalculateState in the representation service looks up each
        /// spreadsheet row's package code here to map that row to a contract line.
        /// </summary>
        public Dictionary<string, LicenseContractItem> Items { get; private set; }
        public LicenseContractType LicenseContractType { get; private set; }
        public LicenseContractSupportType LicenseContractSupportType { get; private set; }
        public DateTime DateFrom { get; private set; }
        public int SalesContractNumber { get; private set; }

        public LicenseContract(LicenseContractType licenseContractType, LicenseContractSupportType licenseContractSupportType, DateTime dateFrom, int salesContractNumber, Dictionary<string, LicenseContractItem> items)
        {
            LicenseContractType = licenseContractType;
            LicenseContractSupportType = licenseContractSupportType;
            DateFrom = dateFrom;
            SalesContractNumber = salesContractNumber;
            Items = items;
        }
    }
}
