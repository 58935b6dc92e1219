using System.Text.RegularExpressions;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
	/// <summary>
	/// An ISR (QR) reference: up to 27 digits, spaces between groups allowed, the last digit being
	/// the recursive mod-10 check digit of the others.
	/// </summary>
	public class IsrValidator : IIsrReferenceValidator, IReferenceValidator
	{
		private const string IsrFormat = "^[0-9]{2,27}$";

		public bool IsCorrectReference(string codeLine)
		{
			// Regex.IsMatch throws on null, so callers must pass a non-empty string.
			var reference = codeLine.Replace(" ", "");
			if (Regex.IsMatch(reference, IsrFormat) == false)
			{
				return false;
			}

			var checkDigit = CheckDigitHelper.GetModulo10(reference.Substring(0, reference.Length - 1));
			return checkDigit == reference.Substring(reference.Length - 1);
		}
	}
}
