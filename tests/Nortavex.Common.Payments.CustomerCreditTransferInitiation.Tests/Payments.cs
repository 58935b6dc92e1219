using System;
using System.Collections.Generic;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Tests
{
    /// <summary>
    /// Payment data shared by the tests: one debtor account and creditors of each kind.
    /// </summary>
    internal static class Payments
    {
        public static readonly DateTime ExecutionDate = new DateTime(2026, 12, 18);

        public static DebtorInfo Debtor() => new DebtorInfo
        {
            LastName = "Muster AG",
            Country = "CH",
            Iban = "CH9300762011623852957",
            Bic = "UBSWCHZH80A",
            BankAccountId = 7
        };

        /// <summary>
        /// A SEPA payment in EUR to a German account, with a text for the creditor.
        /// </summary>
        public static PaymentItemInfo Sepa() => new PaymentItemInfo
        {
            DocumentId = 1001,
            Amount = 1234.50M,
            CurrencyCode = "EUR",
            PaymentType = PaymentType.Sepa,
            ProcessingDate = ExecutionDate,
            NotificationToCreditor = "Rechnung 4711",
            Debtor = Debtor(),
            Creditor = new CreditorInfo
            {
                FirstName = "Hans",
                LastName = "Gläubiger",
                Street = "Hauptstrasse",
                BuildingNumber = "1",
                PostalCode = "10115",
                City = "Berlin",
                Country = "DE",
                Iban = "DE89370400440532013000",
                Bic = "COBADEFFXXX"
            }
        };

        /// <summary>
        /// A domestic payment in EUR to a Swiss account with a SCOR creditor reference.
        /// </summary>
        public static PaymentItemInfo DomesticScor() => new PaymentItemInfo
        {
            DocumentId = 1002,
            Amount = 99.95M,
            CurrencyCode = "EUR",
            PaymentType = PaymentType.DomesticPaymentInNationalCurrency,
            ProcessingDate = ExecutionDate,
            Debtor = Debtor(),
            Creditor = new CreditorInfo
            {
                LastName = "Lieferant GmbH",
                Street = "Bahnhofstrasse",
                BuildingNumber = "10",
                PostalCode = "8001",
                City = "Zürich",
                Country = "CH",
                Iban = "CH5604835012345678009",
                ClearingNumber = "4835",
                ReferenceNumber = "RF18539007547034"
            }
        };

        /// <summary>
        /// A domestic payment in CHF to a QR-IBAN with a QR reference.
        /// </summary>
        public static PaymentItemInfo DomesticQr() => new PaymentItemInfo
        {
            DocumentId = 1003,
            Amount = 50M,
            CurrencyCode = "CHF",
            PaymentType = PaymentType.DomesticPaymentInNationalCurrency,
            ProcessingDate = ExecutionDate,
            Debtor = Debtor(),
            Creditor = new CreditorInfo
            {
                LastName = "Robert Schneider AG",
                City = "Biel",
                Country = "CH",
                Iban = "CH4431999123000889012",
                IsQR = true,
                ReferenceNumber = "210000000003139471430009017"
            }
        };

        public static PaymentInfo Message(params PaymentItemInfo[] items) => new PaymentInfo
        {
            MessageUniqueId = "26-12-14_120000_UBS_EUR_1218",
            SenderName = "Muster AG",
            Items = new List<PaymentItemInfo>(items)
        };
    }
}
