' Exposes the settings of an ActiveReports Barcode control as editable business properties and
' writes user edits back to that control. OnCreate declares each property once, with its data type
' and, for enumerated settings, a list of allowed values keyed by the library's enum values.
' SetControl then binds a Barcode and copies its current values into those properties, with change
' handling switched off. OnPropertyChanged afterwards pushes each edit onto the bound control,
' matched by property name, so the names used in SetControl and OnPropertyChanged must match the
' ones declared in OnCreate.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports GrapeCity.ActiveReports.BarCodes
Imports GrapeCity.ActiveReports.SectionReportModel
Namespace Reports.ActiveReport.Designer
	''' <summary>
	''' Builds on EditBase, which supplies Properties, m_Type, m_IgnorePropertyChange, the font
	''' helpers and ConfigureCaptionControl used below.
	''' </summary>
	Friend Class EditBarCode
		Inherits EditBase

		''' <summary>
		''' The bound Barcode. It stays Nothing until SetControl runs, and while it is Nothing
		''' OnPropertyChanged ignores every edit.
		''' </summary>
		Private WithEvents m_Control As Barcode = Nothing
		''' <summary>
		''' The base setup runs first, and then the barcode properties are added in the order of the
		''' groups commented below.
		''' </summary>
		Protected Overrides Sub OnCreate()

			MyBase.OnCreate()

			' Mise en forme
			Properties.Add("Alignment", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
			' Each list item pairs a stored value with its display text. For the enum lists the
			' value is the enum itself, so SetControl can select an item by passing the control's
			' value converted to Integer.
			Dim lAlignmentListItems As New ListItems(True)
			lAlignmentListItems.Add(StringAlignment.Near, "Near")
			lAlignmentListItems.Add(StringAlignment.Center, "Center")
			lAlignmentListItems.Add(StringAlignment.Far, "Far")
			' Marking the first item as selected makes it the default shown before a control is
			' bound; SetControl then overwrites it with the control's actual value.
			lAlignmentListItems(0).Selected = True
			Properties("Alignment").ListItems = lAlignmentListItems

			Dim lDirectionListItems As New ListItems(True)
			lDirectionListItems.Add(BarCodeDirection.LeftToRight, "LeftToRight")
			lDirectionListItems.Add(BarCodeDirection.RightToLeft, "RightToLeft")
			lDirectionListItems.Add(BarCodeDirection.TopToBottom, "TopToBottom")
			lDirectionListItems.Add(BarCodeDirection.BottomToTop, "BottomToTop")
			lDirectionListItems(0).Selected = True
			Properties.Add("Direction", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
			Properties("Direction").ListItems = lDirectionListItems

			' Edits to the font properties are routed in OnPropertyChanged: FontColor goes to
			' ForeColor, and the other font names rebuild the whole font through SetFont.
			AddFontProperties()

			Properties.Add("BackColor", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)

			' Type
			Properties.Add("Style", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			' Style is the only setting here whose first entry is BarCodeStyle.None, shown with
			' empty text, and that empty entry is the default selection.
			Dim lStyleListItems As New ListItems(False)
			lStyleListItems.Add(BarCodeStyle.None, "")
			lStyleListItems.Add(BarCodeStyle.Ansi39, "Ansi39")
			lStyleListItems.Add(BarCodeStyle.Ansi39x, "Ansi39x")
			lStyleListItems.Add(BarCodeStyle.Code_2_of_5, "Code_2_of_5")
			lStyleListItems.Add(BarCodeStyle.Code25intlv, "Code25intlv")
			lStyleListItems.Add(BarCodeStyle.Code25mat, "Code25mat")
			lStyleListItems.Add(BarCodeStyle.Code39, "Code39")
			lStyleListItems.Add(BarCodeStyle.Code39x, "Code39x")
			lStyleListItems.Add(BarCodeStyle.Code_128_A, "Code_128_A")
			lStyleListItems.Add(BarCodeStyle.Code_128_B, "Code_128_B")
			lStyleListItems.Add(BarCodeStyle.Code_128_C, "Code_128_C")
			lStyleListItems.Add(BarCodeStyle.Code_128_Auto, "Code_128_Auto")
			lStyleListItems.Add(BarCodeStyle.Code_93, "Code_93")
			lStyleListItems.Add(BarCodeStyle.Code_93x, "Code_93x")
			lStyleListItems.Add(BarCodeStyle.MSI, "MSI")
			lStyleListItems.Add(BarCodeStyle.PostNet, "PostNet")
			lStyleListItems.Add(BarCodeStyle.Codabar, "Codabar")
			lStyleListItems.Add(BarCodeStyle.EAN_8, "EAN_8")
			lStyleListItems.Add(BarCodeStyle.EAN_13, "EAN_13")
			lStyleListItems.Add(BarCodeStyle.UPC_A, "UPC_A")
			lStyleListItems.Add(BarCodeStyle.UPC_E0, "UPC_E0")
			lStyleListItems.Add(BarCodeStyle.UPC_E1, "UPC_E1")
			lStyleListItems.Add(BarCodeStyle.RM4SCC, "RM4SCC")
			lStyleListItems.Add(BarCodeStyle.UCCEAN128, "UCCEAN128")
			lStyleListItems.Add(BarCodeStyle.QRCode, "QRCode")
			lStyleListItems.Add(BarCodeStyle.Code49, "Code49")
			lStyleListItems.Add(BarCodeStyle.JapanesePostal, "JapanesePostal")
			lStyleListItems.Add(BarCodeStyle.PDF417, "PDF417")
			lStyleListItems.Add(BarCodeStyle.EAN128FNC1, "EAN128FNC1")
			lStyleListItems.Add(BarCodeStyle.RSS14, "RSS14")
			lStyleListItems.Add(BarCodeStyle.RSS14Truncated, "RSS14Truncated")
			lStyleListItems.Add(BarCodeStyle.RSS14Stacked, "RSS14Stacked")
			lStyleListItems.Add(BarCodeStyle.RSS14StackedOmnidirectional, "RSS14StackedOmnidirectional")
			lStyleListItems.Add(BarCodeStyle.RSS14Expanded, "RSS14Expanded")
			lStyleListItems.Add(BarCodeStyle.RSS14ExpandedStacked, "RSS14ExpandedStacked")
			lStyleListItems(0).Selected = True
			Properties("Style").ListItems = lStyleListItems

			' Options
			Properties.Add("AutoSize", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
			Properties.Add("CheckSumEnabled", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)

			' Affichage
			Properties.Add("CaptionPosition", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			Dim lCaptionPositionListItems As New ListItems(True)
			' None is shown as empty text and is preselected, so a new caption position displays
			' blank rather than a word.
			lCaptionPositionListItems.Add(BarCodeCaptionPosition.None, "")
			lCaptionPositionListItems.Add(BarCodeCaptionPosition.Above, "Above")
			lCaptionPositionListItems.Add(BarCodeCaptionPosition.Below, "Below")
			lCaptionPositionListItems(0).Selected = True
			Properties("CaptionPosition").ListItems = lCaptionPositionListItems

			Properties.Add("BarWidth", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
			Properties.Add("Caption", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			Properties.Add("Code128DPI", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Properties.Add("Code128BarAdjust", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Properties.Add("Code128ModuleSize", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

			Properties.Add("Code49Grouping", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
			Properties.Add("Code49Group", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			
			Properties.Add("PDF417Column", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Properties.Add("PDF417Row", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			Properties.Add("PDF417ErrorLevel", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
			' PDF417Type is stored as a string property but fed from list keys that are plain
			' integers; see below.
			Properties.Add("PDF417Type", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			' Liste
			Dim lTypeListItems As New ListItems(True)
			' Unlike the other lists, these keys are raw integers instead of enum members. For the
			' right item to show, they must equal the integer values of PDF417Type, because
			' SetControl writes CInt(PDF417.Type) and OnPropertyChanged casts the key back with
			' CType.
			lTypeListItems.Add(0, "Normal")
			lTypeListItems.Add(1, "Simple")
			lTypeListItems(0).Selected = True
			Properties("PDF417Type").ListItems = lTypeListItems

			Properties.Add("QRCodeModel", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			Dim lModelListItems As New ListItems(False)
			lModelListItems.Add(QRCodeModel.Model1, "Model1")
			lModelListItems.Add(QRCodeModel.Model2, "Model2")
			lModelListItems(0).Selected = True
			Properties("QRCodeModel").ListItems = lModelListItems

			Properties.Add("QRCodeErrorLevel", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			Dim lErrorLevelListItems As New ListItems(False)
			' The display order (M, L, H, Q) does not follow the enum. Because the keys are the
			' enum values themselves, the order affects only what is shown first; M is the
			' preselected default.
			lErrorLevelListItems.Add(QRCodeErrorLevel.M, "M")
			lErrorLevelListItems.Add(QRCodeErrorLevel.L, "L")
			lErrorLevelListItems.Add(QRCodeErrorLevel.H, "H")
			lErrorLevelListItems.Add(QRCodeErrorLevel.Q, "Q")
			lErrorLevelListItems(0).Selected = True
			Properties("QRCodeErrorLevel").ListItems = lErrorLevelListItems

			Properties.Add("QRCodeVersion", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

			Properties.Add("QRCodeMask", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

			Dim lMaskListItems As New ListItems(False)
			' Auto comes first and is the default selection; the fixed masks follow it.
			lMaskListItems.Add(QRCodeMask.Auto, "Auto")
			lMaskListItems.Add(QRCodeMask.Mask000, "Mask000")
			lMaskListItems.Add(QRCodeMask.Mask001, "Mask001")
			lMaskListItems.Add(QRCodeMask.Mask010, "Mask010")
			lMaskListItems.Add(QRCodeMask.Mask011, "Mask011")
			lMaskListItems.Add(QRCodeMask.Mask100, "Mask100")
			lMaskListItems.Add(QRCodeMask.Mask101, "Mask101")
			lMaskListItems.Add(QRCodeMask.Mask110, "Mask110")
			lMaskListItems.Add(QRCodeMask.Mask111, "Mask111")
			lMaskListItems(0).Selected = True
			Properties("QRCodeMask").ListItems = lMaskListItems

			Properties.Add("QRCodeConnection", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
			Properties.Add("QRCodeConnectionNo", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)

			' RSS
			Properties.Add("RSSExpandedStackedRowCount", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
		End Sub

		''' <summary>
		''' Binds a control and loads its values into the properties. m_Type and the base binding
		''' are set before any value is copied.
		''' </summary>
		Friend Overrides Sub SetControl(ByVal Control As Object)
			m_Type = Type.Control
			MyBase.SetControl(Control)

			Try
				' Setting each ManagedValue below would otherwise reach OnPropertyChanged and
				' write the same value straight back onto the control, one property at a time.
				m_IgnorePropertyChange = True

				' CType throws InvalidCastException if Control is not a Barcode. If Control is
				' Nothing, the cast succeeds but the next line throws. In both cases the Finally
				' block still clears the suppression flag.
				m_Control = CType(Control, Barcode)
				Properties("BackColor").ManagedValue = m_Control.BackColor
				' Enum values are stored as Integer so they match the integer keys of the
				' corresponding ListItems.
				Properties("Alignment").ManagedValue = CInt(m_Control.Alignment)
				Properties("Direction").ManagedValue = CInt(m_Control.Direction)
				Properties("Style").ManagedValue = CInt(m_Control.Style)

				' Copies both the font and ForeColor into the font property group in one call.
				SetFontProperties(m_Control.Font, m_Control.ForeColor, False)
				Properties("AutoSize").ManagedValue = m_Control.AutoSize
				Properties("CheckSumEnabled").ManagedValue = m_Control.CheckSumEnabled
				Properties("BarWidth").ManagedValue = m_Control.BarWidth
				Properties("CaptionPosition").ManagedValue = CInt(m_Control.CaptionPosition)
				' The Caption property maps to the control's Text, not to a separate caption
				' field.
				Properties("Caption").ManagedValue = m_Control.Text

				' Only the sub-objects for each symbology are read here; they are loaded whatever
				' Style is currently selected.
				Properties("Code128DPI").ManagedValue = m_Control.Code128.Dpi
				Properties("Code128BarAdjust").ManagedValue = m_Control.Code128.BarAdjust
				Properties("Code128ModuleSize").ManagedValue = m_Control.Code128.ModuleSize

				Properties("Code49Grouping").ManagedValue = m_Control.Code49.Grouping
				Properties("Code49Group").ManagedValue = m_Control.Code49.Group

				Properties("PDF417Column").ManagedValue = m_Control.PDF417.Column
				Properties("PDF417Row").ManagedValue = m_Control.PDF417.Row
				Properties("PDF417ErrorLevel").ManagedValue = m_Control.PDF417.ErrorLevel
				Properties("PDF417Type").ManagedValue = CInt(m_Control.PDF417.Type)

				Properties("QRCodeModel").ManagedValue = CInt(m_Control.QRCode.Model)
				Properties("QRCodeErrorLevel").ManagedValue = CInt(m_Control.QRCode.ErrorLevel)
				Properties("QRCodeMask").ManagedValue = CInt(m_Control.QRCode.Mask)
				Properties("QRCodeConnection").ManagedValue = m_Control.QRCode.Connection
				Properties("QRCodeConnectionNo").ManagedValue = m_Control.QRCode.ConnectionNumber
				Properties("QRCodeVersion").ManagedValue = m_Control.QRCode.Version

				Properties("RSSExpandedStackedRowCount").ManagedValue = m_Control.RssExpandedStacked.RowCount
			Finally
				' The flag is always cleared, even if a cast or a property lookup above throws, so
				' later user edits are not silently ignored.
				m_IgnorePropertyChange = False
			End Try
		End Sub

		''' <summary>
		''' Ignores changes while SetControl is loading values or before any control is bound.
		''' Otherwise it applies the edited value to the matching control member by name. A name not
		''' listed here changes nothing on the control but is still passed to the base.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
			If (Not m_IgnorePropertyChange AndAlso m_Control IsNot Nothing) Then
				Select Case sender.Name
					' sender.Value holds the selected list key, which is the enum value, so CType
					' restores the enum directly.
					Case "Alignment" : m_Control.Alignment = CType(sender.Value, StringAlignment)
					Case "Direction" : m_Control.Direction = CType(sender.Value, BarCodeDirection)
					Case "BackColor" : m_Control.BackColor = sender.Value
					Case "FontColor" : m_Control.ForeColor = sender.Value
					' A change to any single font attribute rebuilds the whole font from the
					' current font properties.
					Case "FontName", "FontSize", "FontBold", "FontItalic", "FontUnderline", "FontStrikeout" : SetFont(m_Control)
					' The stored key is converted to Integer and then narrowed to Short before it
					' is assigned to Style.
					Case "Style" : m_Control.Style = CShort(CInt(sender.Value))
					Case "AutoSize" : m_Control.AutoSize = CBool(sender.Value)
					Case "CheckSumEnabled" : m_Control.CheckSumEnabled = CBool(sender.Value)
					' BarWidth is converted with CDec to match its declared tDecimal type.
					Case "BarWidth" : m_Control.BarWidth = CDec(sender.Value)
					Case "CaptionPosition" : m_Control.CaptionPosition = CType(sender.Value, BarCodeCaptionPosition)
					' The edited caption text becomes the data that the barcode renders.
					Case "Caption" : m_Control.Text = CStr(sender.Value)

					Case "Code128DPI" : m_Control.Code128.Dpi = CInt(sender.Value)
					Case "Code128BarAdjust" : m_Control.Code128.BarAdjust = CInt(sender.Value)
					Case "Code128ModuleSize" : m_Control.Code128.ModuleSize = CInt(sender.Value)

					Case "Code49Grouping" : m_Control.Code49.Grouping = CBool(sender.Value)
					Case "Code49Group" : m_Control.Code49.Group = CInt(sender.Value)

					Case "PDF417Column" : m_Control.PDF417.Column = CInt(sender.Value)
					Case "PDF417Row" : m_Control.PDF417.Row = CInt(sender.Value)
					Case "PDF417ErrorLevel" : m_Control.PDF417.ErrorLevel = CInt(sender.Value)
					' Works only if the integer keys 0 and 1 correspond to PDF417Type members (see
					' the list built in OnCreate).
					Case "PDF417Type" : m_Control.PDF417.Type = CType(sender.Value, PDF417Type)

					Case "QRCodeModel" : m_Control.QRCode.Model = CType(sender.Value, QRCodeModel)
					Case "QRCodeConnection" : m_Control.QRCode.Connection = CBool(sender.Value)
					Case "QRCodeConnectionNo" : m_Control.QRCode.ConnectionNumber = CInt(sender.Value)
					Case "QRCodeVersion" : m_Control.QRCode.Version = CInt(sender.Value)
					Case "QRCodeMask" : m_Control.QRCode.Mask = CType(sender.Value, QRCodeMask)
					' Each QR setting is written on its own, so any combination the user leaves
					' inconsistent is passed to the control unchanged.
					Case "QRCodeErrorLevel" : m_Control.QRCode.ErrorLevel = CType(sender.Value, QRCodeErrorLevel)

					Case "RSSExpandedStackedRowCount" : m_Control.RssExpandedStacked.RowCount = CInt(sender.Value)

				End Select
				' The base is notified only after the control has been updated, and only when the
				' guard above passed, so the base also sees no changes made while SetControl is
				' loading.
				MyBase.OnPropertyChanged(sender, OldValue)
			End If
		End Sub
		''' <summary>
		''' After the base layout is done, the Caption property gets its own editor configuration.
		''' </summary>
		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()

			ConfigureCaptionControl("Caption")
		End Sub
	End Class
End Namespace
