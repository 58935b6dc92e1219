/*
 * Feeds a raw MIME mail through EmailConverter with a copy-recipient builder and checks the
 * outgoing e-mail it fills in, then checks how the builder helper picks the privacy dimension. The
 * Email item is made without running its constructor. Its property collection, portal reference
 * and validation lists are set by reflection, and every property the converter writes is declared
 * with a type. LoggedInPortal sets up the portal, and Known maps dimension and object GUIDs to the
 * IDs the assertions expect. Saving goes to a mocked storage, which must have received the item.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using MailBee.Mime;
using Moq;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Connectivity.Mime.Mail;
using Nortavex.Connector.Portal.EmailBuilders;
using Nortavex.Connector.Portal.Settings;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;
using BS = Nortavex.Business.Constants;
using DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum;

namespace Nortavex.Connector.Portal.Tests
{
	/// <summary>A received mail turned into the outgoing copy for a copy recipient.</summary>
	public class CopyRecipientEmailTests
	{
		/// <summary>
		/// Reaches private and static members of the portal types by reflection.
		/// </summary>
		private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

		/// <summary>
		/// Each property the converter reads or writes must be declared here. NewEmail derives each
		/// one's data type from its name.
		/// </summary>
		private static readonly string[] EmailFields =
		{
			"Activity_Subject", "Activity_Priority_Dimension_ID", "Activity3_MDNResponseStatus", "Activity_Flag_Dimension_ID",
			"Activity_Keywords", "Activity_DateStart", "Activity_TID", "Activity_Headers", "Activity_UID", "Activity_From",
			"Activity_To", "Runtime_Cc", "Runtime_Bcc", "Activity3_Signature", "Activity3_Decrypted", "Activity_Remarks",
			"Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Team_ID", "Activity_AssignedFrom_Personnel_ID",
			"Activity_Private_Dimension_ID", "Activity_Icon_Dimension_ID", "Activity_Status_Dimension_ID",
			"Activity_ReceivedBy_EmailAccount_ID",
		};

		/// <summary>The builder on an e-mail item as the portal creates it (no server holds the item definitions here).</summary>
		private class Builder : SendToCopyRecipientEmailBuilder
		{
			private readonly Email created;

			public Builder(EmailAccount account, Email created) : base("copy@example.org", account)
			{
				this.created = created;
			}

			/// <summary>
			/// Hands out the prepared item after Assign instead of creating a new one, so the test
			/// can inspect what the converter wrote into it.
			/// </summary>
			public override Email CreateBusinessItem()
			{
				Assign(created);
				return created;
			}
		}

		private static Email NewEmail()
		{
			// GetUninitializedObject runs no constructor, so every field the item relies on is set
			// by hand below.
			var item = (Email)FormatterServices.GetUninitializedObject(typeof(Email));
			var properties = (BusinessProperties)Activator.CreateInstance(typeof(BusinessProperties), Any, null,
				new object[] { OblaTec.BW2Browser.Portal.CurrentInstance, item }, null);
			LoggedInPortal.SetField(item, "_m_Properties", properties);
			LoggedInPortal.SetField(item, "_m_Portal", OblaTec.BW2Browser.Portal.CurrentInstance);
			LoggedInPortal.SetField(item, "m_InvalidProperties", new Hashtable());
			LoggedInPortal.SetField(item, "m_InvalidProperyList", new ArrayList());
			foreach (var name in EmailFields)
				properties.Add(name, name.EndsWith("_ID") || name.EndsWith("MDNResponseStatus") ? DataType.tInteger
					: name.Contains("Date") ? DataType.tDate : DataType.tString);
			return item;
		}

		[Fact]
		public void ReceivedMailBecomesTheCopyRecipientsOutgoingEmail()
		{
			var portal = LoggedInPortal.Begin();
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityNormal.Guid, 501);
			LoggedInPortal.Known(BS.Common.Dimensions.SecurityPrivate.Guid, 511);
			LoggedInPortal.Known(BS.Activities.Dimensions.EmailIconOutbox.Guid, 521);
			LoggedInPortal.Known(BS.Activities.Dimensions.EmailStatusToBeSent.Guid, 522);
			LoggedInPortal.Known(BS.Organization.Objects.Team.Guid, 900);
			((Hashtable)typeof(OblaTec.BW2Browser.Portal).GetField("m_BOIDCache", Any).GetValue(portal))[31L] = 800L;
			var mime = "From: anna@example.org\r\nTo: sales@example.org\r\nCc: dora@example.org\r\nSubject: Order 17\r\n" +
				"Sensitivity: Private\r\nMIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nPlease confirm.\r\n";
			var email = NewEmail();
			// Account ID 7 equals the last argument passed to the converter and the expected
			// ReceivedBy value.
			var account = new EmailAccount { Id = 7, ItemId = 31, Email = "sales@example.org", EmailPrivateId = 0 };
			var storage = new Mock<IConverterPortalStorage>();

			new EmailConverter().ConvertToBusinessItemAndSave(new Builder(account, email), storage.Object, Encoding.UTF8.GetBytes(mime), 7);

			// The item must have reached the storage's save script.
			storage.Verify(x => x.SaveToDBScript(email));
			Assert.Equal("sales@example.org", email.Properties["Activity_From"].ValueAsString);
			// The copy goes only to the builder's recipient, with the account's address as sender,
			// and the original Cc is left empty.
			Assert.Equal("copy@example.org", email.Properties["Activity_To"].ValueAsString);
			Assert.True(email.Properties["Runtime_Cc"].IsEmpty);
			Assert.Equal("Order 17", email.Properties["Activity_Subject"].ValueAsString);
			Assert.Equal(521L, email.Properties["Activity_Icon_Dimension_ID"].ValueAsInt64);
			Assert.Equal(522L, email.Properties["Activity_Status_Dimension_ID"].ValueAsInt64);
			Assert.Equal(7L, email.Properties["Activity_ReceivedBy_EmailAccount_ID"].ValueAsInt64);
			// The assigned personnel ID is expected to equal the account's ItemId, 31.
			Assert.Equal(31L, email.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64);
			// A private mail stays private whatever the account's own setting.
			Assert.Equal(511L, email.Properties["Activity_Private_Dimension_ID"].ValueAsInt64);
		}
	
		/// <summary>Normal mail takes the account's setting; a team assignment wins over any sensitivity.</summary>
		[Fact]
		public void PrivacyOfABuiltEmail()
		{
			LoggedInPortal.Begin();
			LoggedInPortal.Known(BS.Common.Dimensions.SecurityPrivate.Guid, 511);
			LoggedInPortal.Known(BS.Common.Dimensions.SecurityTeam.Guid, 512);
			// With Normal sensitivity and false, the passed ID 42 is returned unchanged. With
			// true, the team dimension 512 is returned even for a Private mail.
			Assert.Equal(42L, EmailBuilderHelper.GetActivityPrivateDimensionId(MailSensitivity.Normal, false, 42));
			Assert.Equal(512L, EmailBuilderHelper.GetActivityPrivateDimensionId(MailSensitivity.Private, true, 42));
		}
	}
}
