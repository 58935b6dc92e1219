' Describes a label's design-time properties and lets the designer pick its font through the
' standard Windows font dialog. OnCreate registers caption, border, alignment and font settings,
' and fills FontName's choices from the fonts installed on the machine. When ButtonChooseFont
' raises Click, OnControlEvent seeds a FontDialog from the current property values.
' ApplyFontDialog then copies the dialog's choice back into the properties when the dialog closes
' with OK and, through FontDialogApplyPressed, each time Apply is pressed while it is open.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Controls.Design

    Public Class EditLabelItem
        Inherits EditControlItem

        Protected Overrides Sub OnCreate()

            With MyBase.Properties

                .Add("CaptionKey", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

                .Add("BorderStyle", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                ' The pick lists for BorderStyle and Alignment are built from instances of
                ' Label.LabelBorderStyle and TextAlignment rather than listed by hand.
                .Item("BorderStyle").ListItems = New Tools.ListItems(New Label.LabelBorderStyle, True)

                .Add("Alignment", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
                .Item("Alignment").ListItems = New Tools.ListItems(New TextAlignment, True)

                .Add("FontBold", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("FontItalic", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("FontUnderline", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("FontStrikeout", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
                .Add("FontSize", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
                .Add("FontName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, False)
                .Add("FontColor", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)

                ' Each installed family name serves as both key and text. The list is sorted after
                ' filling, and the font collection is disposed once its names are copied.
                Dim Lst As New Tools.ListItems(False)
                Dim FC As New System.Drawing.Text.InstalledFontCollection()
                Dim i As Integer
                For i = 0 To FC.Families.GetUpperBound(0)
                    Lst.Add(FC.Families(i).Name, FC.Families(i).Name)
                Next
                FC.Dispose()

                Lst.Sort()
                .Item("FontName").ListItems = Lst

            End With
        End Sub

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            Select Case sender.Name

                Case "ButtonChooseFont"
                    If e.Name = "Click" Then
                        Using FD As New System.Windows.Forms.FontDialog
                        ' Apply is wired before the dialog is shown, so changes made with Apply
                        ' reach the properties even if the dialog is later cancelled. The handler
                        ' is removed before the dialog is disposed.
                        AddHandler FD.Apply, AddressOf FontDialogApplyPressed
                        FD.Color = CType(Properties("FontColor").Value, Color)

                        ' Style flags are OR-ed from the four Boolean properties; for example,
                        ' with bold and italic set, Bold (1) Or Italic (2) = 3.
                        Dim FWSD As System.Drawing.FontStyle = FontStyle.Regular
                        If CBool(Properties("FontBold").Value) Then FWSD = FWSD Or FontStyle.Bold
                        If CBool(Properties("FontItalic").Value) Then FWSD = FWSD Or FontStyle.Italic
                        If CBool(Properties("FontUnderline").Value) Then FWSD = FWSD Or FontStyle.Underline
                        If CBool(Properties("FontStrikeout").Value) Then FWSD = FWSD Or FontStyle.Strikeout

                        Using MyFont As New Font(CStr(Properties("FontName").Value),
                                                  CSng(Properties("FontSize").Value),
                                                  FWSD)

                        FD.Font = MyFont

                        FD.ShowApply = True
                        FD.AllowScriptChange = False
                        FD.AllowVerticalFonts = False
                        FD.ShowColor = True
                        FD.ShowEffects = True

                        If FD.ShowDialog = Windows.Forms.DialogResult.OK Then
                            ApplyFontDialog(FD)
                        End If

                        End Using
                        RemoveHandler FD.Apply, AddressOf FontDialogApplyPressed
                        End Using
                    End If
            End Select

        End Sub

        Private Sub FontDialogApplyPressed(sender As Object, e As EventArgs)
            Try
                ' Exceptions from an Apply press are swallowed so the open dialog is not
                ' interrupted.
                ApplyFontDialog(CType(sender, System.Windows.Forms.FontDialog))
            Catch
            End Try
        End Sub

        Private Sub ApplyFontDialog(FD As System.Windows.Forms.FontDialog)
            ' The color is always copied, while the font fields are copied only when the dialog
            ' has a font. Each style flag is tested by masking: Style 3 And Italic (2) = 2 gives
            ' True, and 3 And Underline (4) = 0 gives False.
            Properties("FontColor").Value = FD.Color
            If FD.Font IsNot Nothing Then
                Properties("FontName").Value = FD.Font.Name
                Properties("FontSize").Value = FD.Font.Size
                Properties("FontBold").Value = CBool(FD.Font.Style And FontStyle.Bold)
                Properties("FontItalic").Value = CBool(FD.Font.Style And FontStyle.Italic)
                Properties("FontUnderline").Value = CBool(FD.Font.Style And FontStyle.Underline)
                Properties("FontStrikeout").Value = CBool(FD.Font.Style And FontStyle.Strikeout)
            End If
        End Sub

    End Class

End Namespace
