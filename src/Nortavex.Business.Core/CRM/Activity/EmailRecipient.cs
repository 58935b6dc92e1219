/*
 * An email recipient identified by a related item id, an email address or both; the constructor
 * rejects having neither. Equality prefers the item id.
 */
namespace Nortavex.Business.CRM.Activity;

using System;
using Nortavex.ObjectModel;

public class EmailRecipient : IEquatable<EmailRecipient>
{
    public ItemUniqueId RelatedItemUniqueId { get; }

    public string Email { get; }

    public EmailRecipient(ItemUniqueId relatedItemUniqueId, string email)
    {
        if (relatedItemUniqueId.IsEmpty && string.IsNullOrEmpty(email))
        {
            throw new ArgumentException("Either related item id or email should be defined");
        }

        this.RelatedItemUniqueId = relatedItemUniqueId;
        this.Email = email;
    }

    public bool Equals(EmailRecipient other)
    {
        if (other == null)
        {
            return false;
        }

        return (!this.RelatedItemUniqueId.IsEmpty && this.RelatedItemUniqueId == other.RelatedItemUniqueId) ||
               (this.RelatedItemUniqueId.IsEmpty && other.RelatedItemUniqueId.IsEmpty &&
               !string.IsNullOrEmpty(this.Email) && string.Equals(this.Email, other.Email));
    }

    public override bool Equals(object obj)
    {
        return this.Equals(obj as EmailRecipient);
    }

    public override int GetHashCode()
    {
        // The hash uses the same key Equals uses: the id when present, otherwise the email. Equal
        // recipients therefore hash alike in sets and dictionaries.
        return this.RelatedItemUniqueId.IsEmpty ?
            string.IsNullOrEmpty(this.Email) ? base.GetHashCode() : this.Email.GetHashCode() :
            this.RelatedItemUniqueId.GetHashCode();
    }
}
