/*
 * Event arguments raised when a new item matches items that already exist. The base type carries
 * the new item's id and the ids it matched. A handler can choose one through SelectedId or stop
 * the operation through Cancel. The account and contact variants also carry a model of the new
 * record's details: name, address and phone for accounts, and name and owning account id for
 * contacts.
 */
namespace Nortavex.Business.CRM.Accounts;

using System;
using System.Collections.Generic;
using Nortavex.ObjectModel;

public class ItemExistsEventArgs : EventArgs
{
    public long ItemId { get; private set; }

    public IEnumerable<ItemUniqueId> ExistingIds { get; private set; }

    /// <summary>
    /// SelectedId and Cancel are the only writable members, so they are how a handler reports back;
    /// ItemId and ExistingIds are fixed at construction.
    /// </summary>
    public ItemUniqueId SelectedId { get; set; }

    public bool Cancel { get; set; }

    public ItemExistsEventArgs(long newId, IEnumerable<ItemUniqueId> existingIds)
    {
        this.ItemId = newId;
        // The sequence is stored as passed, not copied. A lazily evaluated query is therefore
        // re-run each time a handler enumerates it.
        this.ExistingIds = existingIds;
    }
}

public class AccountExistsEventArgs : ItemExistsEventArgs
{
    public VerificationAccountModel AccountModel { get; private set; }

    public AccountExistsEventArgs(long newId, IEnumerable<ItemUniqueId> existingIds, VerificationAccountModel accountModel)
        : base(newId, existingIds)
    {
        this.AccountModel = accountModel;
    }
}

public class ContactExistsEventArgs : ItemExistsEventArgs
{
    public VerificationContactModel ContactModel { get; private set; }

    public ContactExistsEventArgs(long newId, IEnumerable<ItemUniqueId> existingIds, VerificationContactModel contactModel)
        : base(newId, existingIds)
    {
        this.ContactModel = contactModel;
    }
}

public class VerificationAccountModel
{
    public string Title { get; set; }
    public string Lastname { get; set; }
    public string AddressLine { get; set; }
    public string PostalCode { get; set; }
    public string Street { get; set; }
    public string HouseNumber { get; set; }
    public string City { get; set; }
    public string Phone { get; set; }
}

public class VerificationContactModel
{
    public string Title { get; set; }
    public string FirstName { get; set; }
    public string LastName { get; set; }
    public long AccountId { get; set; }
}
