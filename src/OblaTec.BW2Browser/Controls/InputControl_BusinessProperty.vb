#Region "Imports"

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos

#End Region

Namespace Controls
	Partial Public Class InputControl
		Inherits Control
		Implements IPropertyControl

#Region "Member variables"

#End Region

#Region "Validataion routines"
		Private Function IsAllowedCharacter(c As Char, TextBefore As String) As Boolean
			Dim CurrChar As String
			Dim Allow As Boolean

			' Backspace passes before any type or content rule, so deleting is possible even in
			' fields whose filter would reject every character.
			If Asc(c) = 8 Then
				' Backspace is always allowed
				Return True
			End If

			If m_Prop IsNot Nothing Then
				' Some property has been set for this control

				Allow = False
				CurrChar = c

				With m_Prop
					' Allow characters based on property Type

					Select Case .DataType

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString
							Allow = True

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
							If IsHexValue(c, TextBefore) Then
								Allow = True

							ElseIf Char.IsDigit(c) OrElse c = "-"c Then
								Allow = True
							End If

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
							If Char.IsDigit(c) OrElse c = "-"c Then
								Allow = True

							Else
								Select Case CurrChar
									Case "a", "A", "b", "B", "c", "C", "d", "D", "e", "E", "f", "F"
										Allow = True
									Case Else
								End Select
							End If

							' The configured separator is accepted only once, but the culture
							' separators below are accepted again on every key press.
							If CurrChar = m_NumSeparator AndAlso InStr(TextBefore, m_NumSeparator) <= 0 Then
								' Only one separator within a numeric string is allowed
								Allow = True
							End If

							If CurrChar = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator OrElse
							   CurrChar = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator Then
								' The decimal and group separators of the OS numeric layout
								' are always accepted
								Allow = True
							End If

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
							Allow = True

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
							Allow = True

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
							Allow = True

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
							' Tdate does have minimal alpha characters

							If Char.IsDigit(c) Then
								Allow = True
							End If
							Select Case CurrChar
								Case " ", m_DateSeparator, m_TimeSeparator, "/"
									Allow = True
							End Select

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor
							Allow = True

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBytes
							Allow = True

						Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBinary
							Allow = True

					End Select


					' No more character rules be applicated if "nothing is allowed"
					If Not Allow Then
						Return False
					End If


					' Go beyond character checking if contentType is known
					If Not .ContentType = PropertyInfo.ContentType.ctNormal Then
						' Let's reset the allowing flag
						Allow = False

						' now we have the responsibility to filter the allowed characters

						Select Case .ContentType

							Case PropertyInfo.ContentType.ctPhoneNumber, PropertyInfo.ContentType.ctFaxNumber,
								  PropertyInfo.ContentType.ctCellPhone, PropertyInfo.ContentType.ctPagerNumber
								' Phone number contentType
								If Char.IsDigit(c) Then
									Allow = True
								End If
								Select Case CurrChar
									Case " ", "+"
										Allow = True
								End Select

							Case PropertyInfo.ContentType.ctEmailAddress
								' EMail contentType
								If Char.IsLetterOrDigit(c) Then
									Allow = True
								End If
								Select Case CurrChar
									Case "/", "@", "!", "#", "$", "%", "&", "'", "*", "+",
										  "-", "=", "?", "^", "_", "`", "{", "|", "}", "~",
										  ".", ":"
										Allow = True
								End Select

							Case PropertyInfo.ContentType.ctWebsite
								' Website contentType
								If Char.IsLetterOrDigit(c) Then
									Allow = True
								End If
								Select Case CurrChar
									Case "-", ".", "/", ":", "_", "+"  ' Websites like search.microsoft.com
										Allow = True
								End Select

							Case PropertyInfo.ContentType.ctPictureName
								' Picture name contentType - no restrictions here
								Allow = True

							Case PropertyInfo.ContentType.ctTriState
								' TriState contentType
								Select Case CurrChar
									Case "0", "1", " ", "+", "-", "*"
										Allow = True
								End Select

						End Select
						Return Allow
					End If

					' Without a ContentType the DataType result above is final.
					Allow = True

				End With

			Else
				' This is a editing control for UserConfigurations only,
				' there is no additional validation required

				Allow = True
			End If

			Return Allow
		End Function

		Private Function IsHexValue(c As Char, TextBefore As String) As Boolean

			Select Case c.ToString
				Case "a", "A", "b", "B", "c", "C", "d", "D", "e", "E", "f", "F"
					Return True
				Case Else
					Return False
			End Select

		End Function
