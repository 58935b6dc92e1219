namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
	/// <summary>
	/// Checks SCOR (RF) creditor references.
	/// </summary>
	public interface IScorReferenceValidator : IReferenceValidator
	{
	}
}
