/*
 * Declares a byte-backed protocol version enum and a flags enum that packs signature,
 * authentication and encryption codes into separate bit groups.
 */
namespace Nortavex.Connectivity.Ebics
{
	using System;

	public enum PrimeEbicsVersion : byte { H000 = 0, H001 = 1, H002 = 2, H003 = 3, H004 = 4, H005 = 5 }

	[Flags]
	public enum PrimeEbicsSecurityCode
	{
		None		= 0,

		// Signature Version
		A004		= 1 << 0,
		A005		= 1 << 1,
		A006		= 1 << 2,

		/// <summary>
		/// ANDing with a mask keeps one group, so (A005 | X002) &amp; SignatureMask yields A005.
		/// </summary>
		SignatureMask = A004 | A005 | A006,

		// Authentication Version
		X001		= 1 << 8,
		X002		= 1 << 9,

		AuthenticationMask = X001 | X002,

		// Encryption Version
		E001		= 1 << 16,
		E002		= 1 << 17,

		EncryptionMask = E001 | E002
	}
}
