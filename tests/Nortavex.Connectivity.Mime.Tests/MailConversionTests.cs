/*
 * Round-trips a plain-text mail through EmailConverter without a database. The constructor starts
 * a login and maps the five priority dimensions to ids 501 to 505. Item builds a bare Email by
 * reflection, holding only the named properties. The test hands that item out through a mocked
 * builder, checks the imported values and the SaveToDBScript call on the mocked storage, then
 * writes the item back with ConvertToBytes and parses the result with MailBee.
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
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;
using DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum;
using BS = Nortavex.Business.Constants;

namespace Nortavex.Connectivity.Mime.Tests
{
	/// <summary>A MIME mail read into an activity e-mail, and an activity e-mail written as MIME.</summary>
	public class MailConversionTests
	{
		/// <summary>
		/// Reaches members of any visibility, instance or static, for the reflective item setup.
		/// </summary>
		private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

		/// <summary>
		/// Properties the Email item gets. Runtime_Cc and Runtime_Bcc sit beside the stored columns
		/// and receive the copy recipients.
		/// </summary>
		private static readonly string[] EmailFields =
		{
			"Activity_Subject", "Activity_Priority_Dimension_ID", "Activity3_MDNResponseStatus", "Activity_Flag_Dimension_ID",
			"Activity_Keywords", "Activity_DateStart", "Activity_TID", "Activity_Headers", "Activity_UID", "Activity_From",
			"Activity_To", "Runtime_Cc", "Runtime_Bcc", "Activity3_Signature", "Activity3_Decrypted", "Activity_Remarks",
			"Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Team_ID", "Activity3_RequiresMDN", "Activity3_DeliverAsPrivate", "Activity_EmbeddedPictures_Document_ID",
		};

		public MailConversionTests()
		{
			var portal = LoggedInPortal.Begin();
			// As the explorer sets it when the user logs in: attachments are documents.
			portal.Application.FileManager.AttachmentManager = new OblaTec.BusinessSuite.Documents.DocumentAttachmentManager(portal);
			// Gives each priority dimension guid an id, so that priorities can be resolved to ids.
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityNormal.Guid, 501);
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityHigh.Guid, 502);
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityLow.Guid, 503);
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityVeryHigh.Guid, 504);
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityVeryLow.Guid, 505);
		}

		/// <summary>
		/// Creates the item without running any constructor. It then sets by hand the private
		/// fields the properties need: the collection, portal, application, invalid-property
		/// tables, attachments, and a business object info with ID 1.
		/// </summary>
		internal static T Item<T>(string[] names) where T : BusinessItem
		{
			var item = (T)FormatterServices.GetUninitializedObject(typeof(T));
			var properties = (BusinessProperties)Activator.CreateInstance(typeof(BusinessProperties), Any, null,
				new object[] { Portal.CurrentInstance, item }, null);
			LoggedInPortal.SetField(item, "_m_Properties", properties);
			LoggedInPortal.SetField(item, "_m_Portal", Portal.CurrentInstance);
			LoggedInPortal.SetField(item, "_m_App", Portal.CurrentInstance.Application);
			LoggedInPortal.SetField(item, "m_InvalidProperties", new Hashtable());
			LoggedInPortal.SetField(item, "m_InvalidProperyList", new ArrayList());
			// The Attachments collection is built through its non-public constructor with the item
			// as owner.
			LoggedInPortal.SetField(item, "m_AttachmentsColl", Activator.CreateInstance(typeof(Attachments), Any, null, new object[] { item }, null));
			var boi = FormatterServices.GetUninitializedObject(typeof(OblaTec.BW2Browser.Infos.BusinessObjectInfo));
			LoggedInPortal.SetField(boi, "m_ID", 1L);
			LoggedInPortal.SetField(item, "_m_BusinessObjectInfo", boi);
			// The type is picked by the first rule the name matches: _ID or MDNResponseStatus
			// gives integer; Date, Dt or RecurrenceId gives date; Requires, Deliver or IsAllDay
			// gives boolean; anything else is string. So Activity3_RequiresMDN is boolean and
			// Activity_DateStart is a date.
			foreach (var name in names)
				properties.Add(name, name.EndsWith("_ID") || name.EndsWith("MDNResponseStatus") ? DataType.tInteger
					: name.Contains("Date") || name.Contains("Dt") || name.EndsWith("RecurrenceId") ? DataType.tDate
					: name.Contains("Requires") || name.Contains("Deliver") || name.Contains("IsAllDay") ? DataType.tBoolean : DataType.tString);
			return item;
		}

		[Fact]
		public void MimeMailBecomesAnActivityEmailAndBack()
		{
			// The Importance: high header and the Message-ID are the values traced into priority
			// and UID.
			var mime = "From: Anna Meier <anna@example.org>\r\nTo: bob@example.org, carl@example.org\r\nCc: dora@example.org\r\n" +
				"Subject: Offer 2026\r\nMessage-ID: <abc.123@example.org>\r\nImportance: high\r\nThread-Topic: Offer 2026\r\n" +
				"MIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nHello Bob,\r\nthe offer is attached.\r\n";
			var email = Item<Email>(EmailFields);
			var builder = new Mock<IEmailBuilder>();
			// Adds IMailBeeBuilder to the mock, so casting the builder to that interface succeeds.
			builder.As<IMailBeeBuilder>();
			builder.Setup(x => x.CreateBusinessItem()).Returns(email);
			var storage = new Mock<IConverterPortalStorage>();

			new EmailConverter().ConvertToBusinessItemAndSave(builder.Object, storage.Object, Encoding.UTF8.GetBytes(mime), 7);

			storage.Verify(x => x.SaveToDBScript(email));
			Assert.Equal("Offer 2026", email.Properties["Activity_Subject"].ValueAsString);
			Assert.Equal("anna@example.org", email.Properties["Activity_From"].ValueAsString);
			// Several To addresses come back joined with "; ", and the UID is the Message-ID
			// without its angle brackets.
			Assert.Equal("bob@example.org; carl@example.org", email.Properties["Activity_To"].ValueAsString);
			Assert.Equal("dora@example.org", email.Properties["Runtime_Cc"].ValueAsString);
			Assert.Equal("abc.123@example.org", email.Properties["Activity_UID"].ValueAsString);
			Assert.Equal(BS.Common.Dimensions.PriorityHigh.Id, email.Properties["Activity_Priority_Dimension_ID"].ValueAsInt64);
			Assert.Contains("the offer is attached.", email.Properties["Activity_Remarks"].ValueAsString);

			var back = new MailMessage();
			// Writing back puts the angle brackets back on the Message-ID and restores both To
			// addresses and high importance.
			back.LoadMessage(new EmailConverter().ConvertToBytes(email));
			Assert.Equal("Offer 2026", back.Subject);
			Assert.Equal("<abc.123@example.org>", back.MessageID);
			Assert.Equal("anna@example.org", back.From.Email);
			Assert.Equal(2, back.To.Count);
			Assert.Equal(MailPriority.High, back.Importance);
			Assert.Contains("the offer is attached.", back.BodyPlainText);
		}
	}
}
