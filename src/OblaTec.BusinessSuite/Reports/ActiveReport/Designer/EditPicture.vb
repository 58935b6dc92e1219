' Edits a report Picture control through a generic property list inside the report designer.
' OnCreate declares the editable properties, SetControl copies the control's current values into
' them, and OnPropertyChanged writes each user edit back onto the control. SQLStatement and
' KeepSpace have no Picture counterpart, so they are read from and written to the designer's
' special settings, keyed by the control name. Button clicks load a new image either from the
' designer's attached pictures or from a file, after asking whether to replace any existing image.
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Designer
Friend Class EditPicture
    Inherits EditBase

    Public Sub New()
    End Sub

    Private m_Control As Picture = Nothing

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Properties.Add("BackColor", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tColor)
        AddLineSettings("")
        AddAlignment()
        Properties.Add("Title", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
        Properties.Add("Description", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
        Properties.Add("Hyperlink", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
        Properties.Add("SQLStatement", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
        Properties.Add("SizeMode", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
        Dim Sizes As New BW2Browser.Tools.ListItems(True)
        Sizes.Add(CInt(SizeModes.Clip), "Clip")
        Sizes.Add(CInt(SizeModes.Stretch), "Stretch")
        Sizes.Add(CInt(SizeModes.Zoom), "Zoom")
        ' Clip is the first item added, so it starts as the default size mode.
        Sizes(0).Selected = True
        Properties("SizeMode").ListItems = Sizes
        Properties.Add("KeepSpace", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
    End Sub

    Friend Overrides Sub SetControl(ByVal Control As Object)

        ' m_Type is set before the base call so the base class sees this editor as a control
        ' editor.
        m_Type = Type.Control
        MyBase.SetControl(Control)

        Try
            ' While this flag is set, OnPropertyChanged ignores the values being loaded, so
            ' filling the list does not write them back onto the control. The Finally block clears
            ' the flag even if a cast or read fails.
            m_IgnorePropertyChange = True

            m_Control = CType(Control, Picture)

            Properties("Alignment").ManagedValue = CInt(m_Control.PictureAlignment)
            Properties("BackColor").ManagedValue = m_Control.BackColor
            Properties("LineColor").ManagedValue = m_Control.LineColor
            Properties("LineStyle").ManagedValue = CInt(m_Control.LineStyle)
            Properties("LineWeight").ManagedValue = m_Control.LineWeight
            Properties("Title").ManagedValue = m_Control.Title
            Properties("Description").ManagedValue = m_Control.Description
            Properties("Hyperlink").ManagedValue = m_Control.HyperLink
            ' The SQL text is kept in the designer's special settings under the control's name,
            ' not on the Picture itself.
            Properties("SQLStatement").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "SQLStatement")
            Properties("SizeMode").ManagedValue = CInt(m_Control.SizeMode)
            Properties("KeepSpace").ManagedValue = m_Designer.m_SpecialSettings.GetAdditionalPropertyValue(m_Control.Name, "KeepSpace")

        Finally
            m_IgnorePropertyChange = False
        End Try
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        If Not m_IgnorePropertyChange Then
            ' Edits that arrive before SetControl has supplied a control are dropped, and the base
            ' handler is not called for them.
            If m_Control IsNot Nothing Then
                Select Case sender.Name
                    Case "BackColor"
                        m_Control.BackColor = CType(sender.Value, Color)
                    Case "LineColor"
                        m_Control.LineColor = CType(sender.Value, Color)
                    Case "LineStyle"
                        m_Control.LineStyle = CType(CInt(sender.Value), LineStyle)
                    Case "LineWeight"
                        ' The value is converted to Decimal first and then narrowed to Single,
                        ' which is the type LineWeight needs.
                        m_Control.LineWeight = CType(CDec(sender.Value), Single)
                    Case "Alignment"
                        m_Control.PictureAlignment = CType(CInt(sender.Value), PictureAlignment)
                    Case "Title"
                        m_Control.Title = CStr(sender.Value)
                    Case "Description"
                        m_Control.Description = CStr(sender.Value)
                    Case "Hyperlink"
                        m_Control.HyperLink = CStr(sender.Value)
                    Case "SQLStatement"
                        ' The SQL is test-run before it is stored, but a failing check only shows
                        ' a message. The value is still saved.
                        CheckSQL(CStr(sender.Value))
                        m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.Picture, m_Control.Name, sender, sender.Value)
                    Case "SizeMode"
                        m_Control.SizeMode = CType(CInt(sender.Value), SizeModes)
                    Case "KeepSpace"
                        m_Designer.m_SpecialSettings.SetAdditionalPropertyValue(Designer.ReportType.Picture, m_Control.Name, sender, sender.Value)
                End Select
                MyBase.OnPropertyChanged(sender, OldValue)
            End If
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)

        If e.Name = "Click" Then
            Select Case sender.Name
                Case "ButtonBrowseForPicture"
                    Dim I As String = CStr(BrowseList(m_Designer.AttachedPicturesList))
                    If I <> "" Then
                        ' KeepExistingPicture returns False when there is no image or when the
                        ' user agreed to replace it. In the second case the old image has already
                        ' been disposed.
                        If KeepExistingPicture() = False Then
                            ' The image bytes are looked up by the chosen name. A name with no
                            ' stored bytes leaves the control without an image.
                            If m_Designer.AttachedPictures.ContainsKey(I) Then
                                Dim b1 As Byte() = CType(m_Designer.AttachedPictures(I), Byte())
                                Dim stream As New IO.MemoryStream(b1)
                                m_Control.Image = Image.FromStream(stream)
                            End If
                        End If
                    End If
                Case "ButtonBrowseForPictureInFolders"
                    ' The filter offers one "Image Files" entry covering every listed extension.
                    Dim filter As String = "Image Files|*.gif;*.jpg;*.jpeg;*.png;*.emf;*.bmp;*.ico;*.wmf"
                    Dim FileName As String = BW2Browser.Tools.FileDialog.OpenFile("", filter)
                    If FileName <> "" Then
                        If KeepExistingPicture() = False Then
                            m_Control.Image = Image.FromFile(FileName)

                        End If
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' On a Yes answer the old image is disposed and cleared here, so the caller only has to assign
    ''' the new one.
    ''' </summary>
    Private Function KeepExistingPicture() As Boolean
        'returns true if No, returns false if Yes
        If m_Control.Image IsNot Nothing Then
            Dim I As BW2Browser.Forms.MessageBoxButton = MsgBox("ReplacePicture", "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo)
            If I = BW2Browser.Forms.MessageBoxButton.No Then
                Return True
            Else
                m_Control.Image.Dispose()
                m_Control.Image = Nothing
            End If
        End If
        Return False
    End Function

    Private Sub CheckSQL(ByVal SQL As String)
        If SQL <> "" Then
            'We check if there is a problem with the sql code by running it with a request that will return nothing
            Try
                ' The 0=1 condition matches no rows, so GetTable can run the statement without
                ' fetching data.
                SQL = BW2Browser.Tools.TableUtilities.InsertIntoWherePart(SQL, " 0=1 ")
                SQL = ReplaceSQL(SQL)

                Dim SQLTest As String = SQL
                ' Each "[{name}]" reference is replaced by 0 so the statement can run on its own.
                ' For example, "WHERE A=[{X}] AND B=[{Y}]" becomes "WHERE A=0 AND B=0". SQLTest is
                ' cut past each "[{" found, so the loop always moves forward and ends.
                Dim PosBeg As Integer = SQLTest.IndexOf("[{")
                Do While PosBeg >= 0
                    SQLTest = SQLTest.Substring(PosBeg + 2)
                    Dim PosEnd As Integer = SQLTest.IndexOf("}]")
                    Dim ToReplace As String = SQLTest
                    ' With no closing "}]", ToReplace is the whole remainder and no reference is
                    ' replaced. The loop then looks for the next "[{" in that remainder.
                    If PosEnd >= 0 Then
                        ToReplace = SQLTest.Substring(0, PosEnd)
                    End If

                    SQLTest = Replace(SQLTest, ToReplace & "}]", "")
                    SQL = Replace(SQL, "[{" & ToReplace & "}]", "0")
                    PosBeg = SQLTest.IndexOf("[{")
                Loop
                'end of the replacement of the references

                GetTable(SQL)

            Catch ex As Exception
                ' Any failure, from the rewrite or from GetTable, is shown in full in a message
                ' box and goes no further.
                MsgBox(ex.ToString, "Prime")
            End Try
        End If
    End Sub

End Class
End Namespace
