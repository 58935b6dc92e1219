' Resolves identifier codes to identifier items and links them to other items, queuing every write
' in a DBScript. The constructor loads two lookup tables: one of parentless identifiers and one of
' all identifiers together with their parent column. CreateIdentifiers splits a code string, and
' GetIdentifierID resolves each code. It looks first in the tables, then in a hashtable of
' identifiers created earlier by this instance, and only then creates a new identifier. A relation
' item is then queued between the item and the identifier. When AsThreadSafe is set, lookups and
' creation lock on the portal's Application object; the class also builds SQL for reading
' identifiers and links.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.Runtime.CompilerServices

Namespace SharedClasses

Public Class IdentifierHelper
	Implements IDisposable

	Protected m_Portal As OblaTec.BW2Browser.Portal = Nothing
	''' <summary>
	''' Business object GUID given to the identifier items created here, also used to restrict the
	''' identifier queries.
	''' </summary>
	Private m_IdentifierGUID As String = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b"
	''' <summary>
	''' Business object GUID of the relation items that link an item to an identifier.
	''' </summary>
	Private m_LinkGUID As String = "395e4af5-ce01-443d-be1d-0670331f27b7"
	Public DefaultCode As String = "CreatedBySystem"
	''' <summary>
	''' Caption written when DefaultFillCode is True and no caption was supplied.
	''' </summary>
	Public DefaultCaption As String = "Created by system"
	''' <summary>
	''' When True, the key goes into Dimension_Code and the caption is set separately. When False,
	''' the key becomes the caption and no code is written.
	''' </summary>
	Public DefaultFillCode As Boolean = True
	''' <summary>
	''' With DefaultFillCode also True, an identifier given without a caption gets its code as
	''' caption.
	''' </summary>
	Public DefaultSetCodeAsCaption As Boolean = False
	''' <summary>
	''' Appended to "Caption_Caption" to choose the caption property and column, both when writing
	''' and when searching.
	''' </summary>
	Public DefaultLanguageCode As String = "02"
	Public ExistingIdentifiersTable As OblaTec.BW2Browser.Tools.Table = Nothing
	Public ExistingParentIdentifiersTable As OblaTec.BW2Browser.Tools.Table = Nothing
	''' <summary>
	''' Maps code to ResolveID for identifiers created by this instance. These are not in the lookup
	''' tables yet, and the map stops a second creation of the same code. The key is the code alone,
	''' without the parent.
	''' </summary>
	Private m_htCreatedIdentifiers As Hashtable = New Hashtable
	Public AsThreadSafe As Boolean = False

	Public Sub New(ByVal Portal As OblaTec.BW2Browser.Portal, Optional DefaultIdentifierLanguageCode As String = "02")
		m_Portal = Portal
		' The language code must be set before the SQL below is built, because
		' IdentifierSQLStatement reads it.
		DefaultLanguageCode = DefaultIdentifierLanguageCode
		ExistingParentIdentifiersTable = m_Portal.GetTableNoCacheUpdate(IdentifierSQLStatement(True))
		ExistingIdentifiersTable = m_Portal.GetTableNoCacheUpdate(IdentifierSQLStatement(False))
	End Sub

	Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
		' Errors during teardown are ignored. After Dispose, m_Portal is Nothing, so the instance
		' cannot be used again.
		On Error Resume Next
		m_Portal = Nothing
		If m_htCreatedIdentifiers IsNot Nothing Then
			m_htCreatedIdentifiers.Clear()
			m_htCreatedIdentifiers = Nothing
		End If
		If ExistingParentIdentifiersTable IsNot Nothing Then
			ExistingParentIdentifiersTable.Clear()
			ExistingParentIdentifiersTable = Nothing
		End If
		If ExistingIdentifiersTable IsNot Nothing Then
			ExistingIdentifiersTable.Clear()
			ExistingIdentifiersTable = Nothing
		End If
	End Sub

	Protected Sub DisposeBItem(ByVal BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
		If BItem IsNot Nothing Then
			BItem.Close()
			BItem = Nothing
		End If
	End Sub

	''' <summary>
	''' Hook called before each link; setting Cancel to True skips the link for that identifier.
	''' </summary>
	Protected Overridable Sub OnCreateIdentifierLink(ByVal ItemID As Object, ByVal IdentifierID As Object, ByRef Cancel As Boolean)

	End Sub

	''' <summary>
	''' Codes is separated by semicolons, for example "Color|Red|Rot; Size" gives two entries. Blank
	''' entries are skipped, and Codes &amp; "" turns Nothing into an empty string. A link is queued
	''' only when the code resolved to an ID and the hook did not cancel.
	''' </summary>
	Public Overridable Sub CreateIdentifiers(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal ItemID As Object, ByVal Codes As String)
		Dim NewKeys() As String = Split(Codes & "", ";")
		Dim i As Integer
		For i = 0 To NewKeys.GetUpperBound(0)
			Dim NewKey As String = NewKeys(i) & ""
			NewKey = Trim(NewKey)
			If NewKey <> "" Then
				Dim IDfTargetkey As Object = GetIdentifierID(DBS, NewKey)
				Dim bCancel As Boolean = False
				OnCreateIdentifierLink(ItemID, IDfTargetkey, bCancel)
				If bCancel = False AndAlso IDfTargetkey IsNot Nothing Then CreateIdentifierLink(DBS, ItemID, IDfTargetkey)
			End If
		Next
	End Sub

	''' <summary>
	''' When AsThreadSafe is set, creation runs under SyncObject. SyncLock is re-entrant on the same
	''' thread, so calling it from GetIdentifierID, which already holds the lock, does not deadlock.
	''' </summary>
	Private Function CreateIdentifier(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal ParentID As Object, ByVal Key As String, ByVal Caption As String) As Object
		If AsThreadSafe = True Then
			SyncLock SyncObject
				Return CreateIdentifierInner(DBS, ParentID, Key, Caption)
			End SyncLock
		Else
			Return CreateIdentifierInner(DBS, ParentID, Key, Caption)
		End If
	End Function

	''' <summary>
	''' The caption format is "lang__text" entries joined by "//", for example "01__Red//03__Rouge".
	''' An entry without "__" goes to the default language, and parts after the second one are
	''' ignored.
	''' </summary>
	Protected Overridable Sub OnSetIdentifierCaption(ByVal BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal Caption As String)
		Dim Captions() As String = Split(Caption, "//")
		For Each FieldColonLanguageColonString As String In Captions
			Dim Parts() As String = Split(FieldColonLanguageColonString, "__")
			If Parts.Length = 1 Then
				BItem.Properties("Caption_Caption" & DefaultLanguageCode).ManagedValue = Parts(0)
			Else
				BItem.Properties("Caption_Caption" & Parts(0)).ManagedValue = Parts(1)
			End If
		Next
	End Sub

	''' <summary>
	''' Recording the new ID lets OnGetIdentifierID find it on later lookups in the same run. An
	''' override that skips this makes later calls create the same code again.
	''' </summary>
	Protected Overridable Sub OnAfterCreateIdentifier(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal Code As String, ByVal ItemID As OblaTec.BW2Browser.BusinessObjects.ResolveID, ByVal BOGUID As String)
		m_htCreatedIdentifiers(Code) = ItemID
	End Sub

	''' <summary>
	''' The item is queued for saving, and the returned ResolveID refers to it by UniqueId, so it
	''' can be linked before it has a database ID. A numeric ParentID, a ResolveID or Nothing is
	''' stored as is; any other value is read as a unique-id string.
	''' </summary>
	Private Function CreateIdentifierInner(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal ParentID As Object, ByVal Key As String, ByVal Caption As String) As Object
		Dim BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = m_Portal.CreateItem(m_IdentifierGUID, True)
		Try
			If DefaultFillCode = True Then
				BItem.Properties("Dimension_Code").ManagedValue = Key
				If Caption = "" Then BItem.Properties("Caption_Caption" & DefaultLanguageCode).ManagedValue = DefaultCaption Else OnSetIdentifierCaption(BItem, Caption)
			Else
				BItem.Properties("Caption_Caption" & DefaultLanguageCode).ManagedValue = Key
			End If

			If IsNumeric(ParentID) OrElse TypeOf ParentID Is OblaTec.BW2Browser.BusinessObjects.ResolveID OrElse ParentID Is Nothing Then
				BItem.Properties("Dimension_Parent_Dimension_ID").ManagedValue = ParentID
			Else
				BItem.Properties("Dimension_Parent_Dimension_ID").ManagedValue = New OblaTec.BW2Browser.BusinessObjects.ResolveID(New Nortavex.ObjectModel.ItemUniqueId(CStr(ParentID)), True)
			End If
			BItem.SaveAndCloseToDBScript(DBS, False)
			Dim NewItemID As OblaTec.BW2Browser.BusinessObjects.ResolveID = New OblaTec.BW2Browser.BusinessObjects.ResolveID(BItem.UniqueId, True)
			OnAfterCreateIdentifier(DBS, Key, NewItemID, m_IdentifierGUID)
			Return NewItemID
		Finally
			' The item is closed even when filling or queuing it throws.
			DisposeBItem(BItem)
		End Try

	End Function

	Public Sub CreateIdentifierLink(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal ItemID As Object, ByVal IdentifierID As Object)
		If AsThreadSafe = True Then
			SyncLock SyncObject
				CreateIdentifierLinkInner(DBS, ItemID, IdentifierID)
			End SyncLock
		Else
			CreateIdentifierLinkInner(DBS, ItemID, IdentifierID)
		End If
	End Sub

	''' <summary>
	''' Stores the first ID as Item_ID and the second as Related_Item_ID. Each ID may be numeric
	''' (stored as Long), a ResolveID, or otherwise a unique-id string, so unsaved items from the
	''' same script can be linked.
	''' </summary>
	Private Sub CreateIdentifierLinkInner(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal FirstItemID As Object, ByVal SecondItemID As Object)
		Dim BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = m_Portal.CreateItem(m_LinkGUID, True)
		Try

			If IsNumeric(FirstItemID) Then
				BItem.Properties("ItemAdditionalRelation_Item_ID").Value = CType(FirstItemID, Long)
			Else
				If TypeOf FirstItemID Is OblaTec.BW2Browser.BusinessObjects.ResolveID Then
					BItem.Properties("ItemAdditionalRelation_Item_ID").Value = FirstItemID
				Else
					BItem.Properties("ItemAdditionalRelation_Item_ID").Value = New OblaTec.BW2Browser.BusinessObjects.ResolveID(New Nortavex.ObjectModel.ItemUniqueId(CStr(FirstItemID)), True)
				End If
			End If

			If IsNumeric(SecondItemID) Then
				BItem.Properties("ItemAdditionalRelation_Related_Item_ID").Value = CType(SecondItemID, Long)
			Else
				If TypeOf SecondItemID Is OblaTec.BW2Browser.BusinessObjects.ResolveID Then
					BItem.Properties("ItemAdditionalRelation_Related_Item_ID").Value = SecondItemID
				Else
					BItem.Properties("ItemAdditionalRelation_Related_Item_ID").Value = New OblaTec.BW2Browser.BusinessObjects.ResolveID(New Nortavex.ObjectModel.ItemUniqueId(CStr(SecondItemID)), True)
				End If
			End If

			BItem.SaveAndCloseToDBScript(DBS, False)
		Finally
			DisposeBItem(BItem)
		End Try

	End Sub

	''' <summary>
	''' Returns Nothing for codes not created by this instance; overrides can supply IDs from
	''' elsewhere.
	''' </summary>
	Protected Overridable Function OnGetIdentifierID(ByVal Code As String) As Object
		Dim oResult As Object = Nothing

		If m_htCreatedIdentifiers.ContainsKey(Code) = True Then
			oResult = m_htCreatedIdentifiers(Code)
		End If
		Return oResult
	End Function

	''' <summary>
	''' "Color|Red|Rot" gives parent Color, code Red and caption Rot, while "Red" alone is a code
	''' with no parent. An empty code returns Nothing.
	''' </summary>
	Private Function GetIdentifierID(ByVal DBS As OblaTec.BW2Browser.Database.DBScript, ByVal strKeys As String) As Object
		'Erwartet: Parent|Child|Caption          oder Parent|Child
		Dim Keys() As String = Split(strKeys, "|")
		Dim ParentCode As String = ""
		Dim FieldCode As String = Trim(Keys(0))
		Dim FieldCaption As String = ""
		If Keys.Length > 1 Then
			ParentCode = FieldCode
			FieldCode = Trim(Keys(1))
			If Keys.Length > 2 Then FieldCaption = Trim(Keys(2))
		End If

		If FieldCaption = "" AndAlso DefaultFillCode = True AndAlso DefaultSetCodeAsCaption = True Then
			FieldCaption = FieldCode
		End If

		Dim FieldID As Object = Nothing
		If FieldCode = "" Then Return Nothing
		Dim ParentFieldID As Object = Nothing
		Dim lngTemp As Long
		If ParentCode = "" Then
			' A code with no parent is searched across all identifiers, without any parent filter.
			lngTemp = FindIdentifierID(ExistingIdentifiersTable, FieldCode, "", 0)
			If lngTemp <> 0 Then FieldID = lngTemp
		Else
			' The parent is searched only among parentless identifiers. If it is not found, the
			' value is 0, the child search is skipped, and a new identifier gets 0 as parent.
			ParentFieldID = FindIdentifierID(ExistingParentIdentifiersTable, ParentCode, "", 0)
			If CType(ParentFieldID, Long) <> 0 Then
				lngTemp = FindIdentifierID(ExistingIdentifiersTable, FieldCode, "Dimension_Parent_Dimension_ID", CType(ParentFieldID, Long))
				If lngTemp <> 0 Then FieldID = lngTemp
			End If
		End If

		If FieldID Is Nothing Then
			' The lookup in created identifiers and the creation run under one lock, so two
			' threads cannot both create the same code.
			If AsThreadSafe = True Then
				SyncLock SyncObject
					FieldID = OnGetIdentifierID(FieldCode)
					If FieldID Is Nothing Then FieldID = CreateIdentifier(DBS, ParentFieldID, FieldCode, FieldCaption)
				End SyncLock
			Else
				FieldID = OnGetIdentifierID(FieldCode)
				If FieldID Is Nothing Then FieldID = CreateIdentifier(DBS, ParentFieldID, FieldCode, FieldCaption)
			End If
		End If
		Return FieldID
	End Function

	''' <summary>
	''' Returns the Dimension_ID of the first row whose Dimension_Code, or else whose caption in the
	''' default language, equals Code. A non-zero ParentID limits the search to that parent. The
	''' result is 0 for an empty table or no match, because Nothing converts to 0 for Long and
	''' falling off the end also returns 0.
	''' </summary>
	Public Function FindIdentifierID(ByVal tb As OblaTec.BW2Browser.Tools.Table, ByVal Code As String, ByVal ParentPropName As String, ByVal ParentID As Long) As Long
		If tb Is Nothing OrElse tb.RowCount <= 0 Then Return Nothing
		Try
			If ParentID <> 0 Then
				tb.Filters.Add(tb.Columns.Column(ParentPropName).Index, OblaTec.BW2Browser.Tools.FilterOperator.Equal, ParentID, False, False)
				tb.Filters.Filter()
			End If
			Dim k As Integer = tb.GetRowIndex(Code, "Dimension_Code")
			If k <= -1 Then
				k = tb.GetRowIndex(Code, "Caption_Caption" & DefaultLanguageCode)
			End If
			If k > -1 Then Return CType(tb.GetValue(k, "Dimension_ID"), Long)
		Finally
			If ParentID <> 0 Then
				' All filters are cleared, not just the one added above, so the table must carry
				' no other filters that need to survive.
				tb.Filters.Clear()
				tb.Filters.Filter()
			End If
		End Try
	End Function


	Public ReadOnly Property LinkGUID() As String
		Get
			Return m_LinkGUID
		End Get
	End Property

	''' <summary>
	''' Lists dimension items linked to ItemID in either direction. The CASE picks the other end of
	''' each relation, so a stored pair (7, ItemID) comes back as (ItemID, 7). The extra columns and
	''' restriction are inserted as raw SQL text.
	''' </summary>
	Public Function LinkSQLStatement(ByVal ItemID As Long, ByVal AdditionalColumnsToSelect As String, ByVal AdditionalRestriction As String) As String
		Dim Result As String = "SELECT " & CStr(ItemID) & " AS ItemAdditionalRelation_Item_ID, Item_ID AS ItemAdditionalRelation_Related_Item_ID "
		If AdditionalColumnsToSelect <> "" Then Result = Result & ", " & AdditionalColumnsToSelect
		Result = Result & " FROM terpItemsAdditionalRelations "
		Result = Result & " INNER JOIN tbw2Items ON Item_ID=CASE WHEN ItemAdditionalRelation_Related_Item_ID=" & CStr(ItemID) & " THEN ItemAdditionalRelation_Item_ID ELSE ItemAdditionalRelation_Related_Item_ID END"
		Result = Result & " INNER JOIN terpDimensions ON Dimension_ID=Item_ID "
		Result = Result & " WHERE ItemAdditionalRelation_BOID = " & CStr(OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(m_LinkGUID))
		Result = Result & " AND (ItemAdditionalRelation_Item_ID=" & CStr(ItemID) & " OR ItemAdditionalRelation_Related_Item_ID=" & CStr(ItemID) & ")"
		If AdditionalRestriction <> "" Then Result &= " AND " & AdditionalRestriction

		Return Result
	End Function

	''' <summary>
	''' Turns each relation around so that the end belonging to BOGUID's business object is reported
	''' as ItemAdditionalRelation_Item_ID. Only rows whose other end is an identifier item are kept.
	''' </summary>
	Public Function LinkSQLStatement(ByVal BOGUID As String) As String
		Dim BOID As Long = OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(BOGUID)
		Dim sCond As String = " CASE WHEN ItemAdditionalRelation_Item_ID IN (SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & CStr(BOID) & ") "
		Return "SELECT ObjectLink.Item_ID As ItemAdditionalRelation_Item_ID, IdentifierLink.Item_ID As ItemAdditionalRelation_Related_Item_ID " & _
				" FROM terpItemsAdditionalRelations" & _
				" INNER JOIN tbw2Items As ObjectLink ON ObjectLink.Item_ID=" & sCond & " THEN ItemAdditionalRelation_Item_ID ELSE ItemAdditionalRelation_Related_Item_ID END" & _
				" INNER JOIN tbw2Items As IdentifierLink ON IdentifierLink.Item_ID=" & sCond & " THEN ItemAdditionalRelation_Related_Item_ID ELSE ItemAdditionalRelation_Item_ID END" & _
				" WHERE IdentifierLink.Item_BOID=" & CStr(OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID(m_IdentifierGUID))
	End Function

	''' <summary>
	''' GetParents True selects only parentless identifiers, without the parent column. False
	''' selects all identifiers together with their parent column, which FindIdentifierID needs for
	''' its filter.
	''' </summary>
	Public Function IdentifierSQLStatement(ByVal GetParents As Boolean) As String
		Dim StrA As String = "SELECT Dimension_ID, Dimension_Code, Caption_Caption" & DefaultLanguageCode
		If GetParents = False Then StrA &= ", Dimension_Parent_Dimension_ID"
		StrA &= " FROM terpDimensions "
		StrA &= " INNER JOIN terpCaptions ON Caption_ID = Dimension_ID "
		StrA &= " WHERE Dimension_BOID = " + CStr(m_Portal.GetItemIDbyGUID(m_IdentifierGUID))
		If GetParents = True Then StrA &= " AND (Dimension_Parent_Dimension_ID IS NULL)"
		Return StrA
	End Function

	''' <summary>
	''' The portal's Application object is the lock, so every helper on the same portal serializes
	''' with the others.
	''' </summary>
	Public ReadOnly Property SyncObject As Object
		<DebuggerStepThrough()>
		Get
			Return m_Portal.Application
		End Get
	End Property
End Class
End Namespace
