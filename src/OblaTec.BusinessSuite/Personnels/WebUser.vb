' Extends a business item with an authentication principal and its user details, held in runtime
' properties added on creation. On open, OnOpenItemInternal queues the principal query and
' OnAfterOpen copies its row into those properties, while PrincipalId can also load the id on
' demand. On save, OnBeforeSave checks the licensed count of active users, then OnSaveInternal
' adds SQL to the same script to either insert a principal with details or update the existing
' ones. Deleting removes the detail and principal rows, and closing warns when permissions in the
' restricted roles lack an account.
Imports OblaTec.BW2Browser.Accounts
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Requests
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Common
Imports Nortavex.Business

Namespace Personnels
	Public Class WebUser
		Inherits BusinessItem

#Region " Constructors "


#End Region

#Region " Constants "

		''' <summary>
		''' Names of the runtime properties that hold principal and detail values loaded from the
		''' auth tables.
		''' </summary>
		Private Const PropertyPrincipalId As String = "Runtime_Principal_ID"
		Private Const PropertyActive As String = "Runtime_Active"
		Private Const PropertyLastName As String = "Runtime_LastName"
		Private Const PropertyFirstName As String = "Runtime_FirstName"
		Private Const PropertyEmail As String = "Runtime_Email"
		Private Const PropertySalutation As String = "Runtime_Salutation"

#End Region

