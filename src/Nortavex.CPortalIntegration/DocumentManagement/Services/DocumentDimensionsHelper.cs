/*
 * Translates between document dimension ids and the enums used for document security items and
 * serial letter status. The security mappings are inverse pairs over User, Team and Project and
 * throw on anything else, while the serial letter mapping falls back to 0.
 */
using System;
using static Nortavex.Business.Constants.DocumentManagement;

namespace Nortavex.CPortalIntegration.DocumentManagement.Services
{
    public static class DocumentDimensionsHelper
    {
        /// <summary>
        /// Maps a dimension id to a security type; LoadDocument and AddSecurityItems call this, so
        /// an unknown id aborts them with an ArgumentException.
        /// </summary>
        public static DocumentSecurityItemType GetSecurityItemType(long securityTypeId)
        {
            if (securityTypeId == Dimensions.DocumentPersonnelSecuritySetting.Id)
            {
                return DocumentSecurityItemType.User;
            }
            else if (securityTypeId == Dimensions.DocumentTeamSecuritySetting.Id)
            {
                return DocumentSecurityItemType.Team;
            }
            else if (securityTypeId == Dimensions.DocumentProjectSecuritySetting.Id)
            {
                return DocumentSecurityItemType.Project;
            }

            throw new ArgumentException($"Can not find of related document security type for id: {securityTypeId}");
        }

        /// <summary>
        /// Reverse of GetSecurityItemType, so mapping a type to its id and back gives the same
        /// type.
        /// </summary>
        public static long GetSecurityItemTypeId(DocumentSecurityItemType securityType)
        {
            if (securityType == DocumentSecurityItemType.User)
            {
                return Dimensions.DocumentPersonnelSecuritySetting.Id;
            }
            else if (securityType == DocumentSecurityItemType.Team)
            {
                return Dimensions.DocumentTeamSecuritySetting.Id;
            }
            else if (securityType == DocumentSecurityItemType.Project)
            {
                return Dimensions.DocumentProjectSecuritySetting.Id;
            }

            throw new ArgumentException("Can not find of related document security type for id: securityType");
        }

        /// <summary>
        /// Unlike the security mappings, an unmatched status returns 0 instead of throwing, and
        /// LoadDocument stores that 0 as the serial letter status dimension.
        /// </summary>
        public static long GetSerialLetterStatusId(SerialLetterStatus serialLetterStatus)
        {
            if (serialLetterStatus == SerialLetterStatus.None)
            {
                return Dimensions.NoneSerialLetterStatus.Id;
            }

            if (serialLetterStatus == SerialLetterStatus.Automatic)
            {
                return Dimensions.AutomaticSerialLetterStatus.Id;
            }

            if (serialLetterStatus == SerialLetterStatus.Manual)
            {
                return Dimensions.ManualSerialLetterStatus.Id;
            }

            return 0L;
        }
    }
}