#End Region

#Region "Handling dates"
		''' <summary>
		''' Checks the correctness of datetime strings
		''' </summary>
		''' <param name="DateString">String to be valided</param>
		''' <param name="IncludeDate">Allows Date part of a datestring</param>
		''' <param name="IncludeTime">Allows Time part of a datestring</param>
		''' <param name="Date">Date supplying the parts that are not validated</param>
		''' <returns>
		''' Object containing the validated date, or Nothing
		''' </returns>
		''' <remarks></remarks>
		Public Shared Function ValidateDate(DateString As String, IncludeDate As Boolean, IncludeTime As Boolean, [Date] As Date, Optional Format As String = "") As Object

			' It is important to detect Localized Time/Date strings - which is done internally if
			' we set a properly localised string into Textbox control.
			' The aim of this function is to komplete the (maybe) only parially filled
			' or typed date string to a valid localized string. Only minimal validation
			' may occur here. This is why the Textbox.Text should be kept as it is.

			' Unsolved: how to do with "big days" (year > 9999) and AD datetimes?

			DateString = DateString.Trim

			' IsDate and CDate parse with the current culture, so a complete localized string is
			' used without the repair steps below.
			If DateString <> "" AndAlso IsDate(DateString) Then
				' We have got a locale Datetime string which could be used as is.

				Dim ValidatedDate As Date
				ValidatedDate = CDate(DateString)

				' This sets the year to exactly 9000. For example, 9500 gives AddYears(-500).
				' Because 9000 is not a leap year, AddYears moves 29 February to 28 February.
				If ValidatedDate.Year > 9000 Then
					ValidatedDate = ValidatedDate.AddYears(-(ValidatedDate.Year - 9000))
				End If

				If IncludeDate AndAlso IncludeTime Then
					Return ValidatedDate
				ElseIf IncludeDate Then
					Return ValidatedDate.Date.Add([Date].TimeOfDay)
				ElseIf IncludeTime Then
					Return [Date].Date.Add(ValidatedDate.TimeOfDay)
				End If

				' Reached only when neither IncludeDate nor IncludeTime is set.
				Return Nothing
			End If

			' Now things become more complicated, if we come here we must check what is
			' wrong with the format supplied by DateString.

			Dim DateInfos() As String
			Dim DateParts() As String = Nothing
			Dim TimeParts() As String = Nothing
			Dim ValidatedDateString As Date
			Dim ValDay, ValMonth, ValYear As Integer
			Dim ValHour, ValMinute, ValSecond As Integer
			Dim HasValidDate, HasSecondDate As Boolean
			Dim AddPrefix As Integer

			' If we are interested only in the time, replace every non-digit character
			' with the time separator
			If Not IncludeDate Then
				' For example, "14.30" becomes "14:30", so only digits and colons remain.
				Dim DateChars() As Char = DateString.ToCharArray()
				For CharPos As Integer = 0 To DateChars.GetUpperBound(0)
					If Char.IsDigit(DateChars(CharPos)) Then
						' No changes needed

					Else
						DateChars(CharPos) = Char.Parse(":")
					End If
				Next
				DateString = New String(DateChars)

				If DateString = "" Then
					' This is reached only for empty input. The time of [Date] is then formatted
					' with a named VB format.
					If Format = "Optional Time" Then
						Format = "Short Time"
					End If
					DateString = Strings.Format([Date].Date, Format)
				End If
			End If

			' If we are interested only in the date, replace every non-digit character
			' with a dot
			If Not IncludeTime Then
				Dim DateChars() As Char = DateString.ToCharArray()
				For CharPos As Integer = 0 To DateChars.GetUpperBound(0)
					If Char.IsDigit(DateChars(CharPos)) Then
						' No changes needed

					Else
						DateChars(CharPos) = Char.Parse(".")
					End If
				Next
				DateString = New String(DateChars)
			End If

			' The first space separates the date part from the time part. Any further parts are
			' cut off just below.
			DateInfos = Split(DateString, " ", -1)

			If DateInfos.Length > 2 Then
				' This might happen if decsision of AM and PM is coded with spaces within a string
				ReDim Preserve DateInfos(1)
			End If

			If DateInfos.Length = 0 OrElse DateString = "" Then
				Return Nothing
			End If

			' Detect the date/time separator chars
			Dim HasDateSeparator, HasTimeSeparator As Boolean

			' Mixed separators are unified so that one Split call yields every part.
			If InStr(DateInfos(0), m_DateSeparator) > 0 Then
				DateInfos(0) = Replace(DateInfos(0), m_TimeSeparator, m_DateSeparator)
				HasDateSeparator = True
			ElseIf InStr(DateInfos(0), m_TimeSeparator) > 0 Then
				DateInfos(0) = Replace(DateInfos(0), m_DateSeparator, m_TimeSeparator)
				HasDateSeparator = False
				HasTimeSeparator = True
			ElseIf Not IncludeDate Then
				HasDateSeparator = False
				HasTimeSeparator = True
			ElseIf Not IncludeTime Then
				HasDateSeparator = True
				HasTimeSeparator = False
			End If

			If DateInfos.Length > 1 Then
				If InStr(DateInfos(1), m_TimeSeparator) > 0 Then
					DateInfos(1) = Replace(DateInfos(1), m_DateSeparator, m_TimeSeparator)
					HasSecondDate = False
					HasTimeSeparator = True
				ElseIf InStr(DateInfos(1), m_DateSeparator) > 0 Then
					If HasDateSeparator Then
						DateInfos(1) = Replace(DateInfos(1), m_DateSeparator, m_TimeSeparator)
						HasSecondDate = False
						HasTimeSeparator = True
					Else
						DateInfos(1) = Replace(DateInfos(1), m_TimeSeparator, m_DateSeparator)
						HasSecondDate = True
					End If
				End If
			Else
				If HasDateSeparator Then
					' try to get the suggested Date Formatting - if there is no seperator char given.
					If InStr(DateInfos(0), m_DateSeparator) <= 0 Then
						' There is an (assumed) Date and no Separator char is written

						Dim p As String
						p = DateInfos(0)
						' For example, "01022024" becomes "01.02.2024" when "." is the date
						' separator.
						If DateInfos(0).Length = 8 Then
							DateInfos(0) = p.Substring(0, 2) & m_DateSeparator & p.Substring(2, 2) & m_DateSeparator & p.Substring(4, 4)

						ElseIf p.Length = 6 Then
							' For example, "010224" becomes "01.02.24". The two-digit year gets
							' 2000 added later.
							DateInfos(0) = p.Substring(0, 2) & m_DateSeparator & p.Substring(2, 2) & m_DateSeparator & p.Substring(4)

						ElseIf p.Length > 2 Then
							' For example, "0102" becomes "01.02." and the empty year is filled
							' with the current year later.
							DateInfos(0) = p.Substring(0, 2) & m_DateSeparator & p.Substring(2) & m_DateSeparator
						End If
					End If

				Else
					' try to get the suggested Time Formatting - if there is no separator char given.
					If InStr(DateInfos(0), m_TimeSeparator) <= 0 Then
						' There is an (assumed) Time and no Separator char is written

						Dim p As String
						p = DateInfos(0)

						If p.Length = 6 Then
							' For example, "143005" becomes "14:30:05". 1 to 5 digits other than 2
							' and 4 are left unchanged.
							DateInfos(0) = p.Substring(0, 2) & m_TimeSeparator & p.Substring(2, 2) & m_TimeSeparator & p.Substring(4, 2)

						ElseIf p.Length = 4 Then
							' For example, "1430" becomes "14:30:00".
							DateInfos(0) = p.Substring(0, 2) & m_TimeSeparator & p.Substring(2, 2) & m_TimeSeparator & "00"

						ElseIf p.Length = 2 Then
							' For example, "14" becomes "14:00:00".
							DateInfos(0) = p.Substring(0, 2) & m_TimeSeparator & "00" & m_TimeSeparator & "00"
						End If
					End If
				End If
			End If


			' Many types a datestring can occure (not even tryed to cover all of them):
			' e.g.: 04/12/05 11:23:09 Pm
			'			June 05 3:56:45 AM
			'			21 Sep. 2005 17:34:12.123
			' ...etc
			' If no separator could be determined, the string is treated as a date.

			If Not HasTimeSeparator AndAlso Not HasDateSeparator AndAlso Not HasSecondDate Then
				HasDateSeparator = True
				DateInfos(0) = Replace(DateInfos(0), m_TimeSeparator, m_DateSeparator)
			End If

			' From here on the flags only record which of DateParts and TimeParts were filled. The
			' later blocks rely on this so they never read an array that is Nothing.
			HasTimeSeparator = False
			HasValidDate = False

			If DateInfos.Length > 0 Then
				If HasDateSeparator Then
					DateParts = Split(DateInfos(0), m_DateSeparator)
					HasValidDate = True
				Else
					TimeParts = Split(DateInfos(0), m_TimeSeparator)
					HasTimeSeparator = True
				End If
			End If

			If DateInfos.Length > 1 Then
				If HasSecondDate Then
					DateParts = Split(DateInfos(1), m_DateSeparator)
					HasValidDate = True
				Else
					TimeParts = Split(DateInfos(1), m_TimeSeparator)
					HasTimeSeparator = True
				End If
			End If

			If HasValidDate AndAlso IncludeDate Then
				If DateParts.GetUpperBound(0) >= 0 AndAlso DateParts(0).Trim <> "" Then
					' CInt throws if a part is not a number.
					ValDay = CInt(DateParts(0))
				Else
					ValDay = -1
				End If

				If DateParts.GetUpperBound(0) >= 1 AndAlso DateParts(1).Trim <> "" Then
					ValMonth = CInt(DateParts(1))
				Else
					ValMonth = -1
				End If

				If DateParts.GetUpperBound(0) >= 2 AndAlso DateParts(2).Trim <> "" Then
					ValYear = CInt(DateParts(2))
					' Any year typed with fewer than 4 characters gets 2000 added. For example,
					' "24" becomes 2024 and "999" becomes 2999.
					If DateParts(2).Trim.Length < 4 Then
						ValYear += 2000
					End If
				Else
					ValYear = -1
				End If

				' now validate the Date information
				If ValDay > 999 Then
					' Year information entered on first place
					ValYear = ValDay
					ValDay = -1
				End If
				If ValMonth > 999 Then
					' Year information entered on second place
					ValYear = ValMonth
					ValMonth = -1
				End If

				' For example, "5.2024" gives day 5 and month 2024. The month moves to the year,
				' so the result is 1 May 2024.
				If ValDay > 0 AndAlso ValMonth <= 0 AndAlso ValYear > 0 Then
					' Meaning Month and Day order has been changed
					ValMonth = ValDay
					ValDay = 1
				End If

				' fill automatically missing date information
				Dim _DateToday As Date = Now
				' Missing parts are taken from today, not from [Date].
				If ValDay <= 0 Then
					ValDay = _DateToday.Day
				End If
				If ValMonth <= 0 Then
					ValMonth = _DateToday.Month
				End If
				If ValYear <= 0 Then
					ValYear = _DateToday.Year
				End If

				' Now correct possible overloading arguments
				If ValYear > 9000 Then
					ValYear = 9000 ' Max year
				End If

				If ValMonth > 12 Then
					ValMonth = 12 ' Max month
				End If

				' The clamps above keep the year and month in range for DaysInMonth, which throws
				' outside years 1 to 9999 and months 1 to 12.
				If ValDay > System.DateTime.DaysInMonth(ValYear, ValMonth) Then
					' There are no 31 April or 31 September ...
					ValDay = DateTime.DaysInMonth(ValYear, ValMonth)
				End If

			Else
				' We did not wanted to modify the Date part of DateString
				ValYear = [Date].Year
				ValMonth = [Date].Month
				ValDay = [Date].Day
			End If

			' Manipulate days also if the time was given with "....27:25" in the string (which forwards
			' the actual time forward with adding (27 - 24) hours and 25 minutes to the current day
			AddPrefix = 0

			If HasTimeSeparator AndAlso IncludeTime Then
				If TimeParts.GetUpperBound(0) >= 0 AndAlso TimeParts(0).Trim <> "" Then
					ValHour = CInt(TimeParts(0))
				Else
					ValHour = 0
				End If

				If TimeParts.GetUpperBound(0) >= 1 AndAlso TimeParts(1).Trim <> "" Then
					ValMinute = CInt(TimeParts(1))
				Else
					ValMinute = 0
				End If

				If TimeParts.GetUpperBound(0) >= 2 AndAlso TimeParts(2).Trim <> "" Then
					ValSecond = CInt(TimeParts(2))
				Else
					ValSecond = 0
				End If

				' Now correct possible overloading arguments
				If ValHour < 0 Then
					ValHour = 0
				End If
				If ValMinute < 0 Then
					ValMinute = 0
				End If

				If ValSecond < 0 Then
					ValSecond = 0
				End If

				' For example, "27:25" gives 03:25 and AddPrefix 1, so the result falls on the
				' next day. Minutes and seconds are capped instead of carried over.
				While ValHour > 23
					ValHour -= 24
					AddPrefix += 1
				End While
				If ValMinute > 59 Then
					ValMinute = 59
				End If
				If ValSecond > 59 Then
					ValSecond = 59
				End If

			Else
				' We did not wanted to modify the Time part of string
				ValHour = [Date].Hour
				ValMinute = [Date].Minute
				ValSecond = [Date].Second
			End If

			' All parts were clamped or copied from [Date] above, so the constructor gets values
			' within range.
			ValidatedDateString = New DateTime(ValYear, ValMonth, ValDay, ValHour, ValMinute, ValSecond)

			ValidatedDateString = ValidatedDateString.AddDays(AddPrefix)

			Return ValidatedDateString

		End Function



#End Region

#Region "Clipboard handling"

		Public Sub Delete()
			' Without a property nothing is cleared, even when a text box exists.
			If m_Prop Is Nothing Then
				Exit Sub
			End If

			' With a text box, only the text changes. The property is not written here.
			If m_Input IsNot Nothing Then
				If m_Input.SelectionLength > 0 Then
					' delete only the selected text
					m_Input.SelectedText = ""
				Else
					m_Input.Text = ""
				End If

			Else
				' Without a text box, a type-specific empty value is written straight into the
				' property.
				Select Case m_Prop.DataType
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBytes,
						  BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBinary
						m_Prop.Value() = New Byte() {}
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
						m_Prop.Value = False
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor
						m_Prop.Value = Color.Empty
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate
						m_Prop.Value = New Date()
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger,
						  BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal,
						  BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
						m_Prop.Value = 0
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString,
						  BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
						m_Prop.Value = ""
					Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone
						m_Prop.Value = Nothing
				End Select

			End If
		End Sub

		Public Sub Cut()
			If m_Prop Is Nothing Then
				Exit Sub
			End If

			If m_Input Is Nothing Then
				' Passing True keeps the copied value on the clipboard after the application
				' exits. Copying comes before Delete, so the value is captured before it is
				' cleared.
				Clipboard.SetDataObject(m_DisplayValue, True)
				Delete()
			Else
				m_Input.Cut()
			End If

		End Sub

#End Region

	End Class

End Namespace