#Region " Properties "

		''' <summary>
		''' Returns zero for an unsaved item, otherwise the cached id. When the cache is zero it
		''' queries the principal by the user's id and stores any hit, so a user without a principal
		''' is queried again on every read.
		''' </summary>
		Public ReadOnly Property PrincipalId As Int64
			Get
				If ID = 0 Then Return 0
				Dim ret As Int64 = Me.Properties(PropertyPrincipalId).ValueAsInt64
				If ret <> 0 Then
					Return ret
				Else
					Dim dt = Portal.GetTable(GetSelectPrincipalSql(ID))
					If dt.RowCount > 0 Then
						ret = CType(dt.GetValue(0, "AuthPrincipal_ID"), Int64)
						Me.Properties(PropertyPrincipalId).ManagedValue = ret
						Return ret
					Else
						Return 0
					End If
				End If
			End Get
		End Property

		Public ReadOnly Property Login As String
			Get
				Return Me.Properties("User_Code").ValueAsString
			End Get
		End Property

		Public ReadOnly Property IsActive As Boolean
			Get
				Return Me.Properties(PropertyActive).ValueAsBoolean
			End Get
		End Property

		Public ReadOnly Property Salutation As String
			Get
				Return Me.Properties(PropertySalutation).ValueAsString
			End Get
		End Property

		Public ReadOnly Property LastName As String
			Get
				Return Me.Properties(PropertyLastName).ValueAsString
			End Get
		End Property

		Public ReadOnly Property FirstName As String
			Get
				Return Me.Properties(PropertyFirstName).ValueAsString
			End Get
		End Property

		Public ReadOnly Property Email As String
			Get
				Return Me.Properties(PropertyEmail).ValueAsString
			End Get
		End Property

#End Region

#Region " Public methods "

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			AddUserDetailsProperties()
		End Sub

		''' <summary>
		''' OriginalValue is reset after the drop-down is filled so that filling it does not count
		''' as an edit of the salutation.
		''' </summary>
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			SalutationHelper.FillSalutationDropDown(Me.Properties(PropertySalutation))
			Me.Properties(PropertySalutation).OriginalValue = Me.Properties(PropertySalutation).Value
		End Sub

		''' <summary>
		''' An ID of zero at this point selects creation of a new principal, and any other ID
		''' updates the existing one. Both only add SQL to the caller's script.
		''' </summary>
		Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)
			If ID = 0 Then
				CreatePrincipal(dbs)
			Else
				UpdatePrincipal(dbs)
			End If
		End Sub

		''' <summary>
		''' The roles grid is refreshed only once a principal exists, because its permissions hang
		''' on that principal.
		''' </summary>
		Private Sub WebUser_AfterSave(sender As BusinessItem) Handles MyBase.AfterSave
			If Not Me.PrincipalId = 0 Then
				RefeshWebRolesGrid()
			End If
		End Sub

		''' <summary>
		''' The select is queued under the name "principal", which OnAfterOpen reads back from the
		''' result set.
		''' </summary>
		Public Shared Sub OnOpenItemInternal(ItemID As Int64, boi As BusinessObjectInfo, dbs As DBScript)
			dbs.AddSelect("principal", GetSelectPrincipalSql(ItemID))
			ReflectionInfo.InvokeBaseClass()
		End Sub

		''' <summary>
		''' The principal is matched to the user through the login name equal to User_Code. The LEFT
		''' JOIN keeps principals that have no detail row, leaving their detail columns empty.
		''' </summary>
		Private Shared Function GetSelectPrincipalSql(userId As Int64) As String
			Return "SELECT AuthPrincipal_ID, AuthPrincipal_Name, AuthPrincipal_Active, AuthUserDetail_Email, AuthUserDetail_FirstName, AuthUserDetail_LastName, AuthUserDetail_Salutation " &
					"FROM tbw2AuthPrincipals " &
					"JOIN tbw2Users ON User_Code = AuthPrincipal_Name AND User_ID = " & userId & " " &
					"LEFT JOIN tbw2AuthUserDetails ON AuthUserDetail_AuthPrincipal_ID = AuthPrincipal_ID"
		End Function

		''' <summary>
		''' When no principal row exists, the runtime properties keep the values they were created
		''' with.
		''' </summary>
		Protected Overrides Sub OnAfterOpen(rs As ResultSet)
			MyBase.OnAfterOpen(rs)

			Dim dt = rs.GetTable("principal")
			If dt.RowCount > 0 Then
				Me.Properties(PropertyPrincipalId).ManagedValue = CType(dt.GetValue(0, "AuthPrincipal_ID"), Int64)
				Me.Properties(PropertySalutation).ManagedValue = CType(dt.GetValue(0, "AuthUserDetail_Salutation"), String)
				Me.Properties(PropertyLastName).ManagedValue = CType(dt.GetValue(0, "AuthUserDetail_LastName"), String)
				Me.Properties(PropertyFirstName).ManagedValue = CType(dt.GetValue(0, "AuthUserDetail_FirstName"), String)
				Me.Properties(PropertyEmail).ManagedValue = CType(dt.GetValue(0, "AuthUserDetail_Email"), String)
				Me.Properties(PropertyActive).ManagedValue = CType(dt.GetValue(0, "AuthPrincipal_Active"), Boolean)
				Me.Properties(PropertyActive).OriginalValue = CType(dt.GetValue(0, "AuthPrincipal_Active"), Boolean)
				' Setting OriginalValue to the loaded Value marks the fields unchanged, which
				' AssertWebUsersLicenseThreshold relies on when it checks whether Active has
				' changed.
				For Each propertyName In {PropertySalutation, PropertyLastName, PropertyFirstName, PropertyEmail, PropertyActive}
					Me.Properties(propertyName).OriginalValue = Me.Properties(propertyName).Value
				Next
			End If
		End Sub

		''' <summary>
		''' The check runs only when the base class did not cancel, the item is saved and it is
		''' shown.
		''' </summary>
		Protected Overrides Sub OnClose(ByRef cancel As Boolean)


			MyBase.OnClose(cancel)
			If Not cancel AndAlso ID <> 0 AndAlso Visible Then

				' If this principal holds any permission in the restricted roles with no account
				' set, the user is asked, and any answer other than Yes keeps the item open.
				If Portal.GetTable($"SELECT AuthPermission_ID FROM tbw2AuthPermissions WHERE AuthPermission_AuthPrincipal_ID = {PrincipalId} AND AuthPermission_AuthRole_ID IN ( {String.Join(",", RestrictedByAccountRolesId)}) AND AuthPermission_Account_ID IS NULL").RowCount > 0 AndAlso
				 MsgBox("PortalWebUserPermissionWithoutRestrictionsByAccountWarning", "Prime", MessageBoxStyle.Question) <> MessageBoxButton.Yes Then
					cancel = True
					Return
				End If
			End If
		End Sub

		''' <summary>
		''' The queued select supplies the principal id to both deletes through the Principal
		''' placeholder. Detail rows are deleted before the principal row they refer to.
		''' </summary>
		Public Shared Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
			DeleteInfo.AddSelect("Principal", GetSelectPrincipalSql(ItemID))
			DeleteInfo.AddSQL("DELETE FROM tbw2AuthUserDetails WHERE AuthUserDetail_AuthPrincipal_ID = [{ResultSet.Principal.AuthPrincipal_ID}]")
			DeleteInfo.AddSQL("DELETE FROM tbw2AuthPrincipals WHERE AuthPrincipal_ID = [{ResultSet.Principal.AuthPrincipal_ID}]")
			ReflectionInfo.InvokeBaseClass()
		End Sub

		Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			' When the user-group roles grid reloads, the web roles grid is reloaded as well.
			If sender.Name = "TGUserGroupRoles" Then
				Dim tg = DirectCast(sender, OblaTec.BW2Browser.Controls.TreeGrid)
				Select Case e.Name
					Case "RefreshingData"
						RefeshWebRolesGrid()
				End Select
			End If
		End Sub


		<CallableAction(CallableActionMode.None)>
		Public Sub ChangePasswordDialog()
			Portal.User.ChangePasswordDialog(ID)
		End Sub

		<CallableAction(CallableActionMode.None)>
		Public Sub RestrictPermissionsByAccount()
			' A zero account id skips the whole action.
			Dim accountId As Int64 = Browse(Constants.Accounts.Objects.Account.Guid)
			If accountId Then
				If Me.PrincipalId = 0 Then Throw New InvalidOperationException("Principal id Is required in order to restict permissions by account")
				RestrictPermissionsByAccount(accountId, Me.RestrictedByAccountRolesId)
				RefeshWebRolesGrid()
			End If
		End Sub

		''' <summary>
		''' Runs in its own transaction and executes immediately, apart from any save script. It
		''' stamps the account on every permission of this principal whose role is in the given
		''' list.
		''' </summary>
		Protected Sub RestrictPermissionsByAccount(accountId As Int64, roles As IEnumerable(Of Integer))
			Using dbs = Portal.CreateDBScript()
				dbs.AddBeginTransaction()
				dbs.AddCommitAllTransactionsOnExecute()
				dbs.AddSQL($"UPDATE tbw2AuthPermissions SET AuthPermission_Account_ID = @1 WHERE AuthPermission_AuthPrincipal_ID = @2 AND AuthPermission_AuthRole_ID IN ({String.Join(",", roles)})", accountId, Me.PrincipalId)
				dbs.Execute()
			End Using
		End Sub

		''' <summary>
		''' Does nothing when the item is hidden, has no host, or the host lacks the TGWebRoles
		''' control.
		''' </summary>
		Private Sub RefeshWebRolesGrid()
			If Me.Visible AndAlso Me.Host IsNot Nothing Then
				Dim tg = Host.Control("TGWebRoles")
				If tg IsNot Nothing Then
					tg.RefreshData()
				End If
			End If
		End Sub

