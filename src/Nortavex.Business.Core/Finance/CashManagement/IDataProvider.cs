/*
 * Declares looking up a currency id by its currency code.
 */
namespace Nortavex.Business.Finance.CashManagement
{
    public interface IDataProvider
    {
        long GetCurrencyId(string currencyCode);
    }
}
