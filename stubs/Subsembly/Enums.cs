// Stand-in for the Subsembly EBICS client library (no registry serves it): the enumerations that
// part 001 uses. The numeric values of EbicsVersion and EbicsSecurityCode match the part's
// PrimeEbicsVersion and PrimeEbicsSecurityCode, which are cast to these by value.
using System;

namespace Subsembly.EBICS
{
    public enum EbicsVersion : byte { H000 = 0, H001 = 1, H002 = 2, H003 = 3, H004 = 4, H005 = 5 }

    [Flags]
    public enum EbicsSecurityCode
    {
        None = 0,

        // Signature versions
        A004 = 1 << 0,
        A005 = 1 << 1,
        A006 = 1 << 2,
        SignatureMask = A004 | A005 | A006,

        // Authentication versions
        X001 = 1 << 8,
        X002 = 1 << 9,
        AuthenticationMask = X001 | X002,

        // Encryption versions
        E001 = 1 << 16,
        E002 = 1 << 17,
        EncryptionMask = E001 | E002,

        /// <summary>The codes that work with 2048 bit RSA keys and SHA-256.</summary>
        RSA_2048_SHA_256 = A005 | A006 | X002 | E002
    }

    /// <summary>
    /// Outcome of EbicsContact.Send, ordered by severity: callers compare with &gt;= .
    /// </summary>
    public enum EbicsErrorClass
    {
        /// <summary>The bank accepted the order.</summary>
        ErrorNone = 0,
        /// <summary>The bank answered with an error return code.</summary>
        ErrorBank = 1,
        /// <summary>The order or the contact lacks something needed to send it.</summary>
        ErrorParam = 2,
        /// <summary>The security medium is not ready or lacks a key.</summary>
        ErrorSecurity = 3,
        /// <summary>Internal failure.</summary>
        ErrorIntern = 4
    }

    public enum EbicsSecurityMediumType { SMVoid = 0, SMFileSMB = 1, SMByteArray = 2 }

    public enum EbicsSecurityMediumState { Empty = 0, Selected = 1, Authenticated = 2 }

    public enum EbicsSecurityMediumErrorCode
    {
        None = 0,
        NotFound,
        BadFormat,
        WrongPassword,
        NotAuthenticated,
        NoKey,
        IOError
    }
}
