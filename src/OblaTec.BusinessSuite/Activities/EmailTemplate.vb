' Email template that adds an action for inserting an external input into the HTML body, reachable
' from the menu, the editor's context menu and the toolbar. The sender list is filled from the
' active, sendable email accounts of the assigned person, or of the team when no person is set.
' Embedded pictures are loaded lazily from a picture document, can be replaced through
' IRichContentItem, and are rewritten on save only when the body changed. Before save, it asks the
' editor to push the body first. A shared delete handler removes the picture document on a hard
' delete.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Accounts.Search
Imports Nortavex.Business
Imports System.ComponentModel

Namespace Activities
	Public Class EmailTemplate
		Inherits ActivityTemplate 
		Implements IRichContentItem
		
		''' <summary>
		''' One key is shared by the menu entry, the context menu item, the toolbar lookup and click
		''' dispatch.
		''' </summary>
		Private Const InsertExternalInputAction As String = "InsertExternalInputAction"

	#Region "IRichContentItem"
		Public Event PropertyNeedsData As IRichContentItem.PropertyNeedsDataEventHandler Implements IRichContentItem.PropertyNeedsData

		''' <summary>
		''' Nothing means not loaded yet. Pictures fills it, SetEmbeddedImages replaces it, and
		''' OnSaveInternal writes pictures only when it is not Nothing.
		''' </summary>
		Protected m_Pictures As Dictionary(Of String, Byte()) = Nothing
		''' <summary>
		''' This flag makes OnSaveInternal leave the stored picture document alone, so a failed or
		''' partial load never overwrites it.
		''' </summary>
		Private m_PicturesLoadFailed As Boolean = False

		''' <summary>
		''' The cache is created before loading, so a failed load is not retried: later calls get
		''' the same empty or partly filled dictionary, and the failure flag stays set. A template
		''' without a picture document gets an empty dictionary and no flag.
		''' </summary>
		Public ReadOnly Property Pictures() As Dictionary(Of String, Byte())
			Get
				If m_Pictures Is Nothing Then
					m_Pictures = New Dictionary(Of String, Byte())

					Dim EmbeddedPicturesID As Int64 = Properties("ActivityTemplate_EmbeddedPictures_Document_ID").Value
					If EmbeddedPicturesID <> 0 Then
						Try
							Dim EmbeddedPictures As Dictionary(Of String, Byte()) = ActivityBase.LoadPictureAttachment(EmbeddedPicturesID)

							For Each embeddedPicture As KeyValuePair(Of String, Byte()) In EmbeddedPictures
								' A duplicate key throws here, and the failure is logged and
								' flagged like any other.
								m_Pictures.Add(embeddedPicture.Key, embeddedPicture.Value)
							Next
						Catch ex As Exception
							m_PicturesLoadFailed = True
							Portal.Trace.Log(ex, Me)
						End Try
					End If
				End If
				Return m_Pictures
			End Get
		End Property
#End Region

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			
			' The action is registered at creation, so html_OnFillToolbar can find it through
			' KeyExists.
			Menus.Add(InsertExternalInputAction, InsertExternalInputAction, "GenStatusWaitForComplete", "")
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			' The editor events are hooked only when the remarks control is a text editor.
			Dim c As OblaTec.BW2Browser.Forms.Control = Me.Properties("ActivityTemplate_Remarks").FindControl()
			If c IsNot Nothing AndAlso TypeOf c Is Nortavex.Controls.TextEditorControl Then
				Dim htmlEditor As Nortavex.Controls.TextEditorControl = CType(c, Nortavex.Controls.TextEditorControl)

				AddHandler htmlEditor.OnConfigureContextMenu, AddressOf htmlEditor_OnConfigureContextMenuHandler

				AddHandler htmlEditor.OnFillToolbar, AddressOf html_OnFillToolbar
			End If

			Try
				' A failure while filling the sender list is logged, so the layout still
				' completes.
				FillSenderList()
			Catch ex As Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End Sub

		Private Sub htmlEditor_OnConfigureContextMenuHandler(editor As Nortavex.Controls.TextEditorControlBase)
			editor.AddSeparator()
			editor.AddContextMenuItem(InsertExternalInputAction, InsertExternalInputAction, "", "GenStatusWaitForComplete", AddressOf OnMenuItemClickInternal)
		End Sub

		Private Sub html_OnFillToolbar(Toolbar As OblaTec.BW2Browser.Controls.ToolBar)
			If Menus.KeyExists(InsertExternalInputAction) Then
				' The new button is placed right after the text block button, and is not added
				' when that button is missing. Example: if the text block button is at position 4,
				' the new one goes to 5.
				Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Toolbar.Item("InsertTextBlock")
				If mi IsNot Nothing Then
					Dim pos As Integer = Toolbar.GetPosition(mi, 0) + 1
					Toolbar.AddAtPosition(Me.Menus.Item(InsertExternalInputAction), pos, False, 0)
				End If
			End If
		End Sub

		Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClick(Key, button)

			If Key = InsertExternalInputAction Then
				Dim externalInputId As Int64 = Browse("cd659374-cdca-42f6-a487-e292118c4c43", 0, "", "", Nothing)
				' A zero from Browse is treated as nothing chosen.
				If externalInputId <> 0 Then
					Dim c As OblaTec.BW2Browser.Forms.Control = Me.Properties("ActivityTemplate_Remarks").FindControl()
					If c IsNot Nothing AndAlso TypeOf c Is Nortavex.Controls.TextEditorControl Then
						Dim htmlEditor As Nortavex.Controls.HTMLTextEditorControl = DirectCast(c, Nortavex.Controls.HTMLTextEditorControl)

						Dim externalInput As ExternalInputAction = DirectCast(OpenItem(externalInputId), ExternalInputAction)

						' Source mode inserts the HTML as raw text, and Editor mode inserts it as
						' markup at the caret. Any other mode inserts nothing.
						If htmlEditor.Mode = Nortavex.Controls.HTMLTextEditorControl.ControlMode.SourceEditor Then
							htmlEditor.InsertText(externalInput.GetHtml(0))
						ElseIf htmlEditor.Mode = Nortavex.Controls.HTMLTextEditorControl.ControlMode.Editor Then
							htmlEditor.InsertHTML(externalInput.GetHtml(0), Nortavex.Controls.HTMLTextEditorControl.InsertPosition.Current)
						End If
					End If
				End If
			End If
		End Sub

		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			
			Select Case sender.Name
				Case "ActivityTemplate_AssignedTo_Personnel_ID"
					FillSenderList()
				Case "ActivityTemplate_AssignedTo_Team_ID"
					' A team change refreshes senders only when no person is set, because
					' FillSenderList prefers the person.
					If Properties("ActivityTemplate_AssignedTo_Personnel_ID").IsEmpty Then
						FillSenderList()
					End If
			End Select
		End Sub
		
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			'Ensure that the Remarks are captured
			OnPropertyNeedsData("ActivityTemplate_Remarks")
			MyBase.OnBeforeSave(Cancel)
		End Sub
		
		''' <summary>
		''' It rebuilds the strict From list and defaults an empty From to the first entry.
		''' </summary>
		Protected Overridable Sub FillSenderList()
			Dim SystemListItems As New ListItems(False)
			Dim i As Integer
			
			Dim personnelId As Long = 0
			' When no person is set, the team ID is used in the same role.
			If Properties("ActivityTemplate_AssignedTo_Personnel_ID").IsEmpty Then
				personnelId = CLng(Properties("ActivityTemplate_AssignedTo_Team_ID").Value)
			Else
				personnelId = CLng(Properties("ActivityTemplate_AssignedTo_Personnel_ID").Value)
			End If
			
			' The query lists active accounts that can send, owned by the ID or by a team it
			' belongs to. Order is the default account first, then own accounts, then by address.
			' Example: person 7 with default b@, own a@ and team c@ gives b@, a@, c@.
			Dim Table As Table = GetTable( _
			"SELECT EmailAccount_Email, EmailAccount_ID, EmailAccount_Template, " & _
			"TemplateText = CASE WHEN EmailAccount_Template=0 THEN '' ELSE EmailAccount_TemplateText END, " & _
			"Pers = CASE WHEN EmailAccount_Item_ID=" & personnelId & " THEN 1 ELSE 0 END," & _
			"Pref = CASE WHEN EmailAccount_ID = Personnel_Default_EmailAccount_ID THEN 1 ELSE 0 END " & _
			"FROM terpEmailAccounts " & _
			"LEFT OUTER JOIN terpPersonnels ON Personnel_ID=" & personnelId & " " & _
			"WHERE EmailAccount_Active = 1 " & _
			"AND EmailAccount_ReceiveOnly=0 AND (EmailAccount_Item_ID=" & personnelId & " OR EmailAccount_Item_ID IN (SELECT TeamMember_Team_ID FROM terpTeamsMembers WHERE TeamMember_Personnel_ID = " & personnelId & ")) " & _
			"ORDER BY Pref DESC,Pers DESC, EmailAccount_Email ASC")
			
			If Table.RowCount <= 0 Then
				' When no account is found, a single blank entry keeps an empty From valid in the
				' strict list.
				SystemListItems.Add("", "")
			Else
				For i = 0 To Table.RowCount - 1
					' Column 0 is the address, used as both key and text.
					SystemListItems.Add(CStr(Table.GetValue(i, 0)), CStr(Table.GetValue(i, 0)))
				Next
			End If
			
			With Properties("ActivityTemplate_From")
				.ListItems = SystemListItems
				.ListStrict = True
				' An existing From value is kept. Only an empty one takes the first entry.
				If .ListItems.Count > 0 AndAlso CStr(.Value) = "" Then
					.Value = CStr(.ListItems(0).Key)
				End If
			End With
		End Sub

		
		Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
			' Pictures are rewritten only when the body changed and the pictures were loaded
			' without error or set. Otherwise the stored picture document is kept as it is.
			If Properties.Exists("ActivityTemplate_EmbeddedPictures_Document_ID") AndAlso Properties("ActivityTemplate_Remarks").HasChanged AndAlso m_Pictures IsNot Nothing AndAlso Not m_PicturesLoadFailed Then
				Dim EmbeddedPicturesID As Int64 = Properties("ActivityTemplate_EmbeddedPictures_Document_ID").Value
				Dim SQLRef As String

				' The old picture document is deleted unchecked, with its type ID looked up by
				' GUID.
				If EmbeddedPicturesID <> 0 Then
					Dim OldFunctionPictureTypeId As Int64 = Portal.GetItemIDbyGUID("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8")
					dbs.AddDeleteItemUnchecked(EmbeddedPicturesID, OldFunctionPictureTypeId)
				End If
				' The reference stays NULL when no pictures remain, which clears the link.
				SQLRef = "NULL"

				Dim documentGuid As String = Nothing
				If m_Pictures.Count > 0 Then
					documentGuid = ActivityBase.SavePictureAttachment(dbs, m_Pictures)
					' The resolver string points to the document created earlier in the same
					' script.
					SQLRef = ResolveID.GetResolverString(dbs, documentGuid)
				End If

				If ID <> 0 Then
					dbs.AddSQL("UPDATE terpActivitiesTemplates SET ActivityTemplate_EmbeddedPictures_Document_ID = " & SQLRef & " WHERE ActivityTemplate_ID = " & ID)
				Else
					' An unsaved template (ID 0) refers to its own row by resolving its GUID.
					dbs.AddSQL("UPDATE terpActivitiesTemplates SET ActivityTemplate_EmbeddedPictures_Document_ID = " & SQLRef & " WHERE ActivityTemplate_ID = " & ResolveID.GetResolverString(dbs, GUID))
				End If

				' The resolver entry gives the property the new document's ID, or Nothing when no
				' pictures are left.
				If documentGuid IsNot Nothing Then
					propertyResolver("ActivityTemplate_EmbeddedPictures_Document_ID") = New ResolveID(New Nortavex.ObjectModel.ItemUniqueId(documentGuid))
				Else
					propertyResolver("ActivityTemplate_EmbeddedPictures_Document_ID") = New ResolveConstant(Nothing)
				End If
			End If

			' The base save runs after the picture statements have been queued in the script.
			MyBase.OnSaveInternal(dbs, propertyResolver)
		End Sub
		
		Public Shared Sub OnDeleteItem(ItemID As Int64, BOI As BusinessObjectInfo, DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
			' Unchecked deletions skip all of this.
			If DeleteInfo.IsDeletingUnchecked = False Then
				If DeleteInfo.HardDelete Then
					' A random suffix keeps the result-set name apart when several deletions share
					' one script.
					Dim idString As String = System.Guid.NewGuid().ToString()
					Dim inlineFunctionPictureTypeId As Int64 = DeleteInfo.Portal.GetItemIDbyGUID("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8")

					DeleteInfo.BeforeDeleteDBScript.AddSelect("InlinePics_" & idString,
					"SELECT ActivityTemplate_EmbeddedPictures_Document_ID " &
					"FROM terpActivitiesTemplates " &
					"WHERE ActivityTemplate_ID=" & ItemID &
					" AND (ActivityTemplate_EmbeddedPictures_Document_ID IS NOT NULL AND ActivityTemplate_EmbeddedPictures_Document_ID <> 0)")

					' The picture document is deleted only when the select found a non-empty link.
					DeleteInfo.BeforeDeleteDBScript.AddIf(OblaTec.BW2Global.DBCondition.NonEmpty, "InlinePics_" & idString)
					DeleteInfo.BeforeDeleteDBScript.AddDeleteItemsUnchecked("SELECT [{ResultSet.InlinePics_" & idString & ".ActivityTemplate_EmbeddedPictures_Document_ID}]", inlineFunctionPictureTypeId)

					DeleteInfo.BeforeDeleteDBScript.AddEndIf()
				Else
					' A soft delete calls IsForceDelete only in an interactive application.
					If DeleteInfo.Portal.Application.Interactive Then
						DeleteInfo.IsForceDelete(ItemID)
					End If
				End If
			End If
		End Sub
		
		Protected Overrides ReadOnly Property GeneratedBusinessObjectGuid() As String
			Get
				Return Nortavex.Business.Constants.Activities.Objects.Email.Guid
			End Get
		End Property
		
		Protected Sub OnPropertyNeedsData(propertyName As String)
			RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(propertyName))
		End Sub

		''' <summary>
		''' Searches the property and returns a list of embedded images
		''' </summary>
		Public Function GetEmbeddedImages(propertyName As String) As Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
			' A copy is returned, so callers cannot change the cache. Reading Pictures triggers
			' the lazy load, and propertyName is not used.
			Return New Dictionary(Of String, Byte())(Pictures)
		End Function

		''' <summary>
		''' Replaces the embedded images with a new list of images. Old images will be discarded
		''' </summary>
		Public Sub SetEmbeddedImages(propertyName As String, images As Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
			' The given dictionary is stored as is. Passing Nothing puts the state back to not
			' loaded, so the next save leaves the pictures alone.
			m_Pictures = images
		End Sub

		''' <summary>
		''' Indicate if we should inject back the images in the actual html when we called GetEmbeddedImages above
		''' </summary>
		Public Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
			Return False
		End Function

		''' <summary>
		''' Indicate if we want that the enforce a re-inline of css styling when setting the columns
		''' </summary>
		Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
			Return False
		End Function
	End Class
End Namespace
