/*
 * Defines the enumerations used by the mobile entities and service contracts. They cover email
 * folders and types, calendar-email methods, roles, statuses and reply choices, appointment
 * show-as types, and bit-flag filters for sales documents and activity status.
 */
using System;
using System.Runtime.Serialization;

namespace Nortavex.Mobile.Entities
{
	public enum EmailFolder
	{
		Inbox		= 0,
		Sent		= 1,
		Drafts		= 2,
		Spam		= 3,
		TeamInbox	= 4,
		TeamSent	= 5,
		TeamSpam	= 6
	}

	public enum EmailType
	{
		New = 0,
		Reply = 1,
		Forward = 2
	}

	/// <summary>
	/// Each member has its own bit, so a filter can combine statuses; for example InProcess |
	/// Closed is 0x5.
	/// </summary>
	[DataContract(Namespace = "", Name = "SalesDocStatusFilter")]
	[Flags]
	public enum SalesDocumentStatusFilter
	{
		[EnumMember]
		InProcess = 0x1,
		[EnumMember]
		Released = 0x2,
		[EnumMember]
		Closed = 0x4,
		[EnumMember]
		Active = 0x8
	}

	[DataContract(Namespace = "", Name = "SalesDocTypeFilter")]
	[Flags]
	public enum SalesDocumentTypeFilter
	{
		[EnumMember]
		SalesContract = 0x1,
		[EnumMember]
		SalesOffer = 0x2,
		[EnumMember]
		SalesOrder = 0x4,
		[EnumMember]
		SalesDeliveryNote = 0x8,
		[EnumMember]
		SalesInvoice = 0x10,
		[EnumMember]
		SalesCreditNote = 0x20,
	}

	public enum CalendarEmailMethod
	{
		Request = 0,
		Reply = 1,
		Cancel = 2
	}

	public enum CalendarEmailParticipcationRole
	{
		Chair = 0,
		Required = 1,
		Optional = 2,
		NonParticipant = 3
	}

	/// <summary>
	/// Values are implicit, counting from 0 at NeedsAction in declaration order, so reordering
	/// members changes the numbers.
	/// </summary>
	public enum CalendarEmailParticipcationStatus
	{
		NeedsAction,
		Accepted,
		Declined,
		Tentative,
		Delegated
	}

	public enum CalendarEmailReplyType
	{
		DoNotSend = 0,
		SendStandard = 1,
		SendCustom = 2
	}

	public enum CalendarEmailStatus
	{
		Tentative = 0,
		Confirmed = 1,
		Cancelled = 2,
	}

	/// <summary>
	/// This contract keeps the default namespace and name, unlike the sales filters; Active |
	/// Closed (0x3) selects both states.
	/// </summary>
	[DataContract]
	[Flags]
	public enum ActivityStatus
	{
		[EnumMember]
		Active = 0x1,
		[EnumMember]
		Closed = 0x2,
	}

	public enum AppointmentShowAsType
	{
		None = 0,
		Private = 1,
		Free = 2,
		Tentative = 3,
		Busy = 4,
		OutOfOffice = 5,
	}
}
