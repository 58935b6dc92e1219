' A wizard that places a company logo and the account address on report templates. OnCreate sets
' up runtime properties: offsets, logo path, two apply-to flags, and a read-only company that
' defaults to the user's personnel company or else the first cached company. Both toolbar actions
' first call ReadValues, which validates the properties and copies them into the m_ fields that
' ProcessReport reads, so ProcessReport must follow a successful ReadValues. ApplyAndClose gathers
' template GUIDs from two grids. For each one it gets or creates a company-specific copy, moves
' the logo and address in that copy's layout and saves it, then redirects reports from the
' original template to the copy. Preview applies the same edits to one fixed template and shows it
' in a viewer without saving.
Namespace Reports.ActiveReport.Reports
	Public Class CompanyLogoForReportWizard
        Inherits BusinessSuiteBase


#Region "Constants"
        ''' <summary>
        ''' This template is used only by ShowPreview.
        ''' </summary>
        Private Const TemplateGUID As String = "8a0af523-b3ae-432e-bfc8-c4089294c1af"
#End Region

#Region "Private Fields"
        ''' <summary>
        ''' Filled by ReadValues. An empty path makes ProcessReport remove the CompanyLogo control.
        ''' </summary>
        Private m_LogoFilePath As String

        'Stored as cm/10
        Private m_LogoLeft As Single = 0
        Private m_LogoTop As Single = 0
        Private m_AddressLeft As Single = 0
        Private m_AddressTop As Single = 0

        ''' <summary>
        ''' The company's display text, set at the start of ApplySettings. GetReporID appends it as
        ''' a caption suffix, so it must be set before any copy is made.
        ''' </summary>
        Private m_CompanyName As String
