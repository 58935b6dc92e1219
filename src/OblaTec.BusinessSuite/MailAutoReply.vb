' Sends at most one automatic reply per mail account and sender address, and records on the
' received mail that a reply went out. CheckAndCreateAutoReplyMail finds the account belonging to
' a recipient and address and, if its auto-reply flag is set, calls CreateAutoReplyMail with the
' caller's script. That method commits the reply mail and a record of the replied-to address in
' one transaction of its own. It then adds an action entry for the received mail, either to the
' caller's script or to a script it runs itself.
Imports OblaTec.BW2Browser
Imports Nortavex.Diagnostics.Extensions
Imports Nortavex.Business
Imports Nortavex.Controls
Imports OblaTec.BW2Global
Imports System.Globalization

Public NotInheritable Class MailAutoReply
	Shared ReadOnly Trace As New TraceSource("Connectivity.Mail")

	Public Sub New()
	End Sub

       Shared Sub CheckAndCreateAutoReplyMail(p As Portal, recipientId As Long, emailAddress As String,
                                              emailReplyToAddress As String,
                                              receivedMailSubject As String, receivedMailGuid As String, dbs As Database.DBScript)

		' The account address is compared in lower case on both sides, so the match ignores letter
		' case; when no account row comes back, only a warning is traced and no reply is made.
		Dim sql = "SELECT EmailAccount_AutoReply, EmailAccount_ID"
		sql &= " FROM terpEmailAccounts WHERE EmailAccount_Item_ID = " & recipientId
		sql &= " AND LOWER(EmailAccount_Email) = " & CDBStr(emailAddress.ToLower(CultureInfo.InvariantCulture))

		Dim row = p.GetSQLTableRow(sql)

		If row.Length > 0 Then
			Dim autoReply = CBool(row(0))
			If autoReply Then
				Dim emailAccountId = CLng(row(1))
				CreateAutoReplyMail(p, emailAccountId, emailReplyToAddress, receivedMailSubject, receivedMailGuid, dbs)
			End If
		Else
			Trace.Warning1(String.Format("Failed to check autoreply for email account [{0}] and recipient id [{1}] while processing email [{2}] from [{3}]. Email account has not been found.", emailAddress, recipientId, receivedMailSubject, emailReplyToAddress))
		End If
	End Sub

       Shared Sub CreateAutoReplyMail(p As Portal, emailAccountId As Long, emailReplyToAddress As String, receivedEmailSubject As String,
                                      receivedEmailGuid As String,
                   externalDbs As Database.DBScript)

		If emailAccountId = 0 Then
			Throw New ArgumentException("emailAccountId")
		End If

		Dim sql(1) As String
		' Reply addresses are stored and compared in lower case. Any existing row for this account
		' and address means a reply was already sent, and the method returns without doing
		' anything else.
		sql(0) = "SELECT EmailAutoReply_EmailAccount_ID FROM terpEmailsAutoReplies WHERE EmailAutoReply_EmailAccount_ID = " & emailAccountId & " AND EmailAutoReply_EmailAddress = " & CDBStr(emailReplyToAddress.ToLower(CultureInfo.InvariantCulture))
		sql(1) = "SELECT EmailAccount_Email, EmailAccount_AutoReply, EmailAccount_AutoReplyText, EmailAccount_Private_Dimension_ID, EmailAccount_Item_ID, EmailAccount_Item_BOID FROM terpEmailAccounts WHERE EmailAccount_ID = " & emailAccountId

		Dim results = p.GetTablesNoCacheUpdate(sql)

		If results(0).RowCount > 0 Then
			' email reply has been already send
			Exit Sub
		End If

		With results(1)
			Dim isAutoReplyEnabled = CBool(.GetValue("EmailAccount_AutoReply"))
			' The flag is checked again on the freshly read row; an account whose auto-reply is
			' switched off raises InvalidOperationException instead of replying.
			If Not isAutoReplyEnabled Then
				Throw New InvalidOperationException(String.Format("Autoreply is called for an email account with deactivated autoreply flag"))
			End If

			Dim emailAddress = CStr(.GetValue("EmailAccount_Email"))

			p.Trace.Log("Generating Auto-Reply for " & emailAddress)
			Dim text = CStr(.GetValue("EmailAccount_AutoReplyText"))
			' Empty or missing reply text falls back to a fixed English sentence.
			If String.IsNullOrEmpty(text) Then
				text = "This is an automatic reply."
			End If
			Dim recipientId = CLng(.GetValue("EmailAccount_Item_ID"))
			Dim recipientBoid = CLng(.GetValue("EmailAccount_Item_BOID"))
			Dim priv = CLng(.GetValue("EmailAccount_Private_Dimension_ID"))

			' The dedupe row and the reply mail share one transaction in this script, which is
			' executed here independently of externalDbs.
			Using dbs = p.CreateDBScript()
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()

				dbs.AddSQL("INSERT INTO terpEmailsAutoReplies (" &
							 "EmailAutoReply_EmailAccount_ID, " &
							 "EmailAutoReply_EmailAddress) " &
							 "VALUES (" &
							 emailAccountId & ",@1)", emailReplyToAddress.ToLower(CultureInfo.InvariantCulture))

				Dim newMail = CType(p.CreateItem(Constants.Activities.Objects.Email.Guid, True), Activities.EmailBase)
				' A recipient whose object type equals the item looked up by this fixed GUID is
				' assigned through the team field; any other recipient is assigned as personnel.
				If recipientBoid = p.GetItemIDbyGUID("a4c1dd60-bc8d-4b51-b832-22b7a4b50101") Then
					newMail.Properties("Activity_AssignedTo_Team_ID").Value = recipientId
				Else
					newMail.Properties("Activity_AssignedTo_Personnel_ID").Value = recipientId
				End If
				newMail.Properties("Activity_To").Value = emailReplyToAddress
				newMail.Properties("Activity_From").Value = emailAddress
                   ' The subject is the recipient's registry prefix, a space, then the received
                   ' subject.
                   newMail.Properties("Activity_Subject").Value = p.GetUserRegistryEntryValue(Constants.Activities.Registry.EmailAutoReplyPrefix.Guid, recipientId) & " " & receivedEmailSubject
				' ExtractInlinePictures receives the new mail's Pictures collection, and its
				' result is stored as the remarks.
				newMail.Properties("Activity_Remarks").Value = FormattedTextConverter.ExtractInlinePictures(text, newMail.Pictures)

				If priv <> 0 Then newMail.Properties("Activity_Private_Dimension_ID").Value = priv

				newMail.SendEmail(dbs)
				dbs.Execute()
			End Using

			' When externalDbs is given, the action entry is only added to that script, which the
			' caller then executes and disposes. Otherwise a new transactional script is created,
			' executed and disposed here.
			Dim actionDbs As Database.DBScript = externalDbs
			Try
				If actionDbs Is Nothing Then
					actionDbs = p.CreateDBScript()
					actionDbs.AddBeginTransaction()
					actionDbs.AddCommitAllTransactionsOnExecute()
				End If
				' The insert runs only if the received mail's item is found by its GUID; its
				' Item_ID is taken from the MailItem result set through the placeholder.
				actionDbs.AddSelect("MailItem", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid=" & CDBStr(receivedEmailGuid))
				actionDbs.AddIf(DBCondition.NonEmpty, "MailItem")
				actionDbs.AddSQL("INSERT INTO tbw2ItemsActions (" &
						"ItemAction_Item_ID, " &
							  "ItemAction_Session_ID, " &
							  "ItemAction_ActionGuid, " &
							  "ItemAction_Open_Item_ID" &
							  " ) VALUES ( [{ResultSet.MailItem.Item_ID}], " &
							  p.SessionID & ", 'AutoReplySent', NULL )")
				actionDbs.AddEndIf()

				If externalDbs Is Nothing Then
					actionDbs.Execute()
				End If

			Finally
				If externalDbs Is Nothing Then
					actionDbs.Dispose()
				End If
			End Try
		End With
	End Sub

End Class
