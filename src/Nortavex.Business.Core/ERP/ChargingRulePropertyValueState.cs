namespace Nortavex.Business.Erp
{
    /// <summary>
    /// This values are saved in the database, so if you change them most probably you will need database migration.
    /// </summary>
    public enum ChargingRulePropertyValueState : byte
    {
        /// <summary>
        /// Whether a charging rule property may, must or must not be set.
        /// </summary>
        NotAllowed = 0,
        Optional = 1,
        Mandatory = 2
    }
}
