/*
 * Base reference check that the ISR/QR and SCOR reference validators share.
 */
namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
	public interface IReferenceValidator
	{
		bool IsCorrectReference(string codeLine);
	}
}
