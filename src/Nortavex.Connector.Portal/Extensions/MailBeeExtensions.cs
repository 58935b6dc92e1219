/*
 * Classifies a MailBee exception by its numeric ErrorCode against two fixed sets, one treated as
 * recoverable and one as authorization failures; a code in neither set makes both checks return
 * false.
 */
using MailBee;
using System.Collections.Generic;

namespace Nortavex.Connector.Portal.Extensions
{
    public static class MailBeeExtensions
    {
        /// <summary>
        /// Only membership matters here, so the order of codes has no meaning. The two sets share
        /// no code, so an exception is never both kinds.
        /// </summary>
        private static readonly HashSet<int> RecoverableErrorCodes = new HashSet<int>
        {
            55, 53, 54, 50, 52, 221, 57, 58, 59, 60, 100
        };

        private static readonly HashSet<int> AuthorizationErrorCodes = new HashSet<int>
        {
            112, 113, 114, 115, 116, 117, 120, 121, 122, 124, 125, 130, 140
        };

        public static bool IsRecoverableException(this MailBeeException ex)
        {
            return RecoverableErrorCodes.Contains(ex.ErrorCode);
        }

        public static bool IsAuthorizationException(this MailBeeException ex)
        {
            return AuthorizationErrorCodes.Contains(ex.ErrorCode);
        }
    }
}