#End Region
#Region "Protected Override Methods"

        ''' <remarks>
        ''' Create cachedproperty to parse the company ID from the current Business Item 
        ''' </remarks>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The logo offsets start at 0 on every creation, unlike the address offsets below.
            Properties.Add("Runtime_Logo_Left", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger).Value = 0
            Properties.Add("Runtime_Logo_Top", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger).Value = 0

            With Properties.Add("Runtime_Address_Left", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
                Dim val As Integer

                'This property is stored as well.
                'It just contains either the default value, or the last user entered value.

                Try
                    ' A missing or unconvertible registry entry is swallowed by the empty Catch,
                    ' leaving the property without a value.
                    val = Portal.RegistryEntry("b69d6903-a714-40f0-855f-c43712df431a")
                    .Value = val
                Catch
                End Try

            End With

            With Properties.Add("Runtime_Address_Top", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
                Dim val As Integer

                'This property is stored as well.
                'It just contains either the default value, or the last user entered value.

                Try
                    val = Portal.RegistryEntry("38855f74-2a67-45ac-9e6e-6cbdc0ffd33b")
                    .Value = val
                Catch
                End Try

            End With

            Properties.Add("Runtime_Logo_Path", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            ' Both apply-to flags start as true, so both template grids are processed unless the
            ' user clears them.
            Properties.Add("Runtime_ApplyTo_Templates", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean).Value = 1
            Properties.Add("Runtime_ApplyTo_PDF_Templates", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean).Value = 1

            With Properties.Add("Runtime_Company_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID)
                .BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"    'Companies
                Dim id As Long = 0

                Try
                    ' The user's personnel company is tried first. A failure or 0 falls back to
                    ' the first cached company ID. If that also fails, the value stays 0, and
                    ' ReadValues rejects it.
                    id = CLng(Portal.User.GetPropertyValue("Personnel_Company_ID"))
                Catch
                End Try

                If id = 0 Then
                    Try
                        id = Portal.Cache.GetCachedIDs("73282322-ad0b-4ad0-a08c-4af49deee133")(0)
                    Catch
                    End Try
                End If

                .Value = id
                ' Read-only, so the company stays the one chosen here.
                .ReadOnly = True
            End With
        End Sub

        ''' <remarks>
        ''' Add some Toolbar Items 
        ''' </remarks>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Host.ToolBar.Add("ApplyAndClose", "SaveAndClose", "GenSaveClose")
            Host.ToolBar.Add("Preview", "Preview", "PrintPreview")
        End Sub

        ''' <remarks>
        ''' Perform Actions depending on the button clicked 
        ''' </remarks>
        Protected Overrides Sub OnMenuItemClickInternal(sender As BW2Browser.Tools.MenuItem, Button As Windows.Forms.MouseButtons)
            ' Only left clicks act.
            If Button = Windows.Forms.MouseButtons.Left Then

                Select Case sender.Key
                    Case "ApplyAndClose"
                        ' On a failed validation the wizard stays open and nothing is applied or
                        ' closed.
                        If ReadValues() Then
                            ApplySettings()
                            Close()
                        End If
                    Case "Preview"
                        If ReadValues() Then
                            ShowPreview()
                        End If
                End Select
            End If
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Only the Click event of btnBrowse is handled; other controls fall through to the
            ' base handling above.
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "btnBrowse"
                        Me.BrowseLogo()
                End Select

            End If
        End Sub

        ''' <remarks>
        ''' Read Property values, to validate them
        ''' </remarks>
        Private Function ReadValues() As Boolean
            Try

                ' A company ID of 0 gives a warning that names the missing field and stops
                ' validation.
                If CLng(Properties("Runtime_Company_ID").Value) = 0 Then
                    MsgBox(Replace(GetCaptionByKey("DataMissing"), "[{Caption}]", GetCaptionByKey("Company_ID")), "MsgBoxWarning")
                    Return False
                End If

                m_LogoFilePath = Properties("Runtime_Logo_Path").Value

                ' An empty path is valid and means no logo; a non-empty path must point to an
                ' existing file.
                If Not String.IsNullOrEmpty(m_LogoFilePath) Then

                    If Not IO.File.Exists(m_LogoFilePath) Then
                        MsgBox("File not found", "MsgBoxWarning")
                        Return False
                    End If

                End If

                ' The Integer properties are widened into the Single fields, still in the cm/10
                ' unit.
                m_LogoLeft = Properties("Runtime_Logo_Left").Value
                m_LogoTop = Properties("Runtime_Logo_Top").Value

                m_AddressLeft = Properties("Runtime_Address_Left").Value
                m_AddressTop = Properties("Runtime_Address_Top").Value

                Return True

            Catch
            End Try

            ' This line is reached only when the Catch swallowed an exception, so an unconvertible
            ' value fails without a message.
            Return False
        End Function

        ''' <remarks>
        ''' Get all the report templates guids with applytotemplates/applytopdftemplates property set to true
        ''' </remarks>
        Private Function GetReportGUIDs() As IEnumerable(Of String)
            ' A HashSet, so a GUID listed in both grids is processed once. Every row of each
            ' grid's inner table is taken.
            Dim templateGUIDs As New HashSet(Of String)
            'Searches the selected templates
            If CBool(Properties("Runtime_ApplyTo_Templates").Value) Then
                Dim template As BW2Browser.Tools.Table = CType(Host.Control("TGSalesPurchaseReportTemplates"), BW2Browser.Controls.TreeGrid).InnerTable
                For i As Integer = 0 To template.RowCount - 1
                    Dim item_Guid As String = template.GetValue(i, "Item_Guid")
                    templateGUIDs.Add(item_Guid)
                Next
            End If

            If CBool(Properties("Runtime_ApplyTo_PDF_Templates").Value) Then 'Searches the selected pdf templates
                Dim pdftemplate As BW2Browser.Tools.Table = CType(Host.Control("TGSalesPurchaseReportPdfTemplates"), BW2Browser.Controls.TreeGrid).InnerTable
                For i As Integer = 0 To pdftemplate.RowCount - 1
                    Dim item_Guid As String = pdftemplate.GetValue(i, "Item_Guid")
                    templateGUIDs.Add(item_Guid)
                Next
            End If
            Return templateGUIDs
        End Function

        ''' <remarks>
        ''' Set all the 4 properties to the selected companysite 
        ''' </remarks>
        Private Sub ApplySettings()
            ' Read from the company control's display text, before the loop, so every copy in this
            ' run gets the same suffix.
            m_CompanyName = CType(Properties("Runtime_Company_ID").FindControl, BW2Browser.Controls.InputControl).DisplayValue
            Try

                Portal.Application.Hourglass()
                Portal.Application.StatusProgressVisible = True

                Dim templateGUIDs As IEnumerable(Of String) = GetReportGUIDs()
                ' When no GUID is collected, total is 0 and the loop never runs, so the division
                ' below never sees 0.
                Dim total As Integer = templateGUIDs.Count
                Dim idx As Integer = 0

                For Each templateGUID As String In templateGUIDs
                    idx += 1
                    ' For example, template 3 of 4 shows 75 and the text 3/4. Math.Min caps the
                    ' value at 100.
                    Portal.Application.StatusProgressPercent = Math.Min(idx / total * 100, 100)
                    Portal.Application.StatusProgressText = $"{idx}/{total}"


                    Dim origTemplateID As Long = Portal.GetItemIDbyGUID(templateGUID)
                    ' GetReporID returns the same ID for a template already customized for this
                    ' company, or otherwise the ID of a new copy. It opens items without its own
                    ' Catch, so an exception there ends the whole loop through the Catch below,
                    ' and templates handled earlier keep their changes.
                    Dim templateID As Long = GetReporID(origTemplateID)

                    If templateID <> 0 Then


                        'Generate the report template settings specific for a companysite
                        Dim origTemplateReadOnlyGUID As String = Portal.TryGetItemGUIDbyID(templateID)
                        ' The layout is edited only between CheckOut and CheckIn of the same GUID,
                        ' with the layout saved before CheckIn.
                        ReportManager.CheckOut(Me, origTemplateReadOnlyGUID)
                        Using RE As New ReportEngine(Me, templateID, False, False)
                            Dim R As ReportBase = RE.CreateReport()
                            ProcessReport(R)
                            R.SaveReportLayout()
                            ReportManager.CheckIn(Me, origTemplateReadOnlyGUID)
                        End Using


                        'When changing the template settings create a copy of the report and its layout
                        If origTemplateID <> templateID Then
                            ReplaceLinksToReportTemplate(origTemplateID, templateID)
                        End If


                    End If

                Next

            Catch ex As Exception
                ' Any failure is logged and shown. The Finally always hides the progress bar and
                ' ends the hourglass.
                Portal.Trace.Log(ex, Me)
                MsgBox(ex.Message, "Prime")
            Finally
                Portal.Application.StatusProgressVisible = False
                Portal.Application.EndHourglass()
            End Try

        End Sub

        ''' <remarks>
        ''' Generate the report 
        ''' </remarks>
        Private Sub ShowPreview()

            ' The preview always uses this fixed template, not the grid selections, and never
            ' saves its layout.
            Dim RE As New ReportEngine(Me, Portal.GetItemIDbyGUID(TemplateGUID), False, False)

            Try

                Dim R As ReportBase = RE.CreateReport()

                ' addAddress is True here, so the preview shows a placeholder AccountAddress text
                ' box even when the template has none.
                ProcessReport(R, True)

                R.RunEmpty()
                RE.SetActiveReportReportBinder(R)
                RE.SetDocument(R.Document)
                Dim Viewer As Viewer = CreateItem("0405602f-7cea-4e69-a81d-b998c817707e", False)
                Viewer.ReportEngine = RE

                Viewer.Show()
                ' The open viewer now holds the engine and releases its document when it closes
                ' (Viewer.OnDispose), so only a failed preview disposes it below.
                RE = Nothing

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
                MsgBox(ex.Message, "Prime")
            Finally
                If RE IsNot Nothing Then
                    RE.Dispose()
                End If
            End Try
        End Sub

        Private Sub ProcessReport(ByVal report As ReportBase, Optional addAddress As Boolean = False)

            Dim logo As ReportBase.ARControls.ARControl = Nothing, lblAddress As ReportBase.ARControls.ARControl

            ' LogoExists is True when no path was given. In that case an existing CompanyLogo is
            ' removed. When a path was given but no control exists, a picture control named
            ' CompanyLogo is added.
            Dim LogoExists As Boolean = String.IsNullOrEmpty(m_LogoFilePath)
            logo = report.FindControlInSection(ReportBase.ARSections.ARSection.SectionType.ReportHeader, "CompanyLogo")

            If LogoExists AndAlso logo IsNot Nothing Then
                report.RemoveControlFromSection(logo, ReportBase.ARSections.ARSection.SectionType.ReportHeader)
                logo = Nothing
            ElseIf Not LogoExists AndAlso logo Is Nothing Then
                logo = report.AddControlToSection(Designer.Designer.ReportType.Picture, ReportBase.ARSections.ARSection.SectionType.ReportHeader)
                logo.Name = "CompanyLogo"
            End If

            'Process the Logo
            If logo IsNot Nothing Then

                Dim pic As GrapeCity.ActiveReports.SectionReportModel.Picture = CType(logo.InnerControl, GrapeCity.ActiveReports.SectionReportModel.Picture)

                'Set the main properties, asign the picture and move it to the indicated place
                If Not String.IsNullOrEmpty(m_LogoFilePath) Then
                    pic.Image = Drawing.Image.FromFile(m_LogoFilePath)
                End If

                ' A stored 25 is 2.5 cm, converted to inches. The paper margin is then subtracted,
                ' because the control's position is relative to the margin while the entered
                ' offset is measured from the paper edge.
                logo.Left = report.CmToInch(m_LogoLeft / 10) - report.PaperLeftMargin
                logo.Top = report.CmToInch(m_LogoTop / 10) - report.PaperTopMargin
                ' The size in inches is pixels divided by DPI: 300 px at 150 dpi gives 2 inches.
                ' It is then capped at the paper width and height.
                logo.Width = pic.Image.Width / pic.Image.HorizontalResolution
                logo.Height = pic.Image.Height / pic.Image.VerticalResolution

                If logo.Width > report.PaperWidth Then
                    logo.Width = report.PaperWidth
                End If

                If logo.Height > report.PaperHeight Then
                    logo.Height = report.PaperHeight
                End If

            End If

            'Find the account address on the report
            lblAddress = report.FindControlInSection(ReportBase.ARSections.ARSection.SectionType.ReportHeader, "AccountAddress")
            ' When applying (addAddress False), templates without an AccountAddress control get
            ' none, so only existing address controls are moved.
            If lblAddress Is Nothing Then
                If addAddress Then
                    lblAddress = report.AddControlToSection(Designer.Designer.ReportType.TextBox, ReportBase.ARSections.ARSection.SectionType.ReportHeader)
                    lblAddress.Name = "AccountAddress"
                    CType(lblAddress.InnerControl, GrapeCity.ActiveReports.SectionReportModel.TextBox).Text = "AccountAddress"
                End If
            End If

            'Set the main properties and move the address on the report
            If lblAddress IsNot Nothing Then
                ' The same conversion as the logo: cm/10 to inches, minus the paper margin.
                lblAddress.Left = report.CmToInch(m_AddressLeft / 10) - report.PaperLeftMargin
                lblAddress.Top = report.CmToInch(m_AddressTop / 10) - report.PaperTopMargin
            End If

        End Sub

        ''' <remarks>
        ''' Copy the report and add the companysite to the report informations
        ''' </remarks>
        Private Function GetReporID(reportID As Long) As Long
            Dim newReportID As Long = 0

            Dim TemplateItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
            Try
                TemplateItem = OpenItem(reportID, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)

                'Return self if this template has already been customized for this company
                'Note: reports customizations are hard coded in reports themselves.
                Dim captionCaption01 As String = CType(TemplateItem.Properties("Caption_Caption" + Portal.User.CurrentLanguage).Value, String)

                If captionCaption01.EndsWith("_" & m_CompanyName) Then
                    Return reportID
                End If

                Dim cp As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
                Try
                    cp = TemplateItem.CreateItemCopy
                    ' The copy is saved unlocked and assigned to a fixed business solution GUID.
                    cp.Properties("Report_Lock_User_ID").Value = Nothing
                    cp.Properties("Report_BusinessSolution_GUID").Value = "bb6a8a90-5d25-401f-98dc-68c6ee5fafa5"

                    ' All ten captions, Caption_Caption01 to 10, get the suffix. For company X,
                    ' "Invoice" becomes "Invoice_X", and a Nothing caption becomes "_X" because VB
                    ' treats Nothing as empty when concatenating strings.
                    For idx As Integer = 1 To 10
                        Dim captionNm As String = String.Format("Caption_Caption{0:00}", idx)
                        Dim currentVal As String = CType(cp.Properties(captionNm).Value, String)
                        cp.Properties(captionNm).Value = currentVal + "_" + m_CompanyName
                    Next

                    cp.SaveAndClose()

                    ' The ID is read after saving, so it is the new item's ID.
                    newReportID = cp.ID
                Finally
                    If cp IsNot Nothing AndAlso Not cp.IsClosed Then
                        cp.Close()
                    End If
                End Try
            Finally
                ' The template item is closed on every path, including the early Return above.
                If TemplateItem IsNot Nothing Then
                    TemplateItem.Close()
                End If
            End Try

            Return newReportID
        End Function

        Private Sub BrowseLogo()

            Dim FilterString As String = "Image Files|*.gif;*.jpg;*.jpeg;*.png;*.emf;*.bmp;*.ico;*.wmf"


            Dim FilePath As String = BW2Browser.Tools.FileDialog.OpenFile("", FilterString)

            ' An empty result leaves the current logo path unchanged.
            If Not FilePath = "" Then
                Properties("Runtime_Logo_Path").Value = FilePath
            End If

        End Sub

        ''' <remarks>
        ''' Update all reports that use old report _report (that has less used company) so to re-route them to the new report
        ''' </remarks>
        Private Sub ReplaceLinksToReportTemplate(oldReportID As Long, newReportID As Long)
            Using dbtr As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript
                ' One transaction, committed when the script executes, so the select and both
                ' updates apply together.
                dbtr.AddBeginTransaction()
                dbtr.AddCommitAllTransactionsOnExecute()

                ' The select is queued before the updates so that it captures the reports that
                ' still point to the old ID. After the updates, that WHERE would match nothing.
                dbtr.AddSelect("updatedreports",
                    "SELECT Report_ID, Report_BOID " +
                    "FROM terpReports " +
                    "WHERE Report_Template_Report_ID = " & oldReportID & " OR Report_Template_Report_PDF_ID = " & oldReportID)

                ' The standard and PDF template links are updated separately, since a report can
                ' point to the old template through either column.
                dbtr.AddSQL("UPDATE terpReports SET Report_Template_Report_ID = @1 WHERE Report_Template_Report_ID = @2", newReportID, oldReportID)
                dbtr.AddSQL("UPDATE terpReports SET Report_Template_Report_PDF_ID = @1 WHERE Report_Template_Report_PDF_ID = @2", newReportID, oldReportID)

                ' The ForEach placeholders refer to each row of the updatedreports result set, so
                ' mutations and an update event are added for every redirected report.
                dbtr.AddWriteMutationsForEach("[{ForEach.ResultSet.updatedreports.Report_ID}]", Portal.GetItemIDbyGUID("c056d7b0-5fdc-4404-a16e-4de358242596"))
                Portal.PostServerEvent(dbtr, BW2Global.ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.updatedreports.Report_ID}]", "[{ForEachOther.updatedreports.Report_BOID}]", Portal.User.ID, Long.MaxValue, "", "")

                dbtr.Execute()
            End Using

        End Sub


#End Region


    End Class

End Namespace
