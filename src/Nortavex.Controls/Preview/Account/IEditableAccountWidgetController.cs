/*
 * Controller behind an editable account widget. It supplies lists of selectable items for the
 * widget's lookups, such as countries, statuses, languages and territories, and it runs searches
 * for an employee or an account. It also carries out model actions: saving, closing, opening an
 * item by id, calling a number, sending an email and visiting a site. Every member takes an
 * IInteractive for working with the interface.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.Controls.SelectionItem;

namespace Nortavex.Controls.Preview.Account
{
    public interface IEditableAccountWidgetController
    {
        ICollection<SelectableItemInfo> GetCountries(IInteractive interactive);

        ICollection<SelectableItemInfo> GetCustomerSatatuses(IInteractive interactive);

        ICollection<SelectableItemInfo> GetSupplierStatuses(IInteractive interactive);

        ICollection<SelectableItemInfo> GetLanguages(IInteractive interactive);

        ICollection<SelectableItemInfo> GetTerritories(IInteractive interactive);

        ICollection<SelectableItemInfo> GetTypes(IInteractive interactive);

        ICollection<SelectableItemInfo> GetSalesDiscountGroups(IInteractive interactive);

        ICollection<SelectableItemInfo> GetFirstContacts(IInteractive interactive);

        /// <summary>
        /// Both the passed selection and the result may be null.
        /// </summary>
        SelectableItemInfo? SelectEmployee(IInteractive interactive, SelectableItemInfo? selectedItem, string searchText);

        SelectableItemInfo? SelectAccount(IInteractive interactive, SelectableItemInfo? selectedItem, string searchText);

        /// <summary>
        /// The lookup getters above are synchronous; the model actions from here on return Task.
        /// </summary>
        Task CloseModel(IInteractive interactive, EditableAccountWidgetModel model);

        Task SaveItem(IInteractive interactive, EditableAccountWidgetModel model);

        Task ShowSelectedItem(IInteractive interactive, long id);

        Task MakePhoneCall(IInteractive interactive, string phoneNumber);

        Task SendEmail(IInteractive interactive, string emailTo);

        Task VisitWebSite(IInteractive interactive, string url);
    }
}
