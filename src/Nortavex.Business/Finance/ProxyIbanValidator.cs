/*
 * Wraps IbanValidator so that its IbanException failures surface as LocalizableException. Two
 * known error codes get their own message keys with a filled placeholder. Any other code becomes a
 * LocalizableException carrying the original code and message. Empty input throws
 * ArgumentNullException before the inner validator is called.
 */
using System;
using System.Collections.Generic;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Nortavex.Utils;

namespace Nortavex.Business.Finance
{
	public class ProxyIbanValidator : IProxyIbanValidator
	{
		private readonly IIbanValidator validator = new IbanValidator();

		/// <summary>
		/// Keyed by IbanException.Code. Each entry builds a new exception per failure and copies
		/// the offending value, or the QR-IID number, into the message placeholder.
		/// </summary>
		private static readonly IDictionary<string , Func<IbanException, Nortavex.LocalizableException>> exceptionMap = new Dictionary<string, Func<IbanException, Nortavex.LocalizableException>>()
		{
			{"ErrorQRIbanCountryCode", s =>
				{
					var exception = new Nortavex.LocalizableException("IbanValidator.ValidIbanStartsMessage", "Only IBANs with CH or LI country code permitted: [{Value}]");
					exception.LocalizableMessage.SetString("Value", s.Value);
					return exception;
				}
			},
			{"ErrorQRIIDRange", s =>
				{
					var exception = new Nortavex.LocalizableException("IbanValidator.OutOfRangeMessage", "QR IBAN should have QR-IID between 30000 and 31999 starting at index 4: [{QRIID}]");
					exception.LocalizableMessage.SetInt32("QRIID", s.QRIID);
					return exception;
				}
			}
		};

		private static readonly Func<IbanException, Nortavex.LocalizableException> defaultMapFunc = ex => new Nortavex.LocalizableException(ex.Code, ex.Message);

		/// <summary>
		/// Only IbanException is translated; any other exception from the inner validator passes
		/// through unchanged.
		/// </summary>
		public void ValidateIban(string source)
		{
			if (source.IsEmpty())
			{
				throw new ArgumentNullException(nameof(source));
			}

			try
			{
				validator.ValidateIban(source);
			}
			catch (IbanException e)
			{
				if (!exceptionMap.TryGetValue(e.Code, out Func<IbanException, Nortavex.LocalizableException> mapFunc))
				{
					mapFunc = defaultMapFunc;
				}

				throw mapFunc(e);
			}
		}

		/// <summary>
		/// Uses the same code-to-exception mapping as ValidateIban, but calls the inner QR-IBAN
		/// check.
		/// </summary>
		public void ValidateQRIban(string source)
		{
			if (source.IsEmpty())
			{
				throw new ArgumentNullException(nameof(source));
			}

			try
			{
				validator.ValidateQRIban(source);
			}
			catch (IbanException e)
			{
				if (!exceptionMap.TryGetValue(e.Code, out Func<IbanException, Nortavex.LocalizableException> mapFunc))
				{
					mapFunc = defaultMapFunc;
				}

				throw mapFunc(e);
			}
		}
	}
}
