' A settings screen that maps report printer codes to installed printers and stores X/Y margin
' corrections for each installed printer. OnCreate runs FillPrintersList, which builds the printer
' list, fills the codes and printers arrays and loads stored settings into business properties.
' OnBeforeLayout then uses those arrays to generate one dropdown per code, plus a label and two
' offset inputs per printer. MySave writes the properties back as platform settings; it runs from
' the toolbar save item or when a parent UserPlattformSettings raises BeforeSaveSettings. Offsets
' are kept as integers in thousandths and shown as decimals.
Imports System.Linq
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects


Namespace Reports

	Public Class UserPrinterMapping
		Inherits BusinessSuiteBase

		''' <summary>
		''' Shared list of choices: an empty entry, the default-printer and printer-dialog
		''' placeholders, then each installed printer. Each code property gets its own clone, while
		''' the "PRT_" property gets this instance.
		''' </summary>
		Private WithEvents li As BW2Browser.Tools.ListItems

		''' <summary>
		''' Printer codes sorted by display caption, with "PRT_" always at index 0.
		''' </summary>
		Private codes() As String
		''' <summary>
		''' Installed printer names in InstalledPrinters order; index i matches the
		''' PrinterOffsetX_/PrinterOffsetY_ properties of that printer.
		''' </summary>
		Private printers() As String

		''' <summary>
		''' Set only when the parent is a UserPlattformSettings, so that its BeforeSaveSettings
		''' event reaches this screen; cleared in OnClose.
		''' </summary>
		Private WithEvents m_parent As SystemSolution.UserPlattformSettings

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			If TypeOf (Me.Parent) Is SystemSolution.UserPlattformSettings Then
				m_parent = Parent
			End If
			' Must run before layout, because OnBeforeLayout loops over codes and printers and
			' binds to the properties created here.
			FillPrintersList()
			Menus.Add("SaveAndClosePrinterSettings", "save", "disk", "save")
		End Sub

		Protected Overrides Sub OnClose(ByRef cancel As Boolean)
			MyBase.OnClose(cancel)
			m_parent = Nothing
		End Sub


		Protected Overrides Sub OnFillToolBar()
			MyBase.OnFillToolBar()
			Host.ToolBar.Add(Menus("SaveAndClosePrinterSettings"), True)
		End Sub

		Protected Overrides Sub OnBeforeLayout()
			MyBase.OnBeforeLayout()
			Try
				Dim cont As Forms.Container = Nothing
				cont = Host.Container("ContainerPrinters")
				' One row per code, 20 pixels apart; for example, the third code (i = 2) sits 40
				' pixels below the upper border.
				For i As Integer = 0 To codes.GetUpperBound(0)
					Dim cur = DirectCast(cont.Add("InputControl"), Controls.InputControl)
					cur.Name = "_" & codes(i) & "_InputControl"
					cur.CaptionWidth = 180
					cur.CaptionKey = codes(i)
					cur.Position = New Point(cont.LeftBorder, cont.UpperBorder + (i * 20))
					cur.Size = New Size(cont.Width - cont.LeftBorder - cont.RightBorder, cur.Size.Height)
					cur.SetProperty(Properties("PrinterName_" & codes(i)))
					cur.TabIndex = i
					cur.TabStop = True

					cur.ListAsDropDown = True

					Dim newAnchor As New Forms.Anchor(True, False, True, False)
					cur.Anchor = newAnchor

					cur.Visible = True
				Next
				cont.Redraw()

				cont = Host.Container("ContainerPrinterMarginCorrections")
				' Each printer takes a 42-pixel block, with the bold label at the top and both
				' offset inputs 18 pixels lower.
				For i As Integer = 0 To printers.GetUpperBound(0)
					Dim printerStr As String = printers(i)

					Dim curLbl = DirectCast(cont.Add("Label"), Controls.Label)
					curLbl.BorderStyle = OblaTec.BW2Browser.Controls.Label.LabelBorderStyle.None
					curLbl.Position = New Point(cont.LeftBorder, cont.UpperBorder + (i * 42))
					curLbl.Size = New Size(cont.Width - cont.LeftBorder - cont.RightBorder, curLbl.Size.Height)

					curLbl.Anchor = New Forms.Anchor(True, False, True, False)
					curLbl.FontStyle = FontStyle.Bold
					curLbl.CurrentCaption = printerStr

					curLbl.Visible = True
					curLbl = Nothing


					Dim cur = DirectCast(cont.Add("InputControl"), Controls.InputControl)
					cur.Name = "_OffsetX_" & printerStr & "_InputControl"
					cur.CaptionWidth = 120
					cur.CaptionKey = "offset-x"
					cur.Position = New Point(cont.LeftBorder + 3, cont.UpperBorder + 18 + (i * 42))
					' The X input fills the left half of the inner width, less the left border and
					' a 3-pixel indent.
					cur.Size = New Size((cont.Width - cont.LeftBorder - cont.RightBorder) / 2 - cont.LeftBorder - 3, cur.Size.Height)
					cur.ValueFormat = "0.000;;#"

					cur.SetProperty(Properties("PrinterOffsetX_" & printerStr))
					' Tab indexes i*2 and i*2+1 interleave X and Y per printer, so printer 1 gets
					' 2 and 3.
					cur.TabIndex = i * 2
					cur.TabStop = True

					cur.ListAsDropDown = True

					Dim newAnchor1 As New Forms.Anchor(True, False, True, False)
					newAnchor1.RightRelative = True
					cur.Anchor = newAnchor1

					cur.Visible = True
					cur = Nothing

					Dim cur2 = DirectCast(cont.Add("InputControl"), Controls.InputControl)
					cur2.Name = "_OffsetY_" & printerStr & "_InputControl"
					cur2.CaptionWidth = 120
					cur2.CaptionKey = "offset-y"
					' The Y input starts just past the half width plus both borders, filling the
					' right half.
					cur2.Position = New Point((cont.Width - cont.LeftBorder - cont.RightBorder) / 2 + cont.RightBorder + cont.LeftBorder, cont.UpperBorder + 18 + (i * 42))
					cur2.Size = New Size((cont.Width - cont.LeftBorder - cont.RightBorder) / 2 - cont.RightBorder, cur2.Size.Height)
					cur2.ValueFormat = "0.000;;#"

					cur2.SetProperty(Properties("PrinterOffsetY_" & printerStr))
					cur2.TabIndex = i * 2 + 1
					cur2.TabStop = True

					cur2.ListAsDropDown = True

					Dim newAnchor2 As New Forms.Anchor(True, False, True, False)
					newAnchor2.LeftRelative = True
					cur2.Anchor = newAnchor2

					cur2.Visible = True
					cur2 = Nothing

				Next
				cont.Redraw()

				Host.ArrangeHost()

			Catch ex As Exception
				' Any failure is logged, and the controls not yet built stay missing.
				portal.Trace.Log(ex, Me)
			End Try
		End Sub

		Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
			MyBase.OnMenuItemClickInternal(sender, Button)
			Select Case sender.Key
				Case "SaveAndClosePrinterSettings"
					Me.MySave()
			End Select
		End Sub

		Private Sub FillPrintersList()
			li = New BW2Browser.Tools.ListItems(False)

			li.Add("", "")
			li.Add("{DefaultPrinter}", GetCaptionByKey("DefaultPrinter"))
			li.Add("{PrinterDialog}", GetCaptionByKey("ChoosePrinterDialog"))

			' A temporary PrintDocument supplies the system default printer's name, which is then
			' marked with " (*)" in the list.
			Dim prnDefaultDoc As New Printing.PrintDocument
			Dim prnDefault As String = prnDefaultDoc.PrinterSettings.PrinterName
			prnDefaultDoc.Dispose()


			Dim sc = Printing.PrinterSettings.InstalledPrinters


			' With no installed printers, this gives an empty array, and the offset loops run zero
			' times.
			ReDim printers(sc.Count - 1)
			For i As Integer = 0 To sc.Count - 1
				Dim printerStr As String = sc(i)
				printers(i) = printerStr

				If prnDefault = sc(i) Then
					li.Add(printerStr, printerStr & " (*)")
				Else
					li.Add(printerStr, printerStr)
				End If


				'Offset X
				Dim pX = Me.Properties.Add("PrinterOffsetX_" & printerStr, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
				' Stored in thousandths, so "1500" loads as 1.5; empty or non-numeric settings
				' leave the property unset.
				Dim PrnOffsetX As String = Me.Portal.User.GetPlattformSetting("PrinterMapping.OffsetX." & printerStr)
				If Not PrnOffsetX = "" AndAlso IsNumeric(PrnOffsetX) Then
					pX.Value = CDec(PrnOffsetX) / 1000D
				End If
				pX = Nothing

				'Offset Y
				Dim pY = Me.Properties.Add("PrinterOffsetY_" & printerStr, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
				Dim PrnOffsetY As String = Me.Portal.User.GetPlattformSetting("PrinterMapping.OffsetY." & printerStr)
				If Not PrnOffsetY = "" AndAlso IsNumeric(PrnOffsetY) Then
					pY.Value = CDec(PrnOffsetY) / 1000D
				End If
				pY = Nothing


			Next
			sc = Nothing


			' Codes are gathered from both printer-code fields of every cached item. The
			' case-insensitive set keeps "prt_a" and "PRT_A" as one code.
			Dim oIDs As Long() = Portal.Cache.GetCachedIDs("c056d7b0-5fdc-4404-a16e-4de358242596")
			Dim printerCodes As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)

			For i As Integer = 0 To oIDs.Length - 1
				Dim code As String = Portal.Cache.GetItemTextFormatted(oIDs(i), "[{Report_PrinterCode}]")
				If Not code = "" Then
					printerCodes.Add(code)
				End If
				code = Portal.Cache.GetItemTextFormatted(oIDs(i), "[{Report_PrinterCodePage1}]")
				If Not code = "" Then
					printerCodes.Add(code)
				End If
			Next

			' "PRT_" is removed here because it is put back at index 0 after sorting, with a
			' property that holds the original list.
			If printerCodes.Contains("PRT_") Then
				printerCodes.Remove("PRT_")
			End If
			ReDim codes(printerCodes.Count - 1)

			Dim captions(printerCodes.Count - 1) As String


			Dim j As Integer = 0
			For Each xElem In printerCodes
				codes(j) = xElem
				captions(j) = GetCaptionByKey(codes(j))
				Dim bp As BusinessProperty = Properties.Add("PrinterName_" & codes(j), BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
				' Cloned so that each code property holds its own copy of the list.
				bp.ListItems = CType(li.Clone, BW2Browser.Tools.ListItems)
				Dim prnName As String = Portal.User.GetPlattformSetting("PrinterMapping." & codes(j))
				bp.ManagedValue = prnName
				j += 1
			Next

			' Sorts the captions and reorders codes in step, so codes end up in alphabetical order
			' of their captions.
			Array.Sort(captions, codes)

			' Adds one slot and shifts everything right by one, e.g. {A,B} becomes {A,B,Nothing},
			' then {A,A,B}, then {PRT_,A,B}.
			ReDim Preserve codes(printerCodes.Count)

			Array.Copy(codes, 0, codes, 1, codes.Length - 1)
			codes(0) = "PRT_"

			' "PRT_" always gets a row, whether or not any cached item uses it.
			Dim firstBp As BusinessProperty = Properties.Add("PrinterName_" & codes(0), BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
			firstBp.ListItems = li
			Dim firstPrn As String = Portal.User.GetPlattformSetting("PrinterMapping." & codes(0))
			firstBp.ManagedValue = firstPrn

		End Sub

#Region "Speichern"

		Private Sub MySave()

			For i As Integer = 0 To codes.GetUpperBound(0)
				' Each code's chosen printer name is saved at Portal level under "PrinterMapping."
				' plus the code.
				Dim prnName As String = CType(Properties("PrinterName_" & codes(i)).Value, String)
				Portal.User.SetPlattformSetting("PrinterMapping." & codes(i), BW2Browser.Infos.User.PlattformSettingLevel.Portal, prnName)
			Next


			For i As Integer = 0 To printers.GetUpperBound(0)
				' Converts decimals back to integer thousandths, so 1.5 is stored as "1500".
				Portal.User.SetPlattformSetting("PrinterMapping.OffsetX." & printers(i), BW2Browser.Infos.User.PlattformSettingLevel.Portal, CStr(Convert.ToInt32(CDec(Properties("PrinterOffsetX_" & printers(i)).Value) * 1000D)))
				Portal.User.SetPlattformSetting("PrinterMapping.OffsetY." & printers(i), BW2Browser.Infos.User.PlattformSettingLevel.Portal, CStr(Convert.ToInt32(CDec(Properties("PrinterOffsetY_" & printers(i)).Value) * 1000D)))
			Next

			' Persists all settings once, after both loops.
			Portal.User.SavePlattformSettings()
		End Sub

		''' <summary>
		''' Saves this screen's values when the hosting settings dialog saves its own.
		''' </summary>
		Private Sub m_parent_BeforeSaveSettings() Handles m_parent.BeforeSaveSettings
			Me.MySave()
		End Sub

#End Region

	End Class
End Namespace
