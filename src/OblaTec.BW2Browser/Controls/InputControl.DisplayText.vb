' Converts the bound business property's value into the text this control shows, and typed text
' back into a value. TranslateID resolves ID and GUID values through a named translation tree into
' m_TranslatedID and decides whether a cached picture is drawn; each of the three format setters
' reruns it. GetDisplayValue builds the shown string from m_TranslatedID, list captions or
' GetDisplayValueInner's formatting rules, then tries the property's fallback default through
' GetDisplayText and applies the password mask. ValidateText works the other way, turning entered
' text into a typed value and refreshing picture state.
Imports System.Windows.Forms
Imports System.Drawing
Imports OblaTec.BW2Browser.Infos
Imports System.Reflection
Imports System.ComponentModel
Imports OblaTec.BW2Browser.BusinessObjects
Imports System.CodeDom.Compiler
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Global
Imports System.Globalization
Imports Nortavex


Namespace Controls

    Partial Public Class InputControl
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements OblaTec.BW2Browser.Forms.IPropertyControl

        ''' <summary>
        ''' Stores straight into m_TranslatedID, but the TranslateID call that follows recomputes
        ''' that field whenever a property is bound, so the stored text only survives while m_Prop
        ''' is Nothing.
        ''' </summary>
        Public Property TranslationFormat() As String
            Get
                Return m_TranslatedID
            End Get
            Set(ByVal Value As String)
                m_TranslatedID = Value
                TranslateID()
            End Set
        End Property

        ''' <summary>
        ''' Holds the translation tree name read by TranslateID; an empty name makes the raw
        ''' property value the shown text.
        ''' </summary>
        Public Property TranslateFormat() As String
            Get
                Return m_Translation
            End Get
            Set(ByVal Value As String)
                m_Translation = Value
                TranslateID()
            End Set
        End Property

        ''' <summary>
        ''' Holds the text format passed to the item text service in TranslateID, and also used by
        ''' GetDisplayValue when rendering the fallback default.
        ''' </summary>
        Public Property DisplayFormat() As String
            Get
                Return m_TranslateFormat
            End Get
            Set(ByVal Value As String)
                m_TranslateFormat = Value
                TranslateID()

            End Set
        End Property

        ''' <summary>
        ''' Does nothing until a property is bound. The early exits on an unknown GUID and on a
        ''' failed item lookup leave m_DrawPicture at its previous value.
        ''' </summary>
        Private Sub TranslateID()
            If m_Prop IsNot Nothing Then
                If m_Prop.Value Is Nothing Then
                    m_TranslatedID = ""
                    m_DrawPicture = False
                    Exit Sub
                End If
                Dim IntID As Long = 0
                ' Without a translation tree the value is shown untranslated, so no picture lookup
                ' happens.
                If m_Translation = "" Then
                    m_TranslatedID = m_Prop.Value
                    m_DrawPicture = False
                    Exit Sub
                Else
                    ' Data types other than ID and GUID leave IntID at 0, so the tree translates
                    ' 0.
                    If m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        IntID = m_Prop.Value
                    ElseIf m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                        IntID = Me.Container.ControlDataProvider.Portal.ConfigurationInfo.GetIDFromGUID(m_Prop.Value)
                        ' A non-empty GUID with no known ID is shown as the GUID text itself
                        ' rather than being translated.
                        If CStr(m_Prop.Value) <> "" AndAlso IntID = 0 Then
                            m_TranslatedID = m_Prop.Value
                            Exit Sub
                        End If
                    End If

                    ' The tree maps the source ID to the ID of the item whose text is shown; a
                    ' result of 0 still goes on to GetText.
                    IntID = Me.Container.ControlDataProvider.Portal.Cache.GetTranslationTree(m_Translation).Translate(IntID)

                    If IntID <> 0 Then
                        Try
                            ' The result is discarded; the call only checks that the item's
                            ' business object can be found, and any exception clears the text.
                            Me.Container.ControlDataProvider.Portal.GetItemBOID(IntID)
                        Catch
                            IntID = 0
                            m_TranslatedID = ""
                            Exit Sub
                        End Try
                    End If

                    m_TranslatedID = ContainerFactory.GetItem(Of IBusinessItemTextService)(Nothing).GetText(IntID, m_TranslateFormat)
                    If Container.ControlDataProvider.Portal.Cache.CacheExists(IntID) Then
                        ' Relies on the semicolon list of cached property names lining up by
                        ' position with the cache item's Values, so index i of one picks the
                        ' matching value in the other.
                        Dim p() As String = Split(Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(Container.ControlDataProvider.Portal.Cache.GetItemBOID(IntID)).CachedProperties.ToLower(CultureInfo.InvariantCulture), ";")
                        For i As Integer = 0 To p.GetUpperBound(0)
                            ' Only the first cached property ending in _picturekey or _picturename
                            ' is used; the loop exits right after it.
                            If p(i).EndsWith("_picturekey") OrElse p(i).EndsWith("_picturename") Then
                                Try
                                    m_PictureContentPicture = Container.ControlDataProvider.Portal.Cache.GetCacheItem(IntID).Values(i)
                                Catch
                                    m_PictureContentPicture = Nothing
                                End Try
                                ' The picture is drawn only when that cached value is non-empty.
                                m_DrawPicture = Container.ControlDataProvider.Portal.Cache.GetCacheItem(IntID).Values(i) <> ""
                                Exit Sub
                            End If
                        Next
                        m_DrawPicture = False
                    Else
                        m_DrawPicture = False
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Reports the control's current size, so the default always follows whatever size it has
        ''' now.
        ''' </summary>
        Public Overrides ReadOnly Property GetDefaultSize() As System.Drawing.Size
            Get
                Return Me.Size
            End Get
        End Property

        ''' <summary>
        ''' Used for the fallback default. Strings pass through unchanged, ID and GUID values go
        ''' through the property's own translation, and numbers, booleans and dates go through
        ''' CDBStr; any other data type yields Nothing.
        ''' </summary>
        Private Function GetDisplayText(ByVal value As Object, Optional ByVal DisplayFormat As String = "Medium", Optional ByVal Translation As String = "*") As String
            If m_Prop Is Nothing Then
                Return ""
            ElseIf TypeOf value Is IResolver Then
                Return ""
            End If

            Select Case m_Prop.DataType
                Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString
                    Return value
                Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                    Return m_Prop.GetDisplayText(value, DisplayFormat, Translation)
                Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                    Return CDBStr(value)
            End Select
            Return Nothing
        End Function


        ''' <summary>
        ''' Resets m_IsFallbackDisplayed on each call, so the flag reflects only the text returned
        ''' most recently.
        ''' </summary>
        Private Function GetDisplayValue() As String
            Dim s As String = ""
            m_IsFallbackDisplayed = False
            ' After an invalid entry the last typed text is returned as is, skipping formatting,
            ' fallback and masking.
            If m_WasInvalidValue Then
                Return m_LastValue
            End If
            If m_Prop IsNot Nothing Then
                If m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                    ' Translated text that parses as a date is reformatted with m_ValueFormat;
                    ' anything else is shown exactly as TranslateID produced it.
                    If m_ValueFormat <> "" AndAlso IsDate(m_TranslatedID) Then
                        s = Format(CDate(m_TranslatedID), m_ValueFormat)
                    Else
                        s = m_TranslatedID
                    End If
                ElseIf m_Prop.ListItems IsNot Nothing Then
                    If m_Prop.ListItems.Type = OblaTec.BW2Browser.Tools.ListItems.ListItemsType.MultiSelect Then
                        s = GetDisplayValueInner(m_Prop.DisplayValue("", ""))
                    ElseIf m_Prop.ListStrict Then
                        If m_Prop.ListItems.SelectedItem IsNot Nothing Then
                            s = GetDisplayValueInner(m_Prop.ListItems.SelectedItem.CurrentCaption)
                        Else
                            s = ""
                        End If
                    ElseIf m_Prop.ListItems.KeyExists(m_Prop.Value) Then
                        s = GetDisplayValueInner(m_Prop.ListItems.GetItem(m_Prop.Value).CurrentCaption)
                    Else
                        s = GetDisplayValueInner(m_Prop.Value)
                    End If
                Else
                    s = GetDisplayValueInner(m_Prop.Value)
                End If

                ' The fallback is tried only when the normal text is empty, and it is flagged only
                ' if it produced text.
                If s = "" AndAlso m_Prop.FallbackDefaultValue IsNot Nothing Then
                    s = GetDisplayText(m_Prop.FallbackDefaultValue, m_TranslateFormat, m_Translation)
                    If s <> "" Then
                        m_IsFallbackDisplayed = True
                    End If
                End If

            End If
            ' Each character is replaced by the first character of m_PasswordChar, keeping the
            ' length, so "abc" with "*" becomes "***".
            If Not String.IsNullOrEmpty(m_PasswordChar) Then
                s = New String(m_PasswordChar.ToCharArray()(0), s.Length)
            End If
            Return s

        End Function

        ''' <summary>
        ''' Formatting rules for values outside the ID and GUID paths; ValueFormat takes priority,
        ''' and dates and booleans get special handling.
        ''' </summary>
        Private Function GetDisplayValueInner(ByVal PropValue As Object) As String
            Dim s As String = ""
            If TypeOf PropValue Is IResolver Then
                Return PropValue.ToString
            End If
            If ValueFormat = "" Then

                If m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                    ' Reads the property's own value rather than PropValue to test for an unset
                    ' date; zero ticks shows as empty.
                    Dim d As DateTime = m_Prop.Value
                    If d.Ticks = 0 Then
                        s = ""
                    ElseIf m_DefaultDateFormat = "" Then
                        s = m_Prop.DisplayValue("", "")
                    ElseIf m_DefaultDateFormat = m_OptionalTime Then
                        d = DateTime.Today

                        Dim tt As String = Format(d.Date.TimeOfDay.ToString, m_ShortTimeFormat)
                        s = Format(PropValue, m_ShortTimeFormat)
                        If tt = s Then s = ""
                    Else
                        s = Format(PropValue, m_DefaultDateFormat)
                    End If
                ElseIf m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                    ' Without a ValueFormat a boolean has no text; it is presumably drawn another
                    ' way.
                    s = ""
                Else
                    s = m_Prop.DisplayValue("", "")
                End If
            ElseIf m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                Dim d As DateTime = m_Prop.Value
                If d.Ticks = 0 Then
                    s = ""
                ElseIf ValueFormat = m_OptionalTime Then
                    d = DateTime.Today
                    Dim tt As String = Format(d.Date.TimeOfDay.ToString, m_ShortTimeFormat)

                    s = Format(PropValue, m_ShortTimeFormat)
                    If tt = s Then s = ""
                ElseIf m_UseShortValueFormat Then
                    If InStr(ValueFormat, "time", CompareMethod.Text) > 0 Then
                        s = Format(PropValue, m_ShortTimeFormat)
                    Else
                        s = Format(PropValue, m_DefaultDateFormat)
                    End If

                Else
                    s = Format(PropValue, ValueFormat)
                End If
            ElseIf m_Prop.DataType = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                ' ValueFormat lists captions as true/false/null, for example "Yes/No/Unknown".
                Dim a() As String = Split(ValueFormat, "/")
                Dim BoolInt As Integer
                ' CInt(True) is -1 in VB, so True gives index 0, False gives 1 and Nothing gives
                ' 2.
                If m_Prop.Value Is Nothing Then BoolInt = 2 Else BoolInt = 1 + CInt(CBool(m_Prop.Value))
                ' With "Yes/No" a Nothing value gives index 2, past the last index 1, so it falls
                ' to the raw value, which is an empty string.
                If BoolInt >= 0 AndAlso BoolInt <= a.GetUpperBound(0) Then
                    s = GetCaptionByKey(a(BoolInt))
                Else
                    s = CStr(m_Prop.Value) & ""
                End If
            Else
                s = Format(PropValue, ValueFormat)
            End If
            Return s
        End Function

        ''' <summary>
        ''' Pastes only into an enabled, unprotected control that has an input box.
        ''' </summary>
        Protected Overrides Sub PasteIntelliSense(ByVal text As String)
            If Me.Enabled AndAlso Not m_Protector.IsProtected AndAlso m_Input IsNot Nothing Then

                'in the case of column filters we support the syntax [#fromcriteria#][#tocriteria#]
                Dim separatorIndex As Integer = text.IndexOf("#")
                ' For "x#from#", "x" replaces the selection, then "#from#" is inserted after it.
                If separatorIndex >= 0 Then
                    m_Input.SelectedText = text.Substring(0, separatorIndex)
                    Dim Saved = m_Input.SelectionStart
                    ' Collapses the selection to its end so the second insert lands after the
                    ' first part.
                    m_Input.Select(m_Input.SelectionStart + m_Input.SelectionLength, 0)
                    Saved = m_Input.SelectionStart
                    m_Input.SelectedText = text.Substring(separatorIndex)
                    ' Selects from the first '#' through the next '#'. With "x#from#" the length
                    ' is 6 + 1 - 1 = 6, selecting "#from#" so typing replaces the placeholder.
                    m_Input.Select(Saved, text.IndexOf("#", separatorIndex + 1) + 1 - separatorIndex)
                Else
                    m_Input.SelectedText = text
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the typed string unchanged unless a data-type rule below converts it, so callers
        ''' may receive a string, a number, Nothing or a date.
        ''' </summary>
        Private Function ValidateText(ByVal s As String) As Object
            Dim Value As Object = s
            If m_Prop IsNot Nothing Then
                Select Case m_Prop.DataType
                    Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                        ' Blank input becomes Nothing only when the property allows null,
                        ' otherwise 0.
                        If s.Trim = "" Then
                            If m_Prop.m_Info.m_AllowNull Then
                                Value = Nothing
                            Else
                                Value = 0
                            End If
                        ElseIf ValueFormat.Equals("X", StringComparison.InvariantCultureIgnoreCase) Then
                            Value = Long.Parse(s, System.Globalization.NumberStyles.HexNumber)
                        End If
                        InvalidateDisplay()
                    Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                        If s.Trim = "" Then
                            If m_Prop.m_Info.m_AllowNull Then
                                Value = Nothing
                            Else
                                Value = 0D
                            End If
                            InvalidateDisplay()

                        ElseIf s.IndexOf("%"c) <> -1 Then
                            If ValueFormat.IndexOf("%"c) <> -1 OrElse String.Equals(m_ValueFormat, "percent", StringComparison.InvariantCultureIgnoreCase) Then
                                s = s.Replace("%"c, " "c)
                                ' "15%" becomes "15 ", Val reads 15, and the result is the string
                                ' form of 0.15.
                                Value = CStr(Val(s) / 100)
                            End If
                        End If
                    Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                        ' Blank text clears an ID or GUID reference; any other text is passed on
                        ' unchanged.
                        If s.Trim = "" Then
                            Value = Nothing
                        End If
                    Case OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                        ' The current value is passed along with the date and time flags and the
                        ' format.
                        Value = ValidateDate(s, m_IncludeDate, m_IncludeTime, CDate(m_Prop.Value), ValueFormat)
                End Select


                ' For picture-name properties the typed name is shown as the picture only when the
                ' item has an icon of that name; otherwise the picture is cleared.
                If m_Prop.ContentType AndAlso m_Prop.ContentType = OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctPictureName Then
                    If Me.Container.BusinessItem.IconExists(s) Then
                        Try
                            m_PictureContentPicture = s
                        Catch
                            m_PictureContentPicture = Nothing
                        End Try
                    Else
                        m_PictureContentPicture = Nothing
                    End If
                    InvalidateDisplay()
                End If
            End If
            Return Value
        End Function

    End Class

End Namespace
