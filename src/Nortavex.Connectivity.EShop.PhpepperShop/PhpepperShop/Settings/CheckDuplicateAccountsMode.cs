/*
 * Lists three modes for checking duplicate accounts: always, only for new accounts, or off.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Settings
{
    public enum CheckDuplicateAccountsMode
    {
        Always,
        OnlyNew,
        Off
    }
}
