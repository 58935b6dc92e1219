/*
 * Accepts a reference only if it is RF, two digits and 1 to 21 uppercase letters or digits, and
 * its first four characters, moved to the end, give a mod 97 value of 1.
 */
using System.Text.RegularExpressions;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
	public class ScorValidator : IScorReferenceValidator, IReferenceValidator
	{
		private const string ScorFormat = "^RF[0-9]{2}[A-Z0-9]{1,21}$";

		public bool IsCorrectReference(string codeLine)
		{
			if (Regex.IsMatch(codeLine, ScorFormat) == false)
			{
				return false;
			}

			var move = codeLine.Substring(4, codeLine.Length - 4) + codeLine.Substring(0, 4);

			var mod = CheckDigitHelper.GetMod97(move);
			return 1 == mod;
		}
	}
}
