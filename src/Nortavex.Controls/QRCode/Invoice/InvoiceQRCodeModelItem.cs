namespace Nortavex.Controls.QRCode.Invoice
{
    /// <summary>
    /// Представление для заполнения информации для QR-кода счета на оплату
    /// </summary>
    public class InvoiceQRCodeModelItem
    {
        /// <summary>
        /// Информация о получателе платежа
        /// </summary>
        public string CreditorInfo { get; set; }
		
        /// <summary>
        /// Идентификатор счета получателя
        /// </summary>
        public long AccountId { get; set; }

        /// <summary>
        /// Наименование счета получателя
        /// </summary>
        public string AccountName { get; set; }

		/// <summary>
		/// Идентификатор страны получателя
		/// </summary>
		public long CountryId { get; set; }

		/// <summary>
		/// IBAN номер счета получателя
		/// </summary>
		public string Iban { get; set; }

		/// <summary>
		/// Референсный номер
		/// </summary>
		public string ReferenceNumber { get; set; }

		/// <summary>
		/// Сумма
		/// </summary>
		public decimal Amount { get; set; }

        /// <summary>
        /// Код валюты
        /// </summary>
        public string CurrencyCode { get; set; }

		/// <summary>
		/// Сообщение
		/// </summary>
		public string Message { get; set; }

	    /// <summary>
	    /// Доп информация
	    /// </summary>
	    public string Information { get; set; }

    }
}
