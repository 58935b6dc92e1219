' Renders the input control's resting appearance and exposes its configurable properties.
' OnRefresh works out a skin state and caption state from focus, enablement, protection and
' whether the bound property is empty. It then picks a control type (browse, dropdown, date,
' checkbox) from the property's data type and list settings, and draws in turn the caption, frame,
' optional colour swatch, content icon, right-hand style icons and finally the value text. The
' left, upper and right offsets are reset at the start of each refresh and grow as pieces are
' drawn, so text placement depends on that drawing order. Cache and item-update handlers
' retranslate an ID-bound value, then either renew the open text box or repaint.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms

Namespace Controls
Partial Public Class InputControl
    Inherits Forms.Control
    Implements IPropertyControl

#Region "Lokale Variablen"

#End Region

#Region "Zeichnen"

    ''' <summary>
    ''' Called for every repaint. When no property is bound or the control is fully protected, only
    ''' an empty frame is drawn. Otherwise this fills m_DisplayValue, m_ShowToolTip,
    ''' m_ShowCaptionTT, m_ContentTypeIndex and the three offsets, which other parts of the class
    ''' read after painting.
    ''' </summary>
    Protected Overrides Sub OnRefresh(ByVal Draw As Drawing)
        Dim Icon As System.Drawing.Icon
        Dim ContentType As String

        Draw.GetGraphics().TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault
        ' Definitionen
        Dim state As Skin.ControlState = 0       ' Status
        Dim capState As Skin.CaptionState = 0    ' Captionfarbe-Status
        Dim type As Skin.ControlType = BW2Browser.Skin.ControlType.Default        ' Controltyp

        ' SkinOffsets
        m_LeftOffset = m_BaseLeftOffset
        ' The offsets are reset here because the steps below only ever add to them with +=.
        ' Without the reset they would grow on every repaint.
        m_UpperOffset = m_BaseUpperOffset
        m_RightOffset = 0

        ' State merken
        If (Active OrElse m_StickyFocus OrElse m_Input IsNot Nothing) AndAlso Enabled AndAlso (m_Prop Is Nothing OrElse Not m_Prop.ReadOnly) AndAlso Me.Protection = Forms.RoleProtector.ProtectionLevel.ReadWrite Then
            ' The focused look needs an active control, sticky focus or an open text box, plus an
            ' enabled control, a writable property (or none) and ReadWrite protection. Disabled is
            ' set only when the control cannot take focus, so an editable control that is not
            ' focused keeps state 0.
            state = state + BW2Browser.Skin.ControlState.Focus
        Else
            ' Disabled setzen
            If Not Me.CanReceiveFocus Then
                state = state + BW2Browser.Skin.ControlState.Disabled
            End If
        End If

        ' Captionstate merken
        If m_Prop IsNot Nothing Then
            ' Caption markers apply only while the property is empty. Required takes priority over
            ' Recommended and also flags the frame with RequiresCorrection; either the property's
            ' own flag or the control's RequiresValue triggers it.
            If m_Prop.IsEmpty Then
                If m_Prop.RequiresValue OrElse Me.RequiresValue Then
                    capState = BW2Browser.Skin.CaptionState.Required
                    state = state + BW2Browser.Skin.ControlState.RequiresCorrection
                ElseIf m_Prop.RecommendedValue Then
                    capState = BW2Browser.Skin.CaptionState.Recommended
                End If
            End If

            ' Standardcontroltyp anhand der Eigenschaft bestimmen, falls kein Kontrolle vorhanden ist
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then type = BW2Browser.Skin.ControlType.CheckBox
        End If

        ' Caption zeichnen
        If m_CurrentCaption <> "" AndAlso m_CaptionWidth > 2 Then
            ' The caption occupies the left strip of width m_CaptionWidth and is trimmed with an
            ' ellipsis. It is skipped when the caption text is empty or the strip is 2 px or
            ' narrower.
            Me.Skin.ControlSkin.DrawCaption(Draw, New System.Drawing.Rectangle(0, 0, m_CaptionWidth, Size.Height), _
		 				m_CurrentCaption, _
		 				state, _
		 				capState, _
		 				New Skin.TextRenderInfo(BW2Browser.Skin.TextAlignment.Left, BW2Browser.Skin.TextAlignment.Center, System.Drawing.StringTrimming.EllipsisCharacter))

            ' The untrimmed caption is measured against the strip. For example, a 120 px caption
            ' in a 100 px strip sets the caption tooltip flag. The flag is only rewritten when a
            ' caption is drawn.
            Dim Width As Integer = CInt(Draw.GetTextWidth(m_CurrentCaption, Me.Skin.ControlSkin.Font))
            m_ShowCaptionTT = Width > m_CaptionWidth
        End If

        '  Anzuzeigenden Text bestimmen
        Dim GetContent As Boolean = False
        ' Everything from here to the Else branch runs only for a bound property that is not fully
        ' protected.
        If m_Prop IsNot Nothing AndAlso Me.Protection <> Forms.RoleProtector.ProtectionLevel.FullProtection Then

            ' Bestimmen des Controltypes
            Dim style As String() = New String() {}
            ' The first matching branch decides the type, so the order matters. Browse GUIDs on
            ' ID/GUID properties come first: a tID property with a BrowseGUID becomes Browse, or
            ' DropDown when ListAsDropDown is True. Multi-select lists always browse. Strict lists
            ' browse unless ListAsDropDown is set, and any other list is a dropdown.
            If (Me.m_Prop.BrowseGUID <> "" OrElse m_SpecialBrowseGUID <> "") AndAlso (m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
                ' Suchenwahl
                If m_ListAsDropDown Then
                    ' Dropdown
                    type = BW2Browser.Skin.ControlType.DropDown
                Else ' Benutzer hat das Recht, eine Auflistung zwingend als Dropdown aufzurufen
                    ' Browse
                    type = BW2Browser.Skin.ControlType.Browse
                End If
            ElseIf m_Prop.ListItems IsNot Nothing AndAlso m_Prop.ListItems.Type = OblaTec.BW2Browser.Tools.ListItems.ListItemsType.MultiSelect Then
                'MultiSelect
                type = BW2Browser.Skin.ControlType.Browse
            ElseIf m_Prop.ListItems IsNot Nothing AndAlso m_Prop.ListStrict AndAlso Not m_ListAsDropDown Then
                ' Auflistung 
                type = BW2Browser.Skin.ControlType.Browse
            ElseIf m_Prop.ListItems IsNot Nothing Then
                ' Dropdown-Auflistung
                type = BW2Browser.Skin.ControlType.DropDown
            ElseIf m_SQLListItemsStatement <> "" Then  ' und SQLListe
                ' SQL-Liste (immer als SAP Browse)
                If m_ListAsDropDown Then
                    ' SQL-backed lists follow the same ListAsDropDown switch as browse GUIDs. A
                    ' special browse GUID without a list always browses, and dates use the Date
                    ' type unless forced to a dropdown.
                    type = BW2Browser.Skin.ControlType.DropDown
                Else ' Benutzer hat das Recht, eine Auflistung zwingend als Dropdown aufzurufen
                    ' Browse
                    type = BW2Browser.Skin.ControlType.Browse
                End If
            ElseIf m_SpecialBrowseGUID <> "" Then
                ' Suchenwahl (immer als SAP Browse)
                type = BW2Browser.Skin.ControlType.Browse
            ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                ' Kalender
                If m_ListAsDropDown Then
                    ' Dropdown
                    type = BW2Browser.Skin.ControlType.DropDown
                Else ' Benutzer hat das Recht, eine Auflistung zwingend als Dropdown aufzurufen
                    ' Browse
                    type = BW2Browser.Skin.ControlType.Date
                End If
            Else            ' kein besonderer Typ
                ' Reached only when no list, browse or date case applied. Booleans keep the
                ' CheckBox type chosen earlier, and colours become a dropdown.
                Select Case m_Prop.DataType
                    ' ContentType receives the icon key "TriState", "True" or "False". A tri-state
                    ' property with a Nothing value shows the third state. GetContent flags the
                    ' checkbox for the read-only overlay drawn later.
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                        ' CheckBox
                        If m_Prop.ContentType = PropertyInfo.ContentType.ctTriState Then
                            ' TriState
                            If m_Prop.Value Is Nothing Then ' Nichts angegeben
                                ' TriState auslesen
                                ContentType = "TriState"    ' CheckedTriState
                            ElseIf CBool(m_Prop.Value) Then    ' Wahr
                                ContentType = "True"
                            ElseIf CBool(m_Prop.Value) = False Then   ' Falsch
                                ContentType = "False"
                            End If
                        Else    ' normale CheckBox
                            ' For an ordinary checkbox, CBool of a Nothing value yields False, so
                            ' an unset boolean shows as unchecked.
                            If CBool(m_Prop.Value) Then    ' Wahr
                                ContentType = "True"
                            Else     ' Falsch
                                ContentType = "False"
                            End If
                        End If
                        GetContent = True
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor
                        type = BW2Browser.Skin.ControlType.DropDown
                End Select
            End If

            ' Icons erstellen
            If type = BW2Browser.Skin.ControlType.Browse Then
                ' style collects icon names drawn at the right edge, and the browse or dropdown
                ' button always takes index 0.
                style = New String() {"Browse"}
            ElseIf type = BW2Browser.Skin.ControlType.DropDown Then
                style = New String() {"DropDown"}
            End If

            ' Core zeichnen
            Me.Skin.ControlSkin.DrawInputControl(Draw, New System.Drawing.Rectangle(m_CaptionWidth, 0, Me.Size.Width - m_CaptionWidth, Me.Size.Height), state, type)

            ' The colour swatch is drawn 20 px wide just after the caption. m_LeftOffset then
            ' grows by 20 so the value text starts to its right. The temporary icon is disposed in
            ' Finally whether or not drawing succeeded.
            If Me.m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor Then
                Try
                    ' ColorPicture zeichnen

                    ' Symbol erstellen
                    Dim rect As New Rectangle(0, 0, 20, Size.Height - 3)
                    Icon = IconColor(rect)

                    ' zeichnen
                    Draw.DrawPicture(New Point(m_CaptionWidth + m_LeftOffset - 1, 1), New Size(20, Size.Height - 3), Icon)
                Catch ex As Exception
                Finally
                    ' Icon löschen
                    If Icon IsNot Nothing Then Icon.Dispose()
                End Try

                m_LeftOffset += 20
            End If

            '  Contenttype-Picture in ControlSkins einhängen, falls kein anderes zuständig ist
            If m_Prop.ContentType <> PropertyInfo.ContentType.ctNormal AndAlso Not m_ContentTypePic Is Nothing Then
                ' The content-type picture is appended after any button. m_ContentTypeIndex
                ' records its slot: 1 when a Browse or DropDown icon sits at 0, and 0 otherwise.
                ' It is -1 when there is no such picture.
                m_ContentTypeIndex = style.Length
                ReDim Preserve style(style.GetUpperBound(0) + 1)
                style(m_ContentTypeIndex) = m_ContentTypePic
            Else
                m_ContentTypeIndex = -1
            End If

		    '  Bild zeichnen
            If m_Prop.ContentType = PropertyInfo.ContentType.ctPictureName OrElse m_DrawPicture Then
				' For picture-name content, a missing picture still reserves 16 px for the picture
				' cursor. An existing picture becomes the content icon instead.
				If m_PictureContentPicture Is Nothing Then
					m_LeftOffset += 16 ' mindestens 16 Platz für den Picturecursor lassen
				Else
                    ContentType = m_PictureContentPicture
                End If
            End If

			'  Referenzbild zeichnen
			If m_Prop.ListItems IsNot Nothing AndAlso m_Prop.ListItems.SelectedItem IsNot Nothing Then
                ' The selected list item's picture overrides any earlier content icon, but only if
                ' the icon exists. An item without a PictureID clears the content icon entirely,
                ' even one chosen just above.
                If m_Prop.ListItems.SelectedItem.PictureID <> "" Then
                    If Container.BusinessItem.IconExists(m_Prop.ListItems.SelectedItem.PictureID) Then
                        ContentType = m_Prop.ListItems.SelectedItem.PictureID
                    End If
                Else
                    ContentType = Nothing
                End If
            End If

			'  EreignisBild zeichnen
            If (m_WasInvalidValue OrElse _
                (m_Prop IsNot Nothing AndAlso (m_Prop.IsDataMissing OrElse m_Prop.BusinessItem Is Nothing OrElse m_Prop.BusinessItem(m_Prop) <> "")))  _
                AndAlso (Container.BusinessItem.IconExists("RequiresValue") AndAlso Container.Host.WarningLevel > 0) Then
                ' The warning icon is appended last when a value was rejected, data is missing,
                ' there is no business item, or the business item reports text for this property.
                ' It also needs the icon to exist and a host warning level above 0. ReDim to
                ' style.Length grows the array by one: length 1 gives upper bound 1, so the new
                ' slot is index 1.
                ReDim Preserve style(style.Length)
                style(style.GetUpperBound(0)) = "RequiresValue"
            End If

			'  Style zeichnen
			Dim IconPosX As Integer = 0
            ' The defaults give left alignment, with the content icon placed 1 px left of the
            ' caption edge (IconTextOffset -1).
            Dim Alignment As Skin.IconAlignment = BW2Browser.Skin.IconAlignment.Left
            Dim IconTextOffset As Integer = -1
			If ContentType IsNot Nothing Then
				Dim ImageWidth = 16

				Select Case m_Alignment
                    Case TextAlignment.Center
                        Alignment = BW2Browser.Skin.IconAlignment.Center
                        ' Example for a 200 px wide control: centred gives IconPosX = 100 - 8 =
                        ' 92, and the icon rectangle shifts by the same amount; right-aligned
                        ' gives IconPosX = 184, while the rectangle offset stays -1.
                        IconPosX = CInt(Me.Size.Width / 2) - CInt(ImageWidth / 2)
                        IconTextOffset = IconPosX
                    Case TextAlignment.Right
                        Alignment = BW2Browser.Skin.IconAlignment.Right
                        IconPosX = Me.Size.Width - ImageWidth
                    Case Else
                End Select

                ' Checkbox-tristatte zeichnen
                If GetContent Then
                    ' A checkbox that is disabled or read-only has its frame redrawn over the full
                    ' width in the ROnly state before the check icon is drawn.
                    If Not Enabled OrElse m_Prop.ReadOnly Then
                        Me.Skin.ControlSkin.DrawInputControl(Draw, New System.Drawing.Rectangle(m_CaptionWidth, 0, Me.Size.Width, Me.Size.Height), BW2Browser.Skin.ControlState.ROnly, type)
                    End If
                End If

                '  Content zeichnen (= code)
                Me.Skin.ControlSkin.DrawImage(Draw, New System.Drawing.Rectangle(m_CaptionWidth + IconTextOffset, 0, 16, Size.Height), ContentType, state, New Skin.IconInfo(Alignment, BW2Browser.Skin.IconAlignment.Center))
                ' The value text must start after the icon, so m_LeftOffset grows by IconPosX +
                ' 16. That is +16 when left-aligned and +108 for the centred example above.
                m_LeftOffset += IconPosX + ImageWidth
            End If

            '  Style zeichnen
            If style.Length > 0 AndAlso Enabled AndAlso Not m_Prop.ReadOnly AndAlso InStr(m_Translation, "\") <= 0 Then
                Dim k As Integer
                ' Each style icon is right-aligned inside a rectangle that shrinks by 16 px per
                ' index. Index 0 therefore sits at the far right, index 1 16 px to its left, and
                ' so on, and m_RightOffset grows 16 per icon. No icons are drawn when the control
                ' is disabled or read-only, or when m_Translation contains a backslash.
                For k = 0 To style.GetUpperBound(0)
                    m_RightOffset += 16
                    Me.Skin.ControlSkin.DrawImage(Draw, New System.Drawing.Rectangle(0, 0, Me.Size.Width - k * 16, Me.Size.Height), style(k), 0, New Skin.IconInfo(BW2Browser.Skin.IconAlignment.Right, BW2Browser.Skin.IconAlignment.Center))
                Next
            End If
            ' A 2 px right margin is always kept, even when no icons were drawn.
            m_RightOffset += 2


		    '  Anzeigewert bestimmen
            m_DisplayValue = GetDisplayValue()
            ' m_DisplayValue keeps the real formatted value, which the DisplayValue property and
            ' the background check below read. The local copy may be replaced by a placeholder
            ' caption.
            Dim Display As String = m_DisplayValue

            Dim FallbackDisplayed As Boolean = False
            ' Empty text or an active fallback selects the fallback text style passed to measuring
            ' and drawing.
            If m_IsFallbackDisplayed OrElse Display = "" Then
                FallbackDisplayed = True
            End If

            If Display = "" AndAlso m_Prop IsNot Nothing Then
	            Dim NewValue = m_Prop.Value

				' For an empty display, an empty property is judged by its fallback default value
				' rather than its actual value.
				If m_Prop.IsEmpty Then
					NewValue = m_Prop.FallbackDefaultValue
				End If

                Dim Caption As String = ""
                ' Server-resolved values show a localised placeholder: "GeneratedOnServer" in
                ' general, "ResolveAutoNumber" for auto numbers, and nothing for ResolveID. A
                ' property auto-numbered on save also shows "ResolveAutoNumber" before it has a
                ' resolver value.
                If TypeOf NewValue Is IResolver Then
                    Caption = "GeneratedOnServer"
                    If TypeOf NewValue Is ResolveAutoNumber Then
                        Caption = "ResolveAutoNumber"
                    ElseIf TypeOf NewValue Is ResolveID Then
                        Caption = ""
                    End If
                ElseIf m_Prop.m_Info.m_AutoNumber = PropertyInfo.AutoNumberType.OnSave Then
                    Caption = "ResolveAutoNumber"
                End If

                If Caption <> "" Then
                    Display = Me.GetCaptionByKey(Caption)
                End If
            End If

            If Display <> "" Then
                ' Wert zeichnen
                Dim cSize As SizeF = Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics(), Display, New Skin.TextRenderInfo(FallbackDisplayed))
                ' The measured width of the text, using the same fallback style as drawing, drives
                ' both alignment and the tooltip decision.
                Dim TextWidth As Integer = CInt(cSize.Width)

                ' Rejected input is painted dark red through the draw object's font brush.
                If m_WasInvalidValue Then
                    Draw.FontBrush = Brushes.DarkRed
                End If

                ' Example: caption 100, left offset 3, width 300 and text 80. Left alignment
                ' starts at 103, centred at 103 + 150 - 40 = 213, and right-aligned at 103 + 300 -
                ' 80 = 323.
                Dim StartOffsetX As Integer = m_CaptionWidth + m_LeftOffset
                Dim Align As Skin.TextAlignment = BW2Browser.Skin.TextAlignment.Left

                Select Case m_Alignment
                    Case TextAlignment.Center
                        StartOffsetX += CInt(Me.Size.Width / 2) - CInt(TextWidth / 2)
                    Case TextAlignment.Right
                        StartOffsetX += Me.Size.Width - TextWidth
                        Align = BW2Browser.Skin.TextAlignment.Right
                    Case Else
                End Select

                ' The tooltip is needed when the text is wider than the space left after the start
                ' position and the right icons. Left-aligned with caption 100, left offset 3,
                ' width 300 and right offset 18 leaves 179 px, so 200 px of text sets
                ' m_ShowToolTip.
                Dim BackRect As New System.Drawing.Rectangle(m_CaptionWidth + m_LeftOffset, 0, Me.Size.Width - StartOffsetX - m_RightOffset, Me.Size.Height)
                m_ShowToolTip = TextWidth > BackRect.Width


                ' Text is clipped to the area between the left offset and the right icons, with 1
                ' px spare. It is trimmed per character and centred vertically.
                Me.Skin.ControlSkin.DrawText(Draw, _
                    New System.Drawing.Rectangle(m_CaptionWidth + m_LeftOffset, 0, Me.Size.Width - m_CaptionWidth - m_RightOffset - 1, Me.Size.Height), _
                    Display, _
                    state, _
                    New Skin.TextRenderInfo(Align, BW2Browser.Skin.TextAlignment.Center, FallbackDisplayed, System.Drawing.StringTrimming.Character))
            Else
                ' With nothing drawn, no value tooltip is offered.
                m_ShowToolTip = False
            End If

            ' Hintergrund zeichnen, falls nötig
            If m_RepaintLeftOver AndAlso m_DisplayValue = "" AndAlso m_Prop IsNot Nothing AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                ' Wert nicht im Cache vorhanden
                Dim Offset As Point = CalculateOffset(Me.Container)
                ' For an empty boolean with RepaintLeftOver set, the container background is
                ' repainted to the right of the content icon, starting at caption + IconPosX + 16.
                ' The container's offset, context and base rectangle are used so the fill lines up
                ' with the surrounding background.
                Dim Context As Skin.ControlContext = GetControlContext(Me.Container)
                Dim fRect As Rectangle = GetBaseRectangle(Me.Container)

                ' Hintergrund zeichnen
                Me.Skin.ControlSkin.DrawInputControlBackground(Draw, _
                                                           fRect, _
                                                           New System.Drawing.Rectangle(m_CaptionWidth + IconPosX + 16, 0, Me.Size.Width - m_CaptionWidth - IconPosX, Me.Size.Height), _
                                                           Offset, _
                                                           Context, _
                                                           type)
            End If
        Else
            ' Eingabefeld zeichnen
            Me.Skin.ControlSkin.DrawInputControl(Draw, New System.Drawing.Rectangle(m_CaptionWidth, 0, Me.Size.Width - m_CaptionWidth - 1, Me.Size.Height - 1), state, type)
            ' An unbound or fully protected control shows only the frame, and the tooltip flag is
            ' set to True.
            m_ShowToolTip = True
        End If
    End Sub

    ''' <summary>
    ''' Builds a small colour-swatch icon for colour properties. The bitmap is 1 px larger than rect
    ''' in both directions so the black border drawn along rect's right and bottom edges fits inside
    ''' it. Returns Nothing if any step throws; the caller owns and disposes the returned icon.
    ''' </summary>
    Private Function IconColor(ByVal rect As Rectangle) As System.Drawing.Icon

		Dim Icon As System.Drawing.Icon = Nothing
        Dim Image As System.Drawing.Bitmap
        Dim Draw As System.Drawing.Graphics

        Try
            ' Farbmuster erstellen
            Image = New System.Drawing.Bitmap(rect.Width + 1, rect.Height + 1)
            ' The graphics object draws onto the bitmap. Both are disposed in Finally once the
            ' icon has been made from them.
            Draw = System.Drawing.Graphics.FromImage(Image)

            Draw.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            ' The brush is created only while m_ColorBrush is Nothing. Later calls reuse it with
            ' the colour it was first built from.
            If m_ColorBrush Is Nothing Then m_ColorBrush = New SolidBrush(CType(m_Prop.Value, System.Drawing.Color))
            ' A Nothing or empty colour shows a WhiteSmoke box with four short blue strokes
            ' instead of a colour fill.
            If m_Prop.Value IsNot Nothing AndAlso Not CType(m_Prop.Value, System.Drawing.Color).IsEmpty Then
                Draw.FillRectangle(m_ColorBrush, rect)
            Else
                Draw.FillRectangle(Brushes.WhiteSmoke, rect)

                ' Fragezeichnen zeichnen
                Draw.DrawLine(Pens.CornflowerBlue, rect.Left + 5, rect.Top + 5, rect.Left + 7, rect.Top + 3)
                Draw.DrawLine(Pens.CornflowerBlue, rect.Left + 5, rect.Top + 8, rect.Left + 10, rect.Top + 3)
                Draw.DrawLine(Pens.CornflowerBlue, rect.Left + 7, rect.Top + 9, rect.Left + 13, rect.Top + 3)
                Draw.DrawLine(Pens.CornflowerBlue, rect.Left + 11, rect.Top + 8, rect.Left + 14, rect.Top + 5)
            End If

            ' The frame is drawn after the fill so it stays visible on top of the colour.
            Draw.DrawRectangle(Pens.Black, rect)

            ' When the control is disabled or read-only, a 160-alpha overlay in the container's
            ' back colour fades the swatch.
            If Not Enabled OrElse m_Prop.ReadOnly Then
                ' ColorPicture zeichnen
                Using FadeBrush As New SolidBrush(System.Drawing.Color.FromArgb(160, Container.Backcolor))
                    Draw.FillRectangle(FadeBrush, rect)
                End Using
            End If

            ' The icon is produced before the Finally block disposes the bitmap it is made from.
            Icon = ImageCache.ConvertBitmapToIcon(Image)
        Catch ex As Exception
        Finally
            If Draw IsNot Nothing Then Draw.Dispose()
            If Image IsNot Nothing Then Image.Dispose()
        End Try

		Return Icon
	End Function

#End Region


#Region "Events"

	''' <summary>
	''' The caption is recomputed only when the changed translation key matches the caption key,
	''' ignoring case. The control repaints only if the resulting text actually differs.
	''' </summary>
	Protected Overrides Sub OnPortalTranslationChanged(ByVal ID As Long, ByVal Key As String)
		If m_CaptionKey <> "" AndAlso String.Equals(Key, m_CaptionKey, StringComparison.InvariantCultureIgnoreCase) Then
			Dim OldCaption As String = m_CurrentCaption
			SetCaption()
			If OldCaption <> m_CurrentCaption Then InvalidateDisplay()
		End If
	End Sub


	''' <summary>
	''' Context help moves keyboard focus into the text box when one is open.
	''' </summary>
	Protected Overrides Sub OnShowContextHelp()
        If Not m_Input Is Nothing Then
            m_Input.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The inner text box is renamed along with the control so both names stay the same.
    ''' </summary>
    Protected Overrides Sub OnNameChange(ByVal NewName As String)
        MyBase.OnNameChange(NewName)

        If Not m_Input Is Nothing Then
            m_Input.Name = NewName
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to ID properties with a browse GUID whose value equals the updated item and that
    ''' are not yet in the portal cache. The ID is retranslated first, then the open text box is
    ''' renewed or the display invalidated. A Nothing value converts to 0 through CLng.
    ''' </summary>
    Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemUpdated
        If m_Prop IsNot Nothing Then
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                'ID gefunden, prüfen, ob der Wert reicht
                If m_Prop.BrowseGUID <> "" AndAlso ItemID = CLng(m_Prop.Value) AndAlso Not Container.ControlDataProvider.Portal.Cache.CacheExists(ItemID) Then
                    TranslateID()

                    If m_Input IsNot Nothing Then
                        ' im Inputmodus erneuern
                        Renew()
                    Else
                        ' Der richtige Wert wurde erkannt
                        InvalidateDisplay()
                    End If
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ID and Integer values are compared directly with the changed item. GUID values are first
    ''' resolved to an item ID through the portal, and an empty GUID is skipped. On a match the same
    ''' retranslate-then-renew-or-repaint sequence as ItemUpdated runs.
    ''' </summary>
    Private Sub m_App_CacheChanged(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo, ByVal Delete As Boolean) Handles m_App.CacheChanged
        If m_Prop IsNot Nothing AndAlso m_Prop.BrowseGUID <> "" Then
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger Then
                'ID gefunden, prüfen, ob der Wert reicht
                If ItemID = CLng(m_Prop.Value) Then
                    TranslateID()

                    If m_Input IsNot Nothing Then
                        ' im Inputmodus erneuern
                        Renew()
                    Else
                        ' Der richtige Wert wurde erkannt
                        InvalidateDisplay()
                    End If
                End If
            ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                Dim GUID As String = CType(m_Prop.Value, String)

                If GUID <> "" Then
                    Dim CompID = Application.Portal.GetItemIDbyGUID(GUID)

                    If ItemID = CompID Then
                        TranslateID()

                        If m_Input IsNot Nothing Then
                            ' im Inputmodus erneuern
                            Renew()
                        Else
                            ' Der richtige Wert wurde erkannt
                            InvalidateDisplay()
                        End If
                    End If
                End If
            End If
        End If
	End Sub

#End Region


#Region "Eigenschaften"

    ''' <summary>
    ''' The setter ORs the flag into the bound property. Setting True and then False leaves the
    ''' property required, while OnRefresh stops checking the control's own flag.
    ''' </summary>
    Protected Property RequiresValue() As Boolean
        Get
            Return m_RequiresValue
        End Get
        Set(ByVal Value As Boolean)
            m_RequiresValue = Value
            If m_Prop IsNot Nothing Then
                m_Prop.RequiresValue = m_Prop.RequiresValue Or m_RequiresValue
            End If
        End Set
    End Property

    Public Property EditOnce() As Boolean
        Get
            Return m_EditOnce
        End Get
        Set(ByVal Value As Boolean)
            m_EditOnce = Value
        End Set
    End Property

    ' Schriftart
    Public Overloads Property Font() As System.Drawing.Font
        Get
            ' The getter always returns the skin font. The setter only passes the font to an open
            ' text box and repaints.
            Return Me.Skin.ControlSkin.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            If Not m_Input Is Nothing Then m_Input.Font = Value

            InvalidateDisplay()
        End Set
    End Property

    ' Gibt an, ob der Inhalt nach dem Selektieren (durch TAB) automatisch Ausgewählt werden soll
    Public Property AutoSelectAll() As Boolean
        Get
            Return m_AutoSelectAll
        End Get
        Set(ByVal Value As Boolean)
            m_AutoSelectAll = Value
        End Set
    End Property

    ' Gibt an, ob der Hintergrund gezeichnet werden soll, wenn kein Wert im Anzeigefeld gibt
    Friend Overloads Property RepaintLeftOver() As Boolean
        Get
            Return m_RepaintLeftOver
        End Get
        Set(ByVal Value As Boolean)
            m_RepaintLeftOver = Value
        End Set
    End Property


    Public Property PropertyName() As String Implements IPropertyControl.PropertyName
        Get
            ' Returns an empty string when no property is bound.
            If m_Prop Is Nothing Then
                Return ""
            Else
                Return m_Prop.Name
            End If
        End Get
        Set(ByVal value As String)
            ' Binds only when the name is non-empty and exists on the container's business item;
            ' any other name unbinds and repaints.
            If Container.BusinessItem.Properties.Exists(value) AndAlso value <> "" Then
                ' einer Item zugewiesen werden
                SetProperty(Container.BusinessItem.Properties(value))
            Else
                ' kein Property zugewiesen
                m_Prop = Nothing

                InvalidateDisplay()
            End If

            ' Contenttype genaustellen
            If Not m_Prop Is Nothing Then
                ' After binding, a non-empty content-type icon name replaces m_ContentTypePic. An
                ' empty name leaves the previous picture in place.
                Dim IconName As String = m_Prop.GetContenTypeIconName()
                If IconName <> "" Then m_ContentTypePic = IconName
            End If
        End Set
    End Property

    Public ReadOnly Property ConfiguredPropertyName() As String Implements IPropertyControl.ConfiguredPropertyName
        Get
            ' The configured finder text takes precedence over the bound property's full stream
            ' name.
            If m_PropFinder <> "" Then
                Return m_PropFinder
            ElseIf m_Prop IsNot Nothing Then
                Return m_Prop.StreamPropertyFullName
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property IsLinkable() As Boolean
        Get
            ' True only when linking is allowed and the bound property has a browse GUID.
            Return m_AllowLink AndAlso Not m_Prop Is Nothing AndAlso m_Prop.BrowseGUID <> ""
        End Get
    End Property

    Public Property DefaultDateFormat() As String
        Get
            Return m_DefaultDateFormat
        End Get
        Set(ByVal value As String)
            m_DefaultDateFormat = value
            ' Changing the default date format immediately revalidates the property's format.
            ValidatePropertyFormat()
        End Set
    End Property

    Public Property ChangeEveryKey() As Boolean
        Set(ByVal Value As Boolean)
            ' A true value is stored only for string properties bound at the moment of setting.
            ' Setting it before binding stores False.
            If m_Prop Is Nothing OrElse m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tString Then Value = False
            m_ChangeEveryKey = Value
        End Set
        Get
            ' Picture-name content always reports True, whatever value is stored.
            If (m_Prop IsNot Nothing AndAlso m_Prop.ContentType = PropertyInfo.ContentType.ctPictureName) Then
                Return True
            Else

                Return m_ChangeEveryKey
            End If
        End Get
    End Property

    Public Property Translation() As String
        Get
            Return m_Translation
        End Get
        Set(ByVal Value As String)
            m_Translation = Value
        End Set
    End Property

    Public Property ValueFormat() As String
        Get
            ' A standard format is supplied only when no explicit format or translation is set, a
            ' property is bound, and it has no list items. Integers, decimals and dates get their
            ' standard formats; other types return the stored, empty format.
            If m_ValueFormat = "" AndAlso m_Translation = "" AndAlso Not m_Prop Is Nothing AndAlso m_Prop.ListItems Is Nothing Then
                Select Case m_Prop.DataType
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                        Return m_StandardFormatInteger
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                        Return m_StandardFormatDecimal
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                        Return m_StandardFormatDate
                    Case Else
                        Return m_ValueFormat
                End Select
            Else
                Return m_ValueFormat
            End If
        End Get
        Set(ByVal Value As String)
            m_ValueFormat = Value
        End Set
    End Property

    Public Property ListAsDropDown() As Boolean
        Get
            Return m_ListAsDropDown
        End Get
        Set(ByVal value As Boolean)
            ' Repaints only on a real change, because the flag alters the control type chosen in
            ' OnRefresh.
            If m_ListAsDropDown <> value Then
                m_ListAsDropDown = value

                ' Auf Änderung reagieren
                InvalidateDisplay()
            End If
        End Set
    End Property

    Public ReadOnly Property DisplayValue() As String
        Get
            ' After a rejected entry, the text the user typed is reported instead of the value
            ' formatted at the last refresh.
            If m_WasInvalidValue Then
                Return m_LastValue
            Else
                Return m_DisplayValue
            End If
        End Get
    End Property

    Public Property CaptionKey() As String Implements IPropertyControl.CaptionKey
        Get
            Return m_CaptionKey
        End Get
        Set(ByVal Value As String)
            ' The caption is rebuilt from the new key, and the control repaints only when the
            ' visible caption changed.
            If Value <> m_CaptionKey Then
                Dim OldCaption As String = m_CurrentCaption
                m_CaptionKey = Value
                SetCaption()
                If OldCaption <> m_CurrentCaption Then InvalidateDisplay()
            End If
        End Set
    End Property

    Public Property CurrentCaption() As String Implements IPropertyControl.CurrentCaption
        Get
            Return m_CurrentCaption
        End Get
        Set(ByVal Value As String)
            ' Assigning the same caption again does not repaint.
            If m_CurrentCaption <> Value Then
                m_CurrentCaption = Value
                InvalidateDisplay()
            End If
        End Set
    End Property


    Public Property CaptionWidth() As Integer Implements IPropertyControl.CaptionWidth
        Get
            ' While right-aligned, the getter reports the layout width, because the drawing width
            ' is set by SetRightAlign. The setter is ignored in that mode; otherwise it updates
            ' both widths.
            If m_RightAlign Then
                Return m_LayoutCaptionWidth
            Else
                Return m_CaptionWidth
            End If
        End Get
        Set(ByVal Value As Integer)
            If m_LayoutCaptionWidth <> Value AndAlso Not m_RightAlign Then
                m_LayoutCaptionWidth = Value
                m_CaptionWidth = Value

                InvalidateDisplay()
            End If
        End Set
    End Property

    Public ReadOnly Property InnerTextBox() As System.Windows.Forms.TextBox
        Get
            ' The rest of the class treats a non-Nothing text box as being in input mode.
            Return m_Input
        End Get
    End Property

    Public ReadOnly Property AutoDrawCaption() As Boolean Implements IPropertyControl.AutoDrawCaption
        Get
            ' Always False because OnRefresh draws the caption itself.
            Return False
        End Get
    End Property

    Public Property BackgroundColor() As System.Drawing.Color
        Get
            Return m_BackgroundColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_BackgroundColor = Value
        End Set
    End Property

    Public Shadows Property Alignment() As TextAlignment
        Get
            Return m_Alignment
        End Get
        Set(ByVal Value As TextAlignment)
            ' Used by OnRefresh for both content icon and text placement. Setting it does not
            ' trigger a repaint.
            m_Alignment = Value
        End Set
    End Property

    Public ReadOnly Property PasswordChar() As String
        Get
            Return m_PasswordChar
        End Get
    End Property

    Friend Sub SetPasswordChar(PasswordChar As String)
        m_PasswordChar = PasswordChar
    End Sub

    Private Sub SetRightAlign()
        ' RightAlign einstellen
        If Not m_Prop Is Nothing Then
            Try
                ' Applies only to boolean properties. Right alignment widens the caption to leave
                ' 16 px for the checkbox icon, for example 184 px on a 200 px control. Otherwise
                ' the layout width is restored, and both paths refresh.
                If m_RightAlign AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                    ' rechtsbündig-Ausrichtung einstellen
                    m_CaptionWidth = Me.Size.Width - 16 ' Platz für Icon freilassen
                    Refresh()
                ElseIf Not m_RightAlign AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                    ' Breite wieder auf Ursprung setzen (nur bei Neubearbeitung nötig)
                    m_CaptionWidth = m_LayoutCaptionWidth
                    Refresh()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
