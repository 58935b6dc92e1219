' Resolves who should receive a document for an account, as a mailing address or as an e-mail
' recipient. Each public method first runs one shared SQL query for a contact of the account that
' holds a recipient role for the document type given by boid. If that query finds a contact, it
' replaces the caller's contactId. The synchronous path reads a single value, while the async
' paths read a table and use its first row.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports Nortavex.Business.SalesPurchase.Documents
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Common

Namespace SalesPurchaseBase.Documents

  Public Class DocumentRecipientLoader
    Public Shared Function GetDefaultDocumentRecipientContact(portal As BW2Browser.Portal, ByVal accountId As Long, boid As Long) As Long
      Return portal.GetSQLValue(GetDefaultDocumentRecipientContactQuery(accountId, boid))
    End Function

    ''' <summary>
    ''' A non-zero role contact overrides the caller's choice: contactId 5 with role contact 9 gives
    ''' the address for contact 9.
    ''' </summary>
    Public Shared Function GetDefaultRecipientMailingAddress(portal As BW2Browser.Portal, ByVal accountId As Long, ByVal contactId As Long, companySiteId As Long, boid As Long) As String
      If accountId = 0 Then
        Throw New ArgumentException("accountId")
      End If
      Dim defaultRecipientContactId As Long = GetDefaultDocumentRecipientContact(portal, accountId, boid)
      If defaultRecipientContactId <> 0 Then
        contactId = defaultRecipientContactId
      End If
      Return BusinessSuiteBase.GetMailingAddress(portal, accountId, contactId, companySiteId)
    End Function

    ''' <summary>
    ''' Matches the account's contacts whose recipient role points at a delivery-document-type
    ''' dimension whose Custom1 item equals boid. Several contacts can match, and no order is set.
    ''' </summary>
    Private Shared Function GetDefaultDocumentRecipientContactQuery(accountId As Long, boid As Long) As String
      Return "SELECT AccountContact_ID " & vbCrLf &
        "FROM terpContactsRecipientsRoles" & vbCrLf &
        "INNER JOIN terpAccountsContacts ON ContactRecipientRole_AccountContact_ID = AccountContact_ID" & vbCrLf &
        "INNER JOIN terpDimensions ON Dimension_ID = ContactRecipientRole_DeliveryDocumentType_Dimension_ID" & vbCrLf &
        "WHERE AccountContact_Account_ID = " & accountId & vbCrLf &
        "AND Dimension_Custom1_Item_ID = " & boid
    End Function

    Public Shared Async Function GetDefaultDocumentReceiverContactAsync(portal As BW2Browser.Portal, ByVal accountId As Long, boid As Long) As Task(Of Long)
      ' Only the first row is used. With no match, Nothing becomes 0 for a Long, which callers
      ' read as "no role contact".
      Dim accountReceiverContactId = Await portal.GetTableAsync(GetDefaultDocumentRecipientContactQuery(accountId, boid))
      If accountReceiverContactId.RowCount = 0 Then
        Return Nothing
      End If
      Return accountReceiverContactId.GetValueAsInt64(0, "AccountContact_ID")
    End Function

    Public Shared Async Function GetDefaultEmailRecipientAsync(portal As BW2Browser.Portal, ByVal accountId As Long, ByVal contactId As Long, boid As Long) As Task(Of DocumentRecipientData)
      If accountId = 0 Then
        Throw New ArgumentException("accountId")
      End If
      Dim defaultRecipientContactId As Long = Await GetDefaultDocumentReceiverContactAsync(portal, accountId, boid)
      ' For a Long, comparing with Nothing is the same as comparing with 0.
      If defaultRecipientContactId <> Nothing Then
        contactId = defaultRecipientContactId
      End If
      Dim emailAddressesService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.IEmailAddressService)()
      Dim emailAddress As String = String.Empty
      ' The contact's address is preferred; with no contact or an empty result, the account's own
      ' address is used. The returned data holds the contact actually chosen.
      If contactId <> 0 Then emailAddress = emailAddressesService.GetItemEmailAddress(contactId)
      If String.IsNullOrEmpty(emailAddress) Then emailAddress = emailAddressesService.GetItemEmailAddress(accountId)
      Return New DocumentRecipientData(accountId, contactId, emailAddress)
    End Function

    Public Shared Async Function GetDefaultRecipientMailingAddressAsync(portal As BW2Browser.Portal, ByVal accountId As Long, ByVal contactId As Long, companySiteId As Long, boid As Long) As Task(Of String)
      If accountId = 0 Then
        Throw New ArgumentException("accountId")
      End If
      Dim defaultRecipientContactId As Long = Await GetDefaultDocumentReceiverContactAsync(portal, accountId, boid)
      If defaultRecipientContactId <> Nothing Then
        contactId = defaultRecipientContactId
      End If
      Return BusinessSuiteBase.GetMailingAddress(portal, accountId, contactId, companySiteId)
    End Function
  End Class

  Public Class DocumentRecipientData
    Public AccountId As Long
    Public AccountContactId As Long
    Public EmailAddress As String

    Public Sub New(ByVal AccountId As Long, ByVal AccountContactId As Long, EmailAddress As String)
      Me.AccountId = AccountId
      Me.AccountContactId = AccountContactId
      Me.EmailAddress = EmailAddress
    End Sub
  End Class
End Namespace
