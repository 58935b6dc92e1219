' Keeps an input control in step with its bound business property and opens the pickers that set
' that property. When the property changes, m_Prop_Changed may copy a matching lookup value into
' another field. It also refreshes the colour brush, translated ID or picture state, and rewrites
' the edit box text. Drop-downs and browses share m_DropDown as a toggle: a call while it is
' active hides it, otherwise a new DropDown is filled from list items, a SQL statement or browse
' IDs. List captions may carry a "#sort#" marker; the text before it takes part while the list is
' sorted, then it is cut away.
Imports OblaTec.BW2Library.Configuration
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global.CrossModuleTypes

Namespace Controls
	Partial Public Class InputControl
		Inherits Forms.Control
		Implements Forms.IPropertyControl

		''' <summary>
		''' While m_OnSetting is set, a property with a lookup type, key and destination field
		''' triggers a lookup. The row in tbw2Lookups whose code (KeyField) or name (ValueField)
		''' equals the new value is found, and the opposite column is written into the destination
		''' property; otherwise balloons are hidden. The type-specific display refresh below runs in
		''' both cases.
		''' </summary>
		Private Sub m_Prop_Changed(sender As BusinessProperty, OldValue As Object) Handles m_Prop.Changed
			If m_Prop Is Nothing Then Return
			If m_OnSetting Then
				If m_Prop.LookUp <> Infos.PropertyInfo.LookUpType.No AndAlso m_Prop.LookUpKey <> "" AndAlso m_Prop.LookUpDestField <> "" Then
					' The business object info is fetched by a fixed key, and its ID narrows the
					' lookup query below.
					Dim objBOInfo As BusinessObjectInfo = Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos("afd6272e-2b4b-4c12-bc99-4597aae04463")
					If objBOInfo IsNot Nothing Then
						If Container.BusinessItem.Properties.Exists(m_Prop.LookUpDestField) Then
							Dim strSQL As String
							Dim objTable As Table
							Dim varValue As Object

							strSQL = "SELECT Lookup_Name, Lookup_Code FROM tbw2Lookups WHERE Lookup_BOID = " & CStr(objBOInfo.ID)
							' Single quotes are doubled so the solution GUID and lookup key stay
							' inside their SQL string literals; the compared value itself is
							' rendered by GetValueSQL.
							strSQL = strSQL & " AND Lookup_BusinessSolution_Guid = '" & Replace(Container.BusinessItem.BusinessObject.BusinessSolutionGUID, "'", "''") & "' AND Lookup_Filter = '" & Replace(m_Prop.LookUpKey, "'", "''") & "' AND "
							Select Case m_Prop.LookUp
								Case Infos.PropertyInfo.LookUpType.KeyField
									strSQL = strSQL & "Lookup_Code = " & m_Prop.GetValueSQL(True, Microsoft.VisualBasic.DateFormat.GeneralDate)
								Case Infos.PropertyInfo.LookUpType.ValueField
									strSQL = strSQL & "Lookup_Name = " & m_Prop.GetValueSQL(True, Microsoft.VisualBasic.DateFormat.GeneralDate)
							End Select
							objTable = GetTable(strSQL)
							' One match and several matches are handled alike, with the first row
							' winning. With no match varValue stays Nothing, so the destination is
							' set to Nothing; any rejection of that assignment is swallowed.
							If objTable.RowCount = 1 Then
								Select Case m_Prop.LookUp
									Case Infos.PropertyInfo.LookUpType.KeyField
										varValue = objTable.GetValue(0, "Lookup_Name")
									Case Infos.PropertyInfo.LookUpType.ValueField
										varValue = objTable.GetValue(0, "Lookup_Code")
								End Select
							ElseIf objTable.RowCount > 1 Then
								Select Case m_Prop.LookUp
									Case Infos.PropertyInfo.LookUpType.KeyField
										varValue = objTable.GetValue(0, "Lookup_Name")
									Case Infos.PropertyInfo.LookUpType.ValueField
										varValue = objTable.GetValue(0, "Lookup_Code")
								End Select
							End If
							Try
								Container.BusinessItem.Properties(m_Prop.LookUpDestField).Value = varValue
							Catch
							End Try
						End If
					End If
				End If
			Else
				HideBalloons(Me)
			End If
			' A brush is rebuilt only for a non-empty colour, and the old one is disposed first.
			' An empty colour leaves the previous brush in place.
			If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor Then
				Dim objColor As System.Drawing.Color
				objColor = CType(sender.Value, System.Drawing.Color)
				If Not objColor.IsEmpty Then
					If m_ColorBrush IsNot Nothing Then
						m_ColorBrush.Dispose()
						m_ColorBrush = Nothing
					End If
					m_ColorBrush = New System.Drawing.SolidBrush(DirectCast(sender.Value, System.Drawing.Color))
				End If
			ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
				' TranslateID may switch m_DrawPicture; when it does and an edit box is open,
				' Renew rebuilds the box so it matches the new layout.
				Dim blnOldDrawPicture As Boolean = m_DrawPicture
				TranslateID()
				If blnOldDrawPicture <> m_DrawPicture Then
					If m_Input IsNot Nothing Then
						Renew()
					End If
				End If
			ElseIf m_Prop.ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
				Dim strPicture As String
				' A value that cannot be converted to a string is treated like an empty name,
				' which turns picture drawing off.
				Try
					strPicture = CStr(m_Prop.Value)
				Catch
					strPicture = ""
				End Try
				If strPicture <> "" AndAlso Container.BusinessItem.IconExists(strPicture) Then
					Try
						m_PictureContentPicture = strPicture
					Catch
						m_PictureContentPicture = Nothing
					End Try
					m_DrawPicture = True
				Else
					m_DrawPicture = False
					m_PictureContentPicture = Nothing
				End If
			End If
			InvalidateDisplay()
			' The edit box text is rewritten only when not in setting mode. Password fields get
			' the first character of m_PasswordChar as mask and an empty text, so the value is not
			' shown. IDs show the text TranslateID produced above, and dates go through
			' GetDisplayValue, cached in m_DisplayValue for SelectXPosition.
			If m_Input IsNot Nothing AndAlso Not m_OnSetting Then
				If m_PasswordChar <> "" Then
					Dim chrc As Char() = m_PasswordChar.ToCharArray()

					m_Input.PasswordChar = chrc(0)
					m_Input.Text = ""
				ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
					m_Input.Text = m_TranslatedID
				ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
					m_DisplayValue = GetDisplayValue()

					m_Input.Text = m_DisplayValue
				Else
					m_Input.Text = m_Prop.DisplayValue(Translation, TranslateFormat)
				End If
				Select Case m_Alignment
					Case TextAlignment.Left
						m_Input.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
					Case TextAlignment.Center
						m_Input.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
					Case TextAlignment.Right
						m_Input.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
				End Select
				' Selecting everything makes the next keystroke replace the whole refreshed value.
				m_Input.SelectAll()
			End If
		End Sub

		''' <summary>
		''' The tooltip text is cleared, then a QueryTooltipText event is raised through the
		''' container. Only when a handler sets Handled are its text and Displaying flag taken over;
		''' otherwise the text stays empty and m_ShowToolTip is unchanged.
		''' </summary>
		Private Sub QueryToolTip(ByVal stext As String)
			m_ToolTipText = ""
			Dim objArgs As New QueryTooltipText

			objArgs.PropertyName = PropertyName
			objArgs.Text = stext
			objArgs.Displaying = m_ShowToolTip
			Container.RaiseControlEvent(Me, objArgs)
			If objArgs.Handled Then
				m_ToolTipText = objArgs.Text
				m_ShowToolTip = objArgs.Displaying
			End If
		End Sub

		Private Sub m_Prop_ListChanged(sender As BusinessProperty, NewList As ListItems) Handles m_Prop.ListChanged
			InvalidateDisplay()
		End Sub

		''' <summary>
		''' In LowerCase or UpperCase mode, string values are case-converted with the current
		''' culture before the property's own CheckValue. A Nothing value becomes an empty string
		''' here. If CheckValue throws, NewValue keeps the adjusted text, and cancel keeps whatever
		''' it held.
		''' </summary>
		Private Sub m_Prop_Validate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean) Handles m_Prop.Validate
			If m_Mode <> Mode.Normal AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString Then
				Dim strText As String

				strText = CStr(NewValue)
				If m_Mode = Mode.LowerCase Then
					If strText <> "" Then
						strText = strText.ToLower(System.Globalization.CultureInfo.CurrentCulture)
					End If
				ElseIf m_Mode = Mode.UpperCase Then
					If strText <> "" Then
						strText = strText.ToUpper(System.Globalization.CultureInfo.CurrentCulture)
					End If
				End If
				NewValue = strText
			End If
			Try
				NewValue = m_Prop.CheckValue(NewValue, cancel)
			Catch
			End Try
		End Sub

		''' <summary>
		''' Disabling the control hides any open drop-down and removes and disposes the edit box, so
		''' nothing stays editable. The display is redrawn whether enabled or disabled.
		''' </summary>
		Private Sub InputControl_PropertyChanged(ByVal sender As Forms.Control, ByVal PropertyName As String) Handles Me.PropertyChanged
			If PropertyName = "Enabled" Then
				If Not Enabled Then
					If m_DropDown IsNot Nothing Then
						m_DropDown.Hide()
						m_DropDown = Nothing
					End If
					If m_Input IsNot Nothing Then
						Container.RemoveBox(m_Input)
						m_Input.Dispose()
						m_Input = Nothing
					End If
				End If
				InvalidateDisplay()
			End If
		End Sub

		''' <summary>
		''' True only for plain list drop-downs. Multi-select lists, colours, dates and SQL lists
		''' are excluded, and a control that is no drop-down at all falls through to the default
		''' False.
		''' </summary>
		Private Function IsAbleToBrowseDropDown() As Boolean
			If IsDropDown() Then
				Dim blnSpecial As Boolean = False
				If m_Prop.ListItems IsNot Nothing AndAlso m_Prop.ListItems.Type = ListItems.ListItemsType.MultiSelect Then
					blnSpecial = True
				ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor Then
					blnSpecial = True
				ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
					blnSpecial = True
				ElseIf m_SQLListItemsStatement <> "" Then
					blnSpecial = True
				End If
				If Not blnSpecial Then
					Return True
				End If
			End If
		End Function

		''' <summary>
		''' A drop-down exists when the property has list items or a SQL list statement is set.
		''' Without either, only a colour property counts, e.g. a string property with neither gives
		''' False, while a missing property with a SQL statement gives True.
		''' </summary>
		Private Function IsDropDown() As Boolean
			If (m_Prop Is Nothing OrElse m_Prop.ListItems Is Nothing) AndAlso m_SQLListItemsStatement = "" Then
				Return m_Prop IsNot Nothing AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor
			Else
				Return True
			End If
		End Function

		Private Sub ShowDropDown()
			' The rectangle covers the value area right of the caption, in container coordinates.
			' For example, position X 10, caption width 80 and width 300 give X 90 and width 220.
			Dim objRect As New System.Drawing.Rectangle(PositionInContainer.X + m_CaptionWidth, PositionInContainer.Y, Size.Width - m_CaptionWidth, Size.Height)

			' Branches are tried in order (multi-select, colour, date, SQL list, strict list, own
			' list) and the first match wins. Errors from browse dialogs are shown as
			' invalid-value messages rather than thrown.
			If m_Prop.ListItems IsNot Nothing AndAlso m_Prop.ListItems.Type = ListItems.ListItemsType.MultiSelect Then
				Try
					Container.BusinessItem.BrowseMultiSelect(m_Prop)
				Catch errX As Exception
					ShowInvalidValueMessage(errX.Message)
				End Try
			ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor Then
				' Toggle: a second press while the drop-down is active closes it instead of
				' opening another.
				If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
					m_DropDown.Hide()
					m_DropDown = Nothing
				Else
					m_DropDown = New DropDown
					m_DropDown.ShowColorDropDown(Container, objRect, CType(m_Prop.Value, System.Drawing.Color), Nothing)
				End If
			ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
				If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
					m_DropDown.Hide()
					m_DropDown = Nothing
				Else
					m_DropDown = New DropDown
					m_DropDown.ShowDateDropDown(Container, objRect, CDate(m_Prop.m_Value), ValueFormat, Nothing)
				End If
			ElseIf m_SQLListItemsStatement <> "" Then
				Dim objList As ListItems

				objList = GetSQLListItems()
				objList.RespectSelection = True
				' Without m_ListAsDropDown, the SQL list opens the full BrowseList dialog; with
				' it, a drop-down is shown, but only when the list has entries.
				If Not m_ListAsDropDown Then
					Try
						Container.BusinessItem.BrowseList(m_Prop, objList)
					Catch errX As Exception
						ShowInvalidValueMessage(errX.Message)
					End Try
				Else
					If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
						m_DropDown.Hide()
						m_DropDown = Nothing
					Else
						m_DropDown = New DropDown
						If objList.Count <> 0 Then
							m_DropDown.ShowListDropDown(Container, objRect, objList, True)
						End If
					End If
				End If
			ElseIf m_Prop.ListStrict AndAlso Not m_ListAsDropDown Then
				Try
					Container.BusinessItem.BrowseList(m_Prop, Nothing)
				Catch errX As Exception
					ShowInvalidValueMessage(errX.Message)
				End Try
			Else
				Dim objList As ListItems

				If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
					m_DropDown.Hide()
					m_DropDown = Nothing
				Else
					m_DropDown = New DropDown
					objList = m_Prop.ListItems
					If objList.Count <> 0 Then
						m_DropDown.ShowListDropDown(Container, objRect, objList, True)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' ID and GUID properties with a BrowseGUID can be browsed; a special browse GUID makes any
		''' property browsable regardless of type.
		''' </summary>
		Private Function IsBrowse() As Boolean
			Return (m_Prop.BrowseGUID <> "" AndAlso (m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID)) OrElse m_SpecialBrowseGUID <> ""
		End Function

		''' <summary>
		''' A special browse GUID takes precedence. Otherwise, GUID and ID properties drop down when
		''' m_ListAsDropDown and AllowDropDown are both true, else open the Browse dialog and assign
		''' its returned ID. Passing AllowDropDown False forces the dialog.
		''' </summary>
		Private Sub ShowBrowse(Optional ByVal AllowDropDown As Boolean = True)
			Dim objRect As New System.Drawing.Rectangle(PositionInContainer.X + m_CaptionWidth, PositionInContainer.Y, Size.Width - m_CaptionWidth, Size.Height)

			If m_SpecialBrowseGUID <> "" Then
				Try
					Container.BusinessItem.SpecialBrowse(m_SpecialBrowseGUID, m_Prop)
				Catch errX As Exception
					ShowInvalidValueMessage(errX.Message)
				End Try
			Else
				If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
					Dim intID As Long

					If m_ListAsDropDown AndAlso AllowDropDown Then
						BrowseDropDown(objRect)
					Else
						' For GUID properties the current value is first converted to an ID
						' through GetIDFromGUID so the dialog can start at it.
						intID = Container.BusinessItem.Browse(CurrentCaption, m_Prop.BrowseGUID, Container.ControlDataProvider.Portal.ConfigurationInfo.GetIDFromGUID(CStr(m_Prop.Value)), m_Prop.GetValidationRuleSQL, "", Forms.MessageBoxButton.OK, m_Prop.UserValidationRuleRecommendedFilters)
						Try
							m_Prop.Value = intID
						Catch errX As Exception
							ShowInvalidValueMessage(errX.Message)
						End Try
					End If
				Else
					Dim intID As Long

					If m_ListAsDropDown AndAlso AllowDropDown Then
						BrowseDropDown(objRect)
					Else
						intID = Container.BusinessItem.Browse(CurrentCaption, m_Prop.BrowseGUID, CLng(m_Prop.Value), m_Prop.GetValidationRuleSQL, "", Forms.MessageBoxButton.OK, m_Prop.UserValidationRuleRecommendedFilters)
						Try
							m_Prop.Value = intID
						Catch errX As Exception
							' For ID properties a rejected assignment still shows the picked ID in
							' the edit box and reports through InvalidValue, unlike the GUID path,
							' which only shows a message.
							UpdateInputText(intID)
							InvalidValue(errX)
						End Try
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Same toggle as the other drop-downs, filled with browse IDs and their captions; an empty
		''' list shows nothing.
		''' </summary>
		Private Sub BrowseDropDown(ByVal DropRect As System.Drawing.Rectangle)
			If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
				m_DropDown.Hide()
				m_DropDown = Nothing
			Else
				Dim objList As ListItems

				m_DropDown = New DropDown
				objList = GetBrowseListItems()
				If objList.Count <> 0 Then
					m_DropDown.ShowListDropDown(Container, DropRect, objList, True)
				End If
			End If
		End Sub

		''' <summary>
		''' The statement is run after ReplaceSQL substitution when a business item exists. The
		''' first column of each row becomes both key and caption, and blank or duplicate keys are
		''' skipped, e.g. rows "A", "A", " ", "B" yield A and B. A failing query yields a list
		''' holding at most the "none" entry.
		''' </summary>
		Private Function GetSQLListItems() As ListItems
			Dim objList As New ListItems(False)

			Dim objTable As Table

			Try
				Dim strSQL = m_SQLListItemsStatement
				If Container?.BusinessItem IsNot Nothing Then strSQL = Container.BusinessItem.ReplaceSQL(strSQL, True, Nothing, False)
				objTable = GetTable(strSQL)
			Catch
				objTable = Nothing
			End Try
			If objTable IsNot Nothing Then
				For intI As Integer = 0 To objTable.RowCount - 1
					Dim strItemKey As String = CStr(objTable.GetValue(intI, 0))
					If strItemKey.Trim <> "" Then
						If Not objList.KeyExists(strItemKey) Then
							objList.Add(strItemKey, strItemKey)
						End If
					End If
				Next
			End If
			' An empty-key "none" entry is offered when no property info is available, or when the
			' property is nullable or a string and neither the property nor the control requires a
			' value.
			If m_Prop Is Nothing OrElse m_Prop.m_Info Is Nothing OrElse ((m_Prop.m_Info.m_AllowNull OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString) AndAlso Not m_Prop.RequiresValue AndAlso Not RequiresValue) Then
				Dim strCaption As String = GetCaptionByKey("BW2BrowseSelectNone")
				If Not objList.KeyExists("") Then
					objList.Add("", strCaption)
				End If
			End If
			objList.Sort()
			Return objList
		End Function

		''' <summary>
		''' IDs come from BrowseGetIDs filtered by the property's validation SQL. Nullable
		''' properties that need no value first get a "none" entry with key 0. In drop-down mode the
		''' format is m_DropDownFormat, or "DropDown" when that is empty; an empty format makes each
		''' caption just the ID number.
		''' </summary>
		Private Function GetBrowseListItems() As ListItems
			Dim objList As New ListItems(False)
			Dim strCaption As String

			If m_Prop Is Nothing OrElse m_Prop.m_Info Is Nothing OrElse (m_Prop.m_Info.m_AllowNull AndAlso Not m_Prop.RequiresValue AndAlso Not RequiresValue) Then
				strCaption = GetCaptionByKey("BW2BrowseSelectNone")
				objList.Add(0L, strCaption)
			End If
			Dim portal = Container.ControlDataProvider.Portal
			Dim strFormat As String = m_TranslateFormat
			Dim blnDropDown As Boolean = m_ListAsDropDown
			If blnDropDown Then
				If m_DropDownFormat = "" Then
					strFormat = "DropDown"
				Else
					strFormat = m_DropDownFormat
				End If
			End If
			Dim varIDArray() As Long = Container.BusinessItem.BrowseGetIDs(m_Prop.BrowseGUID, "", strFormat, m_Prop.GetValidationRuleSQL, "")
			' Multi mode applies when BrowseGUID names an object group rather than a single
			' object.
			Dim blnMultiMode As Boolean = portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(m_Prop.BrowseGUID)
			For Each objID In varIDArray
				If strFormat = "" Then
					objList.Add(objID, CStr(objID))
				Else
					Dim strCAPTIONSORTKEY As String = "#sort#"

					Dim strItemValue As String = ""
					' With a marker, the two halves of the format are rendered separately and
					' joined around a fresh marker. For example, "A#sort#B" renders A and B each
					' through the cache, so the marker survives into the caption.
					Dim intIndex As Integer = strFormat.IndexOf(strCAPTIONSORTKEY, StringComparison.InvariantCultureIgnoreCase)

					If intIndex = -1 Then
						' A missing cache text becomes an empty caption rather than Nothing.
						strItemValue = If(portal.Cache.GetItemText(objID, strFormat), "")
					Else
						Dim strFirstPart = portal.Cache.GetItemText(objID, strFormat.Substring(0, intIndex))
						Dim strLastPart = portal.Cache.GetItemText(objID, strFormat.Substring(intIndex + strCAPTIONSORTKEY.Length))
						strItemValue = strFirstPart & strCAPTIONSORTKEY & strLastPart
					End If

					' When BrowseGUID names an object group, each caption gets its object's
					' caption as a prefix, e.g. "Customer: Smith". With a #sort# marker the prefix
					' goes right after the marker, so it stays visible.
					If blnMultiMode AndAlso portal.Cache.CacheExists(objID) Then
						Dim intPrefixIndex As Integer = strItemValue.IndexOf(strCAPTIONSORTKEY, StringComparison.InvariantCultureIgnoreCase)
						strItemValue = strItemValue.Insert(If(intPrefixIndex = -1, 0, intPrefixIndex + strCAPTIONSORTKEY.Length), portal.ConfigurationInfo.BusinessObjectInfos(portal.Cache.GetItemBOID(objID)).CurrentCaption & ": ")
					End If

					Dim strItemPictureName As String = ""
					If portal.Cache.CacheExists(objID) Then
						'Retrieve picture name if, by any chance, there is one.
						Dim strProperties As String() = Split(portal.ConfigurationInfo.BusinessObjectInfos(portal.Cache.GetItemBOID(objID)).CachedProperties.ToLower(System.Globalization.CultureInfo.InvariantCulture), ";")
						' The first cached property whose lowercased name ends in _picturekey or
						' _picturename wins, and the same index i is used to read its value from
						' the cache item.
						For i As Integer = 0 To strProperties.GetUpperBound(0)
							If strProperties(i).EndsWith("_picturekey") OrElse strProperties(i).EndsWith("_picturename") Then strItemPictureName = portal.Cache.GetCacheItem(objID).Values(i) : Exit For
						Next
					End If

					Dim intMagicIndex = strItemValue.IndexOf(strCAPTIONSORTKEY, StringComparison.InvariantCultureIgnoreCase)
					If intMagicIndex > -1 Then
						Dim strLeftPart = strItemValue.Substring(0, intMagicIndex)
						Dim intDashIndex = strLeftPart.IndexOf("-")
						If intDashIndex > -1 Then
							strLeftPart = strLeftPart.Substring(0, intDashIndex)
						End If
						If IsNumeric(strLeftPart) Then
							If intDashIndex > -1 Then
								strItemValue = strLeftPart & strItemValue.Substring(intDashIndex)
							Else
								strItemValue = strLeftPart & strItemValue.Substring(intMagicIndex)
							End If
						End If
					End If

					objList.Add(objID, strItemValue, strItemPictureName)
				End If
			Next
			portal = Nothing

			' Sorting runs before CutToSortKey, so captions still hold their text before the
			' marker while the list is ordered.
			objList.Sort()
			CutToSortKey(objList)
			Return objList
		End Function

		''' <summary>
		''' Maps a click x to a caret position. The left offset and any centre or right alignment
		''' shift are removed, then growing prefixes of m_DisplayValue are measured. With prefix
		''' widths 8 and 16, x 13 lies past the midpoint (16+8-1)\2 = 11 and gives SelectionStart 2,
		''' while x 10 gives 1. Clicks beyond the text change nothing.
		''' </summary>
		Friend Sub SelectXPosition(ByVal x As Integer)
			Dim objGraphics As System.Drawing.Graphics = Container.CreateGraphics
			Dim intLength As Integer = CInt(Skin.ControlSkin.MeasureString(objGraphics, m_DisplayValue).Width)

			x -= m_BaseLeftOffset
			If intLength < Size.Width Then
				Select Case m_Alignment
					Case TextAlignment.Center
						' Centre shift example: width 200 and text width 60 move x left by 100 -
						' 30 = 70.
						x -= CInt(Size.Width / 2) - CInt(intLength / 2)
					Case TextAlignment.Right
						x -= Size.Width - CInt(Skin.ControlSkin.MeasureString(objGraphics, m_DisplayValue).Width)
				End Select
			End If
			Dim intLastPos As Integer = 0
			For i As Integer = 1 To m_DisplayValue.Length
				Dim intPos As Integer = CInt(Skin.ControlSkin.MeasureString(objGraphics, m_DisplayValue.Substring(0, i)).Width)

				If x >= intLastPos AndAlso x <= intPos Then
					If m_Input Is Nothing Then Exit For
					If x >= ((intPos + intLastPos) - 1) \ 2 Then
						m_Input.SelectionStart = i
					Else
						m_Input.SelectionStart = i - 1
					End If
					Exit For
				End If
				intLastPos = intPos
			Next
			objGraphics.Dispose()
		End Sub

		''' <summary>
		''' Selects the day number inside the edit text. Each occurrence of the day's digits is
		''' tried until one has no digit directly before or after it, e.g. for day 1 a "1" inside
		''' "11" is skipped. A value that is not a date returns without selecting.
		''' </summary>
		Private Sub SelectDay()
			Dim datDate As Date
			Dim intDay As Integer
			Dim intPos As Integer
			Dim chrc As Char()

			Try
				datDate = CDate(m_Prop.Value)
			Catch
				Return
			End Try
			intDay = datDate.Day
			intPos = InStr(m_Input.Text, CStr(intDay))
			chrc = m_Input.Text.ToCharArray
			If intPos > 0 Then
				Do Until intPos <= 0
					Dim blnOK As Boolean = True
					If intPos > 1 AndAlso Char.IsDigit(chrc(intPos - 2)) Then blnOK = False
					' The bound check guards the character after the match; a match ending at the
					' last character has no right neighbour to test.
					If intPos - 1 + CStr(intDay).Length <= chrc.GetUpperBound(0) Then
						If Char.IsDigit(chrc(intPos - 1 + CStr(intDay).Length)) Then
							blnOK = False
						End If
					End If
					If blnOK Then
						' InStr is 1-based, so one is subtracted to get the zero-based selection
						' start.
						m_Input.SelectionStart = intPos - 1
						m_Input.SelectionLength = CStr(intDay).Length
						Exit Do
					End If
					intPos = InStr(intPos + 1, m_Input.Text, CStr(intDay))
				Loop
			End If
		End Sub

		''' <summary>
		''' Each caption keeps only the text after its first marker, changing the items in place;
		''' captions without a marker are left as they are.
		''' </summary>
		Private Sub CutToSortKey(ByVal List As ListItems)
			Dim CAPTIONSORTKEY As String = "#sort#"
			Dim strCaption As String

			For i As Integer = 0 To List.Count - 1
				strCaption = List.Item(i).m_CurrentCaption
				Dim intIndex As Integer = strCaption.IndexOf(CAPTIONSORTKEY, StringComparison.InvariantCultureIgnoreCase)
				If intIndex <> -1 Then
					List.Item(i).m_CurrentCaption = strCaption.Substring(intIndex + CAPTIONSORTKEY.Length)
				End If
				strCaption = Nothing
			Next
		End Sub

		''' <summary>
		''' Only the marker itself is removed and both sides are kept, e.g. "A#sort#B" becomes "AB",
		''' where CutToSortKey would keep "B". Nothing becomes an empty string.
		''' </summary>
		Private Function CutSortKey(ByVal Caption As String) As String
			Dim CAPTIONSORTKEY As String = "#sort#"

			Caption = If(Caption, "")
			Dim intIndex As Integer = Caption.IndexOf(CAPTIONSORTKEY, StringComparison.InvariantCultureIgnoreCase)
			If intIndex <> -1 Then
				Dim strCaption1 = Caption.Substring(0, intIndex)
				Dim strCaption2 = Caption.Substring(intIndex + CAPTIONSORTKEY.Length)
				Caption = strCaption1 & strCaption2
			End If
			Return Caption
		End Function

		''' <summary>
		''' Closes the drop-down and disposes the edit box, then runs OnEnter again. If OnEnter
		''' cancels, focus is left.
		''' </summary>
		Private Sub Renew()
			If m_DropDown IsNot Nothing Then
				m_DropDown.Hide()
				m_DropDown = Nothing
			End If
			If m_Input IsNot Nothing Then
				Container.RemoveBox(m_Input)
				m_Input.Dispose()
				m_Input = Nothing
			End If
			Dim blncancel As Boolean = False
			OnEnter(blncancel)
			If blncancel Then
				LeaveFocus()
			End If
		End Sub

		''' <summary>
		''' Without a container or business item, the caption falls back to the raw caption key,
		''' then the finder name, then the property name. With a business item, a caption key is
		''' translated directly. Otherwise the business item resolves the finder name or the
		''' property's stream full name using the control's translation settings.
		''' </summary>
		Public Sub SetCaption()
			If Container Is Nothing OrElse Container.BusinessItem Is Nothing Then
				Dim strCaption As String

				strCaption = m_CaptionKey
				If strCaption = "" Then
					If m_PropFinder <> "" Then
						strCaption = m_PropFinder
					ElseIf m_Prop IsNot Nothing Then
						strCaption = m_Prop.Name
					End If
				End If
				m_CurrentCaption = strCaption
			ElseIf m_CaptionKey <> "" Then
				m_CurrentCaption = GetCaptionByKey(m_CaptionKey)
			ElseIf m_PropFinder <> "" Then
				m_CurrentCaption = Container.BusinessItem.GetCaptionByKey(m_CaptionKey, m_PropFinder, m_Translation, m_TranslateFormat)
			ElseIf m_Prop IsNot Nothing Then
				m_CurrentCaption = Container.BusinessItem.GetCaptionByKey(m_CaptionKey, m_Prop.StreamPropertyFullName, m_Translation, m_TranslateFormat)
			Else
				m_CurrentCaption = ""
			End If
		End Sub

	End Class
End Namespace