#End Region

#Region " Private methods "

		''' <summary>
		''' Runs from OnCreate, so the runtime properties exist before OnAfterOpen, OnLayout or the
		''' save methods touch them. MustNotSave is cleared on the detail and active fields but not
		''' on the principal id.
		''' </summary>
		Private Sub AddUserDetailsProperties()
			Me.Properties.Add(PropertyPrincipalId, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add(PropertySalutation, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add(PropertyLastName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add(PropertyFirstName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			Me.Properties.Add(PropertyEmail, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, Infos.PropertyInfo.ContentType.ctEmailAddress, 0)
			Me.Properties.Add(PropertyActive, BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
			For Each name In {PropertySalutation, PropertyLastName, PropertyFirstName, PropertyEmail, PropertyActive}
				Me.Properties(name).MustNotSave = False
			Next
		End Sub

		''' <summary>
		''' Creates a Principal for this user
		''' </summary>
		''' <param name="dbs"></param>
		Protected Sub CreatePrincipal(dbs As DBScript)
			' The active flag is written as 1 or 0.
			dbs.AddSQL($"INSERT INTO tbw2AuthPrincipals (AuthPrincipal_Name, AuthPrincipal_Active) VALUES({CDBStr(Login)}, {(If(IsActive, "1", "0"))})")
			' The new id is read back by matching the principal name to the login.
			dbs.AddSelect("principalId", $"SELECT AuthPrincipal_ID FROM tbw2AuthPrincipals WHERE AuthPrincipal_Name = {CDBStr(Login)}")
			' The doubled braces put a literal {ResultSet.principalId.AuthPrincipal_ID}
			' placeholder into the SQL, which takes the id from the select just queued.
			dbs.AddSQL($"INSERT INTO tbw2AuthUserDetails (AuthUserDetail_AuthPrincipal_ID, AuthUserDetail_Email, AuthUserDetail_FirstName, AuthUserDetail_LastName, AuthUserDetail_Salutation) VALUES([{{ResultSet.principalId.AuthPrincipal_ID}}], {CDBStr(Email)},{CDBStr(FirstName)},{CDBStr(LastName)},{CDBStr(Salutation)})")
		End Sub

		''' <summary>
		''' Throws when no principal id can be found, so a user without a principal cannot be saved
		''' again through this path.
		''' </summary>
		Protected Sub UpdatePrincipal(dbs As DBScript)
			If Me.PrincipalId = 0 Then Throw New InvalidOperationException("Principal requires a valid id in order to be updated")
			dbs.AddSQL($"UPDATE tbw2AuthPrincipals SET AuthPrincipal_Active = {(If(Me.IsActive, "1", "0"))} WHERE AuthPrincipal_ID = {Me.PrincipalId}")
			' An existing detail row is updated; a missing one is inserted.
			dbs.AddSQL($"UPDATE tbw2AuthUserDetails SET AuthUserDetail_Email = @1, AuthUserDetail_FirstName = @2, AuthUserDetail_LastName = @3, AuthUserDetail_Salutation = @4 WHERE AuthUserDetail_AuthPrincipal_ID = {Me.PrincipalId}", Me.Email, Me.FirstName, Me.LastName, Me.Salutation)
			' Parameter @5 carries the principal id, and @1 to @4 carry the same detail values as
			' the update above, so exactly one detail row ends up holding them.
			dbs.AddSQL("INSERT INTO tbw2AuthUserDetails (AuthUserDetail_AuthPrincipal_ID, AuthUserDetail_Email, AuthUserDetail_FirstName, AuthUserDetail_LastName, AuthUserDetail_Salutation) SELECT @5, @1, @2, @3, @4 WHERE NOT EXISTS (SELECT 1 FROM tbw2AuthUserDetails WHERE AuthUserDetail_AuthPrincipal_ID = @5)", Me.Email, Me.FirstName, Me.LastName, Me.Salutation, Me.PrincipalId)

		End Sub

#End Region

#Region " Protected methods "

		''' <summary>
		''' Role ids whose permissions are checked on close and restricted by
		''' RestrictPermissionsByAccount. Subclasses may override the list.
		''' </summary>
		Protected Overridable ReadOnly Property RestrictedByAccountRolesId As IEnumerable(Of Integer)
			Get
				Return {-9, -11}
			End Get
		End Property

		''' <summary>
		''' The license check runs after the base class, and a thrown BW2CancelledException stops
		''' the save.
		''' </summary>
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)
			AssertWebUsersLicenseThreshold()
		End Sub

		''' <summary>
		''' Runs only when Active was switched on in this session, so saving an already active user
		''' skips the count.
		''' </summary>
		Private Sub AssertWebUsersLicenseThreshold()
			If Me.Properties(PropertyActive).HasChanged AndAlso Me.IsActive Then
				' check if we have the maximum number of web users
				Dim maxWebUsersAllowed = ClientLicenseChecker.Instance.GetMaxModuleCalsByModule(44)
				' Integer.MaxValue from the license checker means no limit, and no count is made.
				If maxWebUsersAllowed <> Integer.MaxValue Then
					' count the number of web user principals
					If maxWebUsersAllowed = 0 Then
						' no web user allowed, throw exception.
						Throw New BW2CancelledException("ReachedMaximumNumberOfWebUsers", Nothing)
					End If
					Dim excludeUserIdCriteria As String = String.Empty
					' The current user is left out of the count so that only other active web
					' users are measured. For example, with a limit of 5, four other active users
					' pass and five others throw.
					If ID <> 0 Then
						excludeUserIdCriteria = $" AND User_ID <> {ID}"
					End If

					Dim sqlCount = "SELECT COUNT(1) 
	  FROM tbw2AuthPrincipals
	  JOIN tbw2Users ON User_Code = AuthPrincipal_Name
	  WHERE User_Boid = " & Constants.Organization.Objects.WebUser.Id & " AND AuthPrincipal_Active = 1 " & excludeUserIdCriteria
					Dim webUsersCount = CInt(Portal.GetSQLValue(sqlCount))
					If webUsersCount >= maxWebUsersAllowed Then
						Throw New BW2CancelledException("ReachedMaximumNumberOfWebUsers", Nothing)
					End If
				End If
			End If
		End Sub

#End Region

	End Class
End Namespace
