' Commits the text typed into the control's edit box to the bound business property when focus
' leaves, and reports values the property rejects. SetLeaveValue picks a path by list strictness
' and data type: strict list captions, ID/GUID lookups through Container.BusinessItem.Browse,
' dates typed as text, or plain validated text. Each successful path assigns m_Prop.Value, calls
' TranslateID, then overwrites the box with m_TranslatedID. Failures go to InvalidValue, whose
' result becomes the caller's cancel flag. That flag and the state m_OnSetting, m_WasInvalidValue,
' m_LastError and m_LastValue are shared with UpdateInvalidValue. OnEditPropertyChanged applies
' designer edits to layout fields and writes normalized values back to the edit item.
Imports OblaTec.BW2Browser.Forms.Events
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.Globalization

Namespace Controls

Partial Public Class InputControl
    Inherits Forms.Control
    Implements Forms.IPropertyControl

#Region "Propriétés"
#End Region

#Region "Events"

#Region "Control->PropLink"
    ''' <summary>
    ''' Sets cancel only on failure: True when InvalidValue kept the editor open with a balloon,
    ''' False when it disposed the editor. m_OnSetting stays True from here until the success path
    ''' at the end or InvalidValue clears it. The early exit for disabled, hidden or focus-killing
    ''' controls leaves it untouched.
    ''' </summary>
    Private Sub SetLeaveValue(ByRef cancel As Boolean)
        If Not Enabled OrElse Not Visible OrElse m_KillingFocus Then
            Return
        End If
        m_OnSetting = True
        ' With a strict list, only text matching an existing caption is assigned. Unmatched text
        ' assigns nothing and raises no error; execution falls through to the state reset at the
        ' end.
        If m_Prop.ListItems IsNot Nothing AndAlso m_Prop.ListStrict Then
            Dim CaptionText As String = ValidateText(DirectCast(m_Input, TextBox).Text)
            If m_Prop.ListItems.CaptionExists(CaptionText) Then
                Try
                    m_Prop.Value = CaptionText
                    If m_Prop IsNot Nothing Then
                        TranslateID()
                        If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
                    End If
                Catch ex As Exception
                    cancel = InvalidValue(ex)
                    Return
                End Try
            End If
        ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
            ' Text still equal to m_TranslatedID means the user did not edit the reference, so no
            ' lookup or assignment happens.
            If DirectCast(m_Input, TextBox).Text <> m_TranslatedID Then
                ' Blank or whitespace-only text clears the reference by assigning an empty string.
                If DirectCast(m_Input, TextBox).Text.Trim = "" Then
                    Try
                        m_Prop.Value = ""
                        TranslateID()
                        If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
                    Catch ex As Exception
                        cancel = InvalidValue(ex)
                        Return
                    End Try
                Else
                    If m_Prop.BrowseGUID <> "" Then
                        Dim bizFormat As String = ""
                        Dim suggest As Boolean = False
                        Dim bizInfo As Infos.BusinessObjectInfo

                        ' A browse GUID can name a group or a single business object. For a group,
                        ' MembersID is split on commas and the first member's info is used. For
                        ' example "12, 15" gives object 12 and sets suggest because there is more
                        ' than one member.
                        If Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(m_Prop.BrowseGUID) Then
                            Dim arrBO() As String = Split(Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos(m_Prop.BrowseGUID).MembersID, ",")
                            If arrBO.Length > 0 AndAlso arrBO(0) <> "" Then
                                bizInfo = Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(CLng(arrBO(0).Trim))
                                If arrBO.Length > 1 Then suggest = True
                            End If
                        ElseIf Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(m_Prop.BrowseGUID) Then
                            bizInfo = Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(m_Prop.BrowseGUID)
                        End If
                        If bizInfo IsNot Nothing Then
                            ' The format is compared trimmed and lowercased, so " Long " selects
                            ' the long cached format. A blank format counts as medium.
                            ' Unrecognized text is passed through as a literal format.
                            Select Case m_TranslateFormat.Trim.ToLower(CultureInfo.InvariantCulture)
                                Case "short"
                                    bizFormat = bizInfo.CacheDefaultFormatShort
                                Case "medium", ""
                                    bizFormat = bizInfo.CacheDefaultFormatMedium
                                Case "long"
                                    bizFormat = bizInfo.CacheDefaultFormatLong
                                Case "picturename"
                                    bizFormat = ""
                                    ' Builds a "[{Name}]" placeholder from the first picture-name
                                    ' property. The stream loop runs afterwards, so a stream match
                                    ' replaces it with "[{Field_Name}]". Any exception is
                                    ' swallowed, leaving whatever format was reached.
                                    Try
                                        For i As Integer = 0 To bizInfo.PropertyInfos.Count - 1
                                            With bizInfo.PropertyInfos(i)
                                                If .m_ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
                                                    bizFormat = "[{" & .m_Name & "}]"
                                                    Exit For
                                                End If
                                            End With
                                        Next
                                        For i As Integer = 0 To bizInfo.StreamPropertyInfos.Count - 1
                                            With bizInfo.StreamPropertyInfos(i)
                                                If .m_ContentType = Infos.PropertyInfo.ContentType.ctPictureName Then
                                                    bizFormat = "[{" & .m_Field & "_" & .m_Name & "}]"
                                                    Exit For
                                                End If
                                            End With
                                        Next
                                    Catch
                                    End Try
                                Case Else
                                    bizFormat = m_TranslateFormat
                            End Select
                        End If
                        ' Focus is captured before browsing and restored only after a selection
                        ' was committed without error.
                        Dim currentFocus As Forms.Control = Forms.FormHost.FocusControl
                        ' Group browses get an empty format even when one was resolved above.
                        If suggest Then bizFormat = ""
                        Dim resultMessageBox As Forms.MessageBoxButton = Forms.MessageBoxButton.OK
                        Dim selectResult As Long
                        ' In drop-down mode Browse is skipped, so selectResult is 0 and
                        ' resultMessageBox stays OK; nothing is committed on this path.
                        If m_ListAsDropDown Then
                            selectResult = 0
                        Else
                            selectResult = Container.BusinessItem.Browse(CurrentCaption, m_Prop.BrowseGUID, DirectCast(m_Input, TextBox).Text, bizFormat, m_Prop.GetValidationRuleSQL, resultMessageBox, m_Prop.UserValidationRuleRecommendedFilters)
                        End If
                        ' Commits when Browse returned a nonzero ID, or when the answer was No. In
                        ' the No case a 0 result is committed as well.
                        If selectResult <> 0 OrElse resultMessageBox = Forms.MessageBoxButton.No Then
                            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                ' GUID properties store the GUID mapped from the chosen ID, and
                                ' are assigned only when it differs from the current value.
                                Dim selectGUID As String = Container.ControlDataProvider.Portal.ConfigurationInfo.GetGUIDFromID(selectResult)
                                If selectGUID <> CStr(m_Prop.Value) Then
                                    Try
                                        m_Prop.Value = selectGUID
                                        TranslateID()
                                        If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
                                    Catch ex As Exception
                                        ' On rejection the box shows the display text of the
                                        ' rejected value instead of the translated text.
                                        UpdateInputText(selectGUID)
                                        cancel = InvalidValue(ex)
                                        Return
                                    End Try
                                End If
                            ElseIf selectResult <> CLng(m_Prop.Value) Then
                                Try
                                    m_Prop.Value = selectResult
                                    TranslateID()
                                    If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
                                Catch ex As Exception
                                    UpdateInputText(selectResult)
                                    cancel = InvalidValue(ex)
                                    Return
                                End Try
                            End If
                            Forms.FormHost.FocusControl = currentFocus
                        End If
                    Else
                        ' Without a browse GUID the typed text is validated and assigned directly.
                        Try
                            m_Prop.Value = ValidateText(DirectCast(m_Input, TextBox).Text)
                            TranslateID()
                            If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
                        Catch ex As Exception
                            cancel = InvalidValue(ex)
                            Return
                        End Try
                    End If
                End If
            End If
        ElseIf m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
            Dim input As String = DirectCast(m_Input, TextBox).Text
            ' For dates edited as text, input containing any letter is replaced before validation.
            ' If the input parses as a date it becomes that date's default string; otherwise it
            ' becomes the current value's string.
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate AndAlso m_DateAsText Then
                Dim objdate As Date
                Try
                    ' A conversion failure leaves objdate at its default value, whose Ticks is 0,
                    ' so the rewrite below is skipped.
                    objdate = CDate(m_Prop.Value)
                Catch
                End Try
                If objdate.Ticks > 0 Then
                    Dim arrCar() As Char = input.ToCharArray
                    For i As Integer = 0 To arrCar.GetUpperBound(0)
                        If Char.IsLetter(arrCar(i)) Then
                            If IsDate(input) Then
                                input = CDate(input).ToString
                            Else
                                input = CDate(m_Prop.Value).ToString
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
            Try
                m_Prop.Value = ValidateText(input) 'May raise exception
                ' Resolver values and empty properties skip translation; clearing m_TranslatedID
                ' then blanks the box.
                If TypeOf m_Prop.Value IsNot IResolver AndAlso Not m_Prop.IsEmpty Then
                    TranslateID()
                Else
                    m_TranslatedID = ""
                End If
                If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
            Catch ex As Exception
                ' Restores the input as it stood after any date rewrite, so the user sees what was
                ' rejected.
                If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = input
                cancel = InvalidValue(ex)
                Return
            End Try
        Else
            Try
                m_Prop.Value = ValidateText(DirectCast(m_Input, TextBox).Text) 'May raise exception
                TranslateID()
                If m_Input IsNot Nothing Then DirectCast(m_Input, TextBox).Text = m_TranslatedID
            Catch ex As Exception
                cancel = InvalidValue(ex)
                Return
            End Try
        End If
        ' Reached only when no path returned early, so the error state is cleared only after a
        ' commit or a no-op.
        m_WasInvalidValue = False
        m_LastError = ""
        m_OnSetting = False
    End Sub

    ''' <summary>
    ''' Returns True only for types other than Boolean, Color and Bytes, and only without a strict
    ''' list. In addition there must be no browse GUIDs, or a type other than ID/GUID, or drop-down
    ''' mode off. Every other case falls off the end and returns False.
    ''' </summary>
    Private Function EnterEnabled() As Boolean
        If m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean AndAlso
                m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tColor AndAlso
                m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
            If m_Prop.ListItems Is Nothing OrElse Not m_Prop.ListStrict Then
                If (m_Prop.BrowseGUID = "" AndAlso m_SpecialBrowseGUID = "") OrElse (m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tID AndAlso m_Prop.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) OrElse Not m_ListAsDropDown Then
                    Return True
                End If
            End If
        End If
    End Function
#End Region

#Region "PropLink->Control"
    ''' <summary>
    ''' Wraps the message in an ArgumentException so it follows the same balloon path; the Boolean
    ''' result is discarded.
    ''' </summary>
    Private Sub ShowInvalidValueMessage(ByVal e As String)
        InvalidValue(New ArgumentException(e))
    End Sub

    ''' <summary>
    ''' Returns True after showing a balloon and keeping a repositioned editor focused. It returns
    ''' False after removing, disposing and clearing m_Input, which is why callers test m_Input for
    ''' Nothing afterwards. The balloon appears when the message differs from m_LastError or no
    ''' balloon is showing. It also requires that the host is not closing or the value was not
    ''' already invalid.
    ''' </summary>
    Friend Function InvalidValue(ByVal e As Exception) As Boolean
        m_OnSetting = False
        Dim msg As String = e.Message
        If TypeOf e Is BW2DataException Then
            msg = CType(e, BW2DataException).DisplayText
        End If
        If msg <> m_LastError OrElse Not HasBalloon(Nothing) Then
            If Not Container.Host.m_Closing OrElse Not m_WasInvalidValue Then
                m_LastError = msg
                BalloonBox(GetCaptionByKey(msg) & vbCrLf & GetCaptionByKey("BW2ValueWillNotBeSaved"), GetCaptionByKey("BW2PropertyInvalidValueTitle"), "msgbox2", Nothing, Nothing)
                m_LastValue = m_Input.Text
                m_WasInvalidValue = True
                SetFocus()
                ' m_StickyFocus is held True only while the display is invalidated and the editor
                ' is moved.
                m_StickyFocus = True
                InvalidateDisplay()
                Dim r As Rectangle = Rect
                ' The editor spans the area right of the caption. For example, Rect X 10 and width
                ' 300 with caption 100, left offset 4 and right offset 6 gives X 116 and width
                ' 188. The result is then clipped to the container.
                r.X += m_CaptionWidth + m_LeftOffset + 2
                r.Width -= m_CaptionWidth + m_LeftOffset + 2 + m_RightOffset
                r.Intersect(Container.GetRectangle())
                Dim UpperVertOffset As Integer = m_UpperOffset
                ' Fonts of 8.25 points or smaller get one extra pixel of top offset.
                If Skin.ControlSkin.Font.SizeInPoints <= 8.25 Then UpperVertOffset += 1
                ' The vertical position comes from the control's position plus the page rows area
                ' height, not from the clipped rectangle.
                m_Input.Location = New Point(r.X, PositionInContainer.Y + Container.PageRowsAreaHeight + UpperVertOffset)
                ' Height subtracts m_UpperOffset only, not the font adjustment.
                m_Input.Size = New Size(r.Width, r.Height - m_UpperOffset)
                m_StickyFocus = False
                Return True
            End If
        End If
        m_LastValue = m_Input.Text
        m_WasInvalidValue = True
        Container.RemoveBox(m_Input)
        m_Input.Dispose()
        m_Input = Nothing
        Return False
    End Function
    ''' <summary>
    ''' Re-reads the invalid message from the business item; appending "" turns Nothing into an
    ''' empty string. Unlike InvalidValue it never disposes the editor or moves focus. When no
    ''' editor exists it records DisplayValue instead of the editor text.
    ''' </summary>
    Public Sub UpdateInvalidValue()
        Dim msg As String = m_Prop.BusinessItem.InvalidProperty(m_Prop) & ""
        ' An empty message clears the invalid state, and redraws, only if it was set.
        If msg = "" Then
            If m_WasInvalidValue Then
                m_LastValue = ""
                m_WasInvalidValue = False
                InvalidateDisplay()
            End If
        Else
            Dim bValueChanged As Boolean = (msg <> m_LastError)
            If bValueChanged OrElse Not HasBalloon(Nothing) Then
                ' A changed message reshows the balloon even while the host is closing.
                If bValueChanged OrElse Not Container.Host.m_Closing OrElse Not m_WasInvalidValue Then
                    m_LastError = msg
                    BalloonBox(GetCaptionByKey(msg) & vbCrLf & GetCaptionByKey("BW2ValueWillNotBeSaved"), GetCaptionByKey("BW2PropertyInvalidValueTitle"), "msgbox2", Nothing, Nothing)
                    If m_Input IsNot Nothing Then
                        m_LastValue = m_Input.Text
                    Else
                        m_LastValue = DisplayValue
                    End If
                    m_WasInvalidValue = True
                    InvalidateDisplay()
                    If m_Input IsNot Nothing Then
                        Dim r As Rectangle = Rect
                        r.X += m_CaptionWidth + m_LeftOffset + 2
                        r.Width -= m_CaptionWidth + m_LeftOffset + 2 + m_RightOffset
                        r.Intersect(Container.GetRectangle())
                        Dim UpperVertOffset As Integer = m_UpperOffset
                        If Skin.ControlSkin.Font.SizeInPoints <= 8.25 Then UpperVertOffset += 1
                        m_Input.Location = New Point(r.X, PositionInContainer.Y + Container.PageRowsAreaHeight + UpperVertOffset)
                        m_Input.Size = New Size(r.Width, r.Height - m_UpperOffset)
                    End If
                    Return
                End If
            End If
            ' Same message with a balloon already shown, or closing with an unchanged invalid
            ' value, only records state and redraws.
            m_LastError = msg
            If m_Input IsNot Nothing Then
                m_LastValue = m_Input.Text
            Else
                m_LastValue = DisplayValue
            End If
            m_WasInvalidValue = True
            InvalidateDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the editor has been disposed.
    ''' </summary>
    Public Sub UpdateInputText(ByVal value As Object)
        If m_Input IsNot Nothing Then m_Input.Text = GetDisplayText(value, m_TranslateFormat, m_Translation)
    End Sub

    Protected Overrides Sub OnFocusSet()
        If m_Input IsNot Nothing Then
            m_Input.Focus()
        End If
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' EditItem is the designer's property item. Several branches write normalized values back into
    ''' it, for example the resolved property name or a forced format.
    ''' </summary>
    Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, ByVal Name As String, ByVal NewValue As Object)
        Select Case Name
            Case "PropertyName"
                ' An exact property name is bound directly and the finder is cleared. Any other
                ' text is kept as a finder pattern, and the edit item shows that pattern, or blank
                ' when no property matched.
                If Container.BusinessItem.Properties.Exists(CStr(NewValue)) Then
                    PropertyName = CStr(NewValue)
                    m_PropFinder = ""
                    If m_Prop IsNot Nothing Then
                        EditItem.Properties("PropertyName").Value = m_Prop.Name
                    Else
                        EditItem.Properties("PropertyName").Value = ""
                    End If
                Else
                    m_PropFinder = CStr(NewValue)
                    FindProperty()
                    If m_Prop Is Nothing Then
                        EditItem.Properties("PropertyName").Value = ""
                    Else
                        EditItem.Properties("PropertyName").Value = m_PropFinder
                    End If
                End If

                If m_Prop IsNot Nothing Then
                    ' m_SettingValueFormat and m_SettingTranslation make the ValueFormat, Format
                    ' and Translation cases exit early while OnFillEditProperties writes those
                    ' edit properties back.
                    m_SettingValueFormat = True
                    ' Names ending in _id or _boid, in any case, default Translation to the
                    ' property name and Format to Medium when blank. The current value is then
                    ' pushed through m_Prop_Changed.
                    If m_Prop.Name.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) OrElse
                            m_Prop.Name.EndsWith("_boid", StringComparison.InvariantCultureIgnoreCase) Then
                        m_SettingTranslation = True
                        If m_Translation = "" Then
                            m_Translation = m_Prop.Name
                        End If
                        If m_TranslateFormat = "" Then
                            m_TranslateFormat = "Medium"
                        End If
                        SetTypeSpecificFormat(EditItem)
                        OnFillEditProperties(EditItem)
                        m_SettingTranslation = False
                        m_Prop_Changed(m_Prop, m_Prop.Value)
                    Else
                        SetTypeSpecificFormat(EditItem)
                        OnFillEditProperties(EditItem)
                    End If
                    m_SettingValueFormat = False
                Else
                    SetTypeSpecificFormat(EditItem)
                End If
                SetCaption()
                Refresh()
                SetTypeSpecificProperty(EditItem)
            Case "PasswordChar"
                If CStr(NewValue) = "" Then
                    m_PasswordChar = ""
                Else
                    ' Only the first character is kept; "*#" gives "*".
                    m_PasswordChar = CStr(NewValue).ToCharArray()(0)
                End If
                Refresh()
            Case "AutoTrackDefaults"
                AutoTrackDefaults = CBool(NewValue)
            Case "CaptionWidth"
                CaptionWidth = CInt(NewValue)
                Refresh()
            Case "CaptionKey"
                CaptionKey = CStr(NewValue)
            Case "Format"
                If m_SettingTranslation Then Exit Sub
                m_TranslateFormat = CStr(NewValue)
                If m_Prop Is Nothing Then Exit Sub
                m_Prop_Changed(m_Prop, m_Prop.Value)
            Case "ValueFormat"
                If m_SettingValueFormat Then Exit Sub
                m_ValueFormat = CStr(NewValue)
                Refresh()
            Case "DropDownFormat"
                m_DropDownFormat = CStr(NewValue)
            Case "Translation"
                If m_SettingTranslation Then Exit Sub
                Dim tempTranslation As String = CStr(NewValue)
                If tempTranslation Is Nothing Then tempTranslation = ""
                tempTranslation = tempTranslation.Trim
                ' The first time a non-blank translation is set, the format is forced to Medium
                ' and shown in the editor.
                If m_Translation = "" AndAlso tempTranslation <> "" Then
                    m_TranslateFormat = "Medium"
                    EditItem.Properties("Format").Value = m_TranslateFormat
                End If
                m_Translation = tempTranslation
                If m_Prop Is Nothing Then Exit Sub
                m_Prop_Changed(m_Prop, m_Prop.Value)
            Case "ListAsDropDown"
                m_ListAsDropDown = CBool(NewValue)
                Refresh()
            Case "SpecialBrowseGUID"
                m_SpecialBrowseGUID = CStr(NewValue)
                Refresh()
            Case "SQLListItemsStatement"
                m_SQLListItemsStatement = CStr(NewValue)
                Refresh()
            Case "Mode"
                ' The value is narrowed to a Byte before the cast, and the current value is
                ' revalidated under the new mode.
                m_Mode = CType(CByte(NewValue), Mode)
                If m_Prop Is Nothing Then Exit Sub
                m_Prop_Validate(m_Prop, m_Prop.Value, Nothing)
                Refresh()
            Case "RequiresValue"
                ' Any non-Boolean value, including Nothing or the string "True", turns the
                ' requirement off.
                If TypeOf NewValue Is Boolean Then
                    RequiresValue = CBool(NewValue)
                Else
                    RequiresValue = False
                End If
                InvalidateDisplay()
            Case "EditOnce"
                m_LayoutEditOnce = CBool(NewValue)
                EditOnce = m_LayoutEditOnce
            Case "RightAlign"
                m_RightAlign = CBool(NewValue)
                SetRightAlign()
                ' Right alignment locks CaptionWidth and shows the computed width; turning it off
                ' unlocks it and restores the layout width.
                If m_RightAlign Then
                    EditItem.Properties("CaptionWidth").ReadOnly = True
                    EditItem.Properties("CaptionWidth").Value = m_CaptionWidth
                Else
                    EditItem.Properties("CaptionWidth").ReadOnly = False
                    EditItem.Properties("CaptionWidth").Value = m_LayoutCaptionWidth
                End If
            ' Names not listed here are ignored.
            Case Else
                Exit Sub
        End Select
    End Sub

End Class

End Namespace
