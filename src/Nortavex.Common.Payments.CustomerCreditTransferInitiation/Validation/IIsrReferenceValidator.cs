namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
	/// <summary>
	/// Checks ISR and QR references.
	/// </summary>
	public interface IIsrReferenceValidator : IReferenceValidator
	{
	}
}
