' Builds catalog exports on top of the print engine: a Word export that writes one merged document
' per chapter (or for the current item) in each selected language and fills table-of-contents
' placeholders, and a CD export that writes HTML files per catalog element plus optional
' default-settings and tree-view text files. Both OnPrintCatalog overrides run the same sequence:
' split the selected languages, let SetPrintInfo fill the per-chapter print info and return the
' progress total, then for each language call Reset, SetCurrentPrintLanguage, redirect
' PrintFilesPath into a language subfolder, add environment constants and call
' OnBeforePrintLanguage before printing elements. The CD export gathers tree entries in
' OnAfterPrintCatalogElement while printing and writes them to a file once per language.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word
Imports OblaTec.BusinessSuite.Catalogs.Export.Dialog
Imports System.IO
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.General

Namespace Catalogs.Export

    ''' <summary>
    ''' Concrete web export that only passes the engine to WebExport.
    ''' </summary>
    Public Class StandardWebExport
        Inherits WebExport

        Public Sub New(ByVal Engine As ExportEngine)
            MyBase.New(Engine)
        End Sub
    End Class

    ''' <summary>
    ''' Concrete CD export that only passes the engine to CDExport.
    ''' </summary>
    Public Class StandardCDExport
        Inherits CDExport

        Public Sub New(ByVal Engine As ExportEngine)
            MyBase.New(Engine)
        End Sub
    End Class

    Public Class PrintExport
        Inherits PrintEngine

        ''' <summary>
        ''' Kept so the override code can reach progress, language captions and the current business
        ''' item.
        ''' </summary>
        Private m_Engine As ExportEngine = Nothing

        Public Sub New(ByVal Engine As ExportEngine)
            MyBase.New(Engine)
            m_Engine = Engine
        End Sub

        ''' <summary>
        ''' Word output. With range All every chapter becomes its own document; with the
        ''' current-item ranges only PrintInfo(0) is printed into one file named after the item's
        ''' position.
        ''' </summary>
        Protected Overrides Sub OnPrintCatalog(ByVal Range As DialogBase.Range)
            ' PrintLanguages is comma-separated, so "de,en" gives two entries and one print pass
            ' per entry.
            Dim Languages() As String = Split(PrintLanguages, ",")
            Dim Chapters As Table = Nothing
            If Range = DialogBase.Range.All Then
                Chapters = GetCatalogChapters()
                ' With no chapters there is nothing to print, so the method leaves before the
                ' progress bar is reset.
                If Chapters.RowCount <= 0 Then Exit Sub
            End If

            Dim PrintInfo As New ArrayList()
            Dim ForcePrintPage As Boolean = False
            ' The language count is passed with the range and chapters; the return value is the
            ' maximum handed to ResetProgress.
            Dim MaxProgress As Integer = SetPrintInfo(Range, PrintInfo, Chapters, ForcePrintPage, Languages.GetUpperBound(0) + 1)

            m_Engine.ResetProgress(MaxProgress)

            ' Saved once so each language folder is built from the original path rather than
            ' nested inside the previous language's folder.
            Dim OriginalFilesPath As String = PrintFilesPath

            For LanguageIndex As Integer = 0 To Languages.GetUpperBound(0)

                ' Reset runs before the language switch so state from the previous pass does not
                ' carry over.
                Reset()
                SetCurrentPrintLanguage(Languages(LanguageIndex))

                ' The folder name uses the language caption; the CD export uses the language code
                ' instead.
                PrintFilesPath = GetPath(OriginalFilesPath, m_Engine.GetLanguageCaption(CurrentLanguage))

                OnAddEnvironmentConstants()
                OnBeforePrintLanguage(PrintInfo)

                Select Case Range
                    Case DialogBase.Range.OnlyCurrent, DialogBase.Range.FromCurrent
                        ' Looks up the current item's structure row; its page and parent path form
                        ' the output file name.
                        Dim RowIndex As Integer = GetCatalogStructureRowIndex(m_Engine.BusinessItem.ID)
                        Dim PageNo As String = CatalogStructure.GetValue(RowIndex, "CatalogStructure_Page")
                        ' Joins the parent-path text from GetParentPath with the page number,
                        ' separated by a space.
                        Dim FileNoPath As String = OblaTec.BusinessSuite.Common.HierarchicalFunctions.GetParentPath(m_Engine.BusinessItem.Portal, CatalogStructure.GetValue(RowIndex, "CatalogStructure_ParentPath"), " ", 2) & " " & PageNo
                        Dim FileName As String = ""
                        FileName = GetFileName(FileNoPath, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(m_Engine.BusinessItem.ID), CatalogStructure.GetValue(RowIndex, "CatalogStructure_Item_ID"), "", True)
                        ' Only the first print info set is used here, since these ranges print a
                        ' single section; ForcePrintPage is forwarded as SetPrintInfo left it.
                        OnPrintCatalogSection(PrintInfo(0), FileName, ForcePrintPage)
                    Case DialogBase.Range.All
                        ' PrintInfo(Index) must line up with the chapter at the same row, so the
                        ' order SetPrintInfo fills the list in matters.
                        For Index As Integer = 0 To Chapters.RowCount - 1
                            Dim ChapterID As Int64 = Chapters.GetValue(Index, "CatalogStructure_ID")
                            Dim ChapterNo As String = ""
                            ' Each chapter file is named from the localized "Chapter" caption, the
                            ' chapter's GUID and item ID, in the "Short" form.
                            ChapterNo = GetFileName(m_Engine.BusinessItem.GetCaptionByKey("Chapter"), m_Engine.BusinessItem.Portal.GetItemGUIDbyID(ChapterID), Chapters.GetValue(Index, "CatalogStructure_Item_ID"), "Short", False)
                            ' Chapters never force a page and suppress the append-files progress.
                            OnPrintCatalogSection(PrintInfo(Index), ChapterNo, False, False)
                        Next
                End Select

            Next

        End Sub

        ''' <summary>
        ''' Prints every element of the section as Doc, then AppendFiles merges them into FileName;
        ''' the elements must be printed first so their files exist to append.
        ''' </summary>
        Protected Overridable Sub OnPrintCatalogSection(ByVal PrintInfo() As PrintEngine.PrintInfo, ByVal FileName As String, ByVal ForcePrintPage As Boolean, Optional ByVal ShowAppendFilesProgress As Boolean = True)
            For Index As Integer = 0 To PrintInfo.GetUpperBound(0)
                PrintCatalogElement(PrintInfo(Index), ForcePrintPage, OutputFormat.Doc)
            Next
            AppendFiles(FileName, OutputFormat.Doc, ShowAppendFilesProgress, False, False)
        End Sub

        ''' <summary>
        ''' ReplaceItems maps item IDs to placeholder prefixes. For items whose business-object GUID
        ''' equals the fixed value, every range holding StartTag + Prefix + "Coded.TableOfContents"
        ''' + EndTag is emptied and a generated table of contents is written in its place.
        ''' </summary>
        Protected Overrides Sub OnBeforeReplaceItems(ByVal WD As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document, ByVal ReplaceItems As System.Collections.Hashtable, ByVal AdditionalFields As System.Collections.Hashtable)
            MyBase.OnBeforeReplaceItems(WD, ReplaceItems, AdditionalFields)

            If ReplaceItems Is Nothing Then Exit Sub
            Dim RE As IEnumerator = ReplaceItems.Keys.GetEnumerator
            While RE.MoveNext()
                ' Hashtable keys come back as Object and are converted to Int64 here.
                Dim ID As Int64 = RE.Current
                Dim Prefix As String = ReplaceItems.Item(RE.Current)

                If m_Engine.BusinessItem.Portal.GetItemBOGUID(ID) = "b1bc2324-b6fc-4441-a733-a675857d2b3f" Then
                    Dim Ranges As Range() = Range.FindRanges(WD, Application.StartTag & Prefix & "Coded.TableOfContents" & Application.EndTag)
                    For Each r As Range In Ranges
                        ' The tag text is cleared first so the contents are written where the
                        ' placeholder stood.
                        r.Text = ""
                        PrintTableOfContents(WD, r, ID, Prefix)
                    Next
                End If

            End While

        End Sub

        ''' <summary>
        ''' Sets the progress text, gives the range 3-point spacing and Arial 10, then writes one
        ''' header block per direct child of ID; an empty child array has upper bound -1, so the
        ''' loop does not run.
        ''' </summary>
        Private Sub PrintTableOfContents(ByVal WD As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document, ByVal r As Range, ByVal ID As Long, ByVal Prefix As String)

            m_Engine.Progress.Line3 = m_Engine.BusinessItem.GetCaptionByKey("PrintTableOfContents")

            r.ParagraphFormat.SpaceBefore = 3
            r.ParagraphFormat.SpaceAfter = 3
            r.Font.Name = "Arial"
            r.Font.Size = 10

            Dim IDs As Int64() = GetChildrenIDs(ID)
            For Index As Integer = 0 To IDs.GetUpperBound(0)
                PrintHeader1(WD, r, IDs(Index), Prefix)
            Next

        End Sub

        ''' <summary>
        ''' Writes one chapter block: a shaded one-cell table holding the caption in bold, then
        ''' tab-aligned entry lines for the chapter's children, then a line break.
        ''' </summary>
        Private Sub PrintHeader1(ByVal WD As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document, ByVal r As Range, ByVal ID As Int64, ByVal Prefix As String)
            Dim RowIndex As Integer = GetCatalogStructureRowIndex(ID)

            ' Any inherited tab stops are cleared so only the single left stop applies before the
            ' table is inserted.
            r.TabStops.ClearAll()
            r.TabStops.Add(14.92, Range.sParagraphFormat.sTabStops.TabStopAlignment.Left, Range.sParagraphFormat.sTabStops.TabLeader.Spaces)
            Dim t As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document.WTables.Table = WD.Tables.AddToMainDocument(r, 1, 1)

            r = t.GetCell(1, 1)
            ' RGB(211, 211, 211) gives 211 + 211*256 + 211*65536 = 13882323, written as text into
            ' the ShadingColor attribute.
            Dim SC As String = RGB(211, 211, 211)
            ' The cell gets a table tag carrying the prefix, a borderless style and the shading
            ' color.
            r.Text = Application.StartTag & Prefix & "Table:" & " Style=""NoBorder"" ShadingColor=""" & SC & """" & Application.EndTag
            r.Text = CatalogStructure.GetValue(RowIndex, "CECaption" & m_CurrentLanguageCode)
            ' The table is selected and the selection's range taken so bold applies to the whole
            ' table content.
            WD.Tables.SelectTable(t)
            r = WD.Application.InnerApplication.Selection.Range
            r.Font.Bold = True

            ' Moves the range past the table so the entry lines follow below it.
            r.ToNextLine()

            r.TabStops.ClearAll()
            ' Entry layout: a left stop at 1 indents the caption, a right stop at 16 draws a dash
            ' leader, and a right stop at 17 right-aligns the page number.
            r.TabStops.Add(1, Range.sParagraphFormat.sTabStops.TabStopAlignment.Left, Range.sParagraphFormat.sTabStops.TabLeader.Spaces)
            r.TabStops.Add(16, Range.sParagraphFormat.sTabStops.TabStopAlignment.Right, Range.sParagraphFormat.sTabStops.TabLeader.Dashes)
            r.TabStops.Add(17, Range.sParagraphFormat.sTabStops.TabStopAlignment.Right, Range.sParagraphFormat.sTabStops.TabLeader.Spaces)

            PrintHeader2(WD, r, ID)
            r.Text = vbCrLf
        End Sub

        ''' <summary>
        ''' Lists each direct child of ElementID once, using the internal page number when
        ''' UseInternalNumbers is set and the stored page column otherwise.
        ''' </summary>
        Private Sub PrintHeader2(ByVal WD As OblaTec.BW2Browser.Tools.OfficeIntegration.Word.Document, ByVal r As Range, ByVal ElementID As Int64)
            Dim IDs As Int64() = GetChildrenIDs(ElementID)

            For Index As Integer = 0 To IDs.GetUpperBound(0)
                Dim ID As Int64 = IDs(Index)
                Dim RowIndex As Integer = GetCatalogStructureRowIndex(ID)
                Dim PageNumber As String = InternalPageNumber
                If Not UseInternalNumbers Then PageNumber = CatalogStructure.GetValue(RowIndex, "CatalogStructure_Page")
                Dim Caption As String = CatalogStructure.GetValue(RowIndex, "ItemCaption" & m_CurrentLanguageCode)

                ' With the stops set in PrintHeader1, the first tab reaches the caption indent,
                ' the second runs a dashed leader to 16, and the third places the page number at
                ' 17, e.g. "Drills ------ 12".
                r.Text = vbTab & Caption & vbTab & vbTab & PageNumber & vbCr
            Next

        End Sub
    End Class

    Public Class CDExport
        Inherits PrintEngine

        Private m_Engine As ExportEngine = Nothing

        ''' <summary>
        ''' Tree entries for the current language, filled in OnAfterPrintCatalogElement and emptied
        ''' by ExportTreeView.
        ''' </summary>
        Private m_TreeView As New ArrayList
        Private m_AdditionalPicturesFolderName As String = "Pictures"
        ''' <summary>
        ''' Extensions passed with the folder name to DownloadAdditionalFiles when extra pictures
        ''' are requested.
        ''' </summary>
        Private m_AdditionalPicturesExtensions() As String = {".gif", ".jpg"}

        ''' <summary>
        ''' Export choices, set from the wizard dialog or, in multi-action runs, from the caller's
        ''' custom data.
        ''' </summary>
        Public CDExportStructure As Boolean = False
        Public CDExportDefaultSettings As Boolean = False
        Public CDExportData As Boolean = False
        Public CDExportAdditionalPictures As Boolean = False

        Public Sub New(ByVal Engine As ExportEngine)
            MyBase.New(Engine)
            m_Engine = Engine
        End Sub

        ''' <summary>
        ''' The dialog is cast to CDDialog, so any other dialog type fails here. In multi-action
        ''' runs the call that has a dialog stores the four choices in ActionCallerInfo.CustomData,
        ''' and later calls without a dialog read them back, so every item uses the same settings.
        ''' </summary>
        Protected Overrides Sub OnExportWizard(ByVal Dialog As OblaTec.BusinessSuite.Catalogs.Export.Dialog.DialogBase, ByVal IsMultiAction As Boolean)
            MyBase.OnExportWizard(Dialog, IsMultiAction)

            If Dialog IsNot Nothing Then
                CDExportStructure = CType(Dialog, OblaTec.BusinessSuite.Catalogs.Export.Dialog.CDDialog).ExportStructure
                CDExportDefaultSettings = CType(Dialog, OblaTec.BusinessSuite.Catalogs.Export.Dialog.CDDialog).ExportDefaultSettings
                CDExportData = CType(Dialog, OblaTec.BusinessSuite.Catalogs.Export.Dialog.CDDialog).ExportData
                CDExportAdditionalPictures = CType(Dialog, OblaTec.BusinessSuite.Catalogs.Export.Dialog.CDDialog).ExportAdditionalPictures
            End If

            If IsMultiAction Then
                If Dialog Is Nothing Then
                    CDExportStructure = m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportStructure")
                    CDExportDefaultSettings = m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportDefaultSettings")
                    CDExportData = m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportData")
                    CDExportAdditionalPictures = m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportAdditionalPictures")

                Else
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportStructure") = CDExportStructure
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportDefaultSettings") = CDExportDefaultSettings
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportData") = CDExportData
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportAdditionalPictures") = CDExportAdditionalPictures

                End If
            End If

        End Sub

        Protected Overrides Sub OnPrintCatalog(ByVal Range As DialogBase.Range)
            Dim Languages() As String = Split(PrintLanguages, ",")
            Dim LanguagesCount As Integer = Languages.GetUpperBound(0) + 1
            Dim Chapters As Table = Nothing
            ' Stays 1 for the current-item ranges, so the inner loop then reads only PrintInfo(0).
            Dim ChapterCount As Integer = 1

            If Range = DialogBase.Range.All Then
                Chapters = GetCatalogChapters()
                ChapterCount = Chapters.RowCount
                If ChapterCount <= 0 Then Exit Sub
            End If

            Dim PrintInfo As New ArrayList()
            Dim ForcePrintPage As Boolean = False
            Dim MaxProgress As Integer = 0

            ' Print info is only needed when data or structure is exported.
            If CDExportData OrElse CDExportStructure Then
                MaxProgress = SetPrintInfo(Range, PrintInfo, Chapters, ForcePrintPage, LanguagesCount)
            End If

            ' Example: SetPrintInfo returns 40, two languages, default settings and structure both
            ' on gives 40 + 1 + 2 = 43.
            If CDExportDefaultSettings Then MaxProgress += 1
            If CDExportStructure Then MaxProgress += LanguagesCount

            m_Engine.ResetProgress(MaxProgress)

            ' Written once, before PrintFilesPath is redirected, so the settings file lands in the
            ' root export folder.
            If CDExportDefaultSettings Then
                ExportDefaultSettings()
            End If

            If CDExportData OrElse CDExportStructure Then
                Dim OriginalFilesPath As String = PrintFilesPath

                ' Pictures are downloaded once into the original path, shared by all languages.
                If CDExportAdditionalPictures Then DownloadAdditionalFiles(OriginalFilesPath, m_AdditionalPicturesFolderName, m_AdditionalPicturesExtensions)

                For LanguageIndex As Integer = 0 To Languages.GetUpperBound(0)
                    Reset()
                    SetCurrentPrintLanguage(Languages(LanguageIndex))
                    ' The language folder uses the language code.
                    PrintFilesPath = GetPath(OriginalFilesPath, m_CurrentLanguageCode)
                    OnAddEnvironmentConstants()
                    OnBeforePrintLanguage(PrintInfo)
                    For CatalogIndex As Integer = 0 To ChapterCount - 1
                        Dim Elements As PrintEngine.PrintInfo() = PrintInfo(CatalogIndex)

                        For Each pi As PrintEngine.PrintInfo In Elements
                            ' HTML elements always force a page.
                            PrintCatalogElement(pi, True, OutputFormat.HTML)
                        Next
                    Next
                    ' Written per language after all elements, since m_TreeView is only complete
                    ' once printing of that language finishes.
                    If CDExportStructure Then
                        ExportTreeView()
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Hook for subclasses to write further lines after the "Language=" line.
        ''' </summary>
        Protected Overridable Sub OnExportDefaultSettings(ByVal SW As StreamWriter)
        End Sub

        ''' <summary>
        ''' FileMode.Create overwrites an existing file; the language comes from the portal user's
        ''' current language, not the print language. Cancellation is checked only after the file is
        ''' closed.
        ''' </summary>
        Private Sub ExportDefaultSettings()
            Dim FilePath As String = PrintFilesPath & "\DefaultSettings.txt"
            m_Engine.IncreaseProgress("ExportDefaultSettings", FilePath)

            Using FST As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Using SW As New StreamWriter(FST, System.Text.Encoding.Default)
                    Dim Language As String = m_Engine.BusinessItem.Portal.User.CurrentLanguage
                    SW.WriteLine("Language=" & Language)
                    OnExportDefaultSettings(SW)
                End Using
            End Using

            If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
        End Sub

        ''' <summary>
        ''' Each captioned entry becomes one line:
        ''' Index///ParentIndex///Caption///FilePath///ProductsInfo///GeneralInfo///ID. Index counts
        ''' from 1 over written lines only; a parent not found among earlier groupings yields "0",
        ''' so parents must precede their children in m_TreeView.
        ''' </summary>
        Private Sub ExportTreeView()
            Dim FilePath As String = PrintFilesPath & "\BW2CatalogTreeView.txt"
            Dim Separator As String = "///"
            m_Engine.IncreaseProgress("ExportTreeView", FilePath)

            Using FST As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Dim ParentIDs As New Hashtable()
                Dim Index As Integer = 1
                Using SW As New StreamWriter(FST, System.Text.Encoding.Default)
                    For Count As Integer = 0 To m_TreeView.Count - 1
                        Dim TreeElement As PrintEngine.TreeElement = CType(m_TreeView(Count), PrintEngine.TreeElement)
                        If TreeElement.Caption <> "" Then
                            ' Example: grouping ID 500 written as index 1 is registered here, so a
                            ' product with ParentID 500 is written as "2///1///...".
                            Dim ParentIndex As String = ParentIDs.Item(TreeElement.ParentID)
                            If ParentIndex = "" Then ParentIndex = "0"
                            If TreeElement.Type = CatalogElement.Type.Grouping Then
                                ' Hashtable.Add rejects a duplicate key, so each grouping ID may
                                ' occur once per pass.
                                ParentIDs.Add(TreeElement.ID, Index)
                                SW.WriteLine(Index & Separator & ParentIndex & Separator & TreeElement.Caption & Separator & TreeElement.FilePath & Separator & TreeElement.ProductsInfo & Separator & TreeElement.GeneralInfo & Separator & TreeElement.ID)
                            Else
                                SW.WriteLine(Index & Separator & ParentIndex & Separator & TreeElement.Caption & Separator & TreeElement.FilePath & Separator & TreeElement.ProductsInfo & Separator & TreeElement.GeneralInfo & Separator & TreeElement.ID)
                            End If
                            Index += 1
                        End If
                        ' On cancel the loop stops, the partly written file is still closed and
                        ' the list cleared before the exception is raised.
                        If m_Engine.Progress.Cancelled Then Exit For
                    Next
                End Using
            End Using

            ' Cleared so the next language starts with an empty tree.
            m_TreeView.Clear()
            If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
        End Sub

        ''' <summary>
        ''' Hook for subclasses to adjust an entry before it is stored.
        ''' </summary>
        Protected Overridable Function OnAddTreeElement(ByVal TreeElement As PrintEngine.TreeElement) As PrintEngine.TreeElement
            Return TreeElement
        End Function

        ''' <summary>
        ''' Builds a tree entry from the element's structure row, with FilePath as FileName plus the
        ''' HTML extension. Groupings are prefixed with their dimension code: "A" and "Tools" give
        ''' "A - Tools", "12" gives "12 Tools", no code gives "Tools". Types not listed keep an
        ''' empty caption and are skipped by ExportTreeView.
        ''' </summary>
        Private Function AddTreeElement(ByVal FileName As String, ByVal Info As PrintEngine.PrintInfo, ByVal RowIndex As Integer, ByVal Type As CatalogElement.Type) As PrintEngine.TreeElement
            Dim TreeElement As PrintEngine.TreeElement
            TreeElement.ID = Info.ID
            TreeElement.ParentID = CatalogStructure.GetValue(RowIndex, "CatalogStructure_Parent_CatalogStructure_ID")
            TreeElement.RowIndex = RowIndex
            TreeElement.Type = Type

            If FileName <> "" Then
                TreeElement.FilePath = FileName & GetFileExtension(OutputFormat.HTML)
            End If

            Select Case TreeElement.Type
                Case CatalogElement.Type.Grouping
                    Dim Caption As String = CatalogStructure.GetValue(RowIndex, "Dimension_Code")
                    If Caption <> "" Then
                        If Not IsNumeric(Caption) Then Caption = Caption & " -"
                        TreeElement.Caption = Caption & " " & CStr(CatalogStructure.GetValue(RowIndex, "CECaption" & m_CurrentLanguageCode))
                    Else
                        TreeElement.Caption = CatalogStructure.GetValue(RowIndex, "CECaption" & m_CurrentLanguageCode)
                    End If

                Case CatalogElement.Type.Product, CatalogElement.Type.ProductVariant, CatalogElement.Type.ProductFamily
                    TreeElement.Caption = CatalogStructure.GetValue(RowIndex, "ItemCaption" & m_CurrentLanguageCode)
                Case CatalogElement.Type.Custom
                    TreeElement.Caption = CatalogStructure.GetValue(RowIndex, "ItemCaption" & m_CurrentLanguageCode)
            End Select

            TreeElement = OnAddTreeElement(TreeElement)

            Return TreeElement
        End Function

        ''' <summary>
        ''' Prints only when the base allows it, data export is on and the element is not an empty
        ''' page; when the base refuses, the function ends without a Return and yields False.
        ''' </summary>
        Protected Overrides Function DoPrint(ByVal ElementID As Int64, ByVal Type As CatalogElement.Type) As Boolean
            If MyBase.DoPrint(ElementID, Type) Then Return CDExportData AndAlso Type <> CatalogElement.Type.EmptyPage
        End Function

        ''' <summary>
        ''' An element with a template has data when its template copy file exists; a grouping
        ''' without a template depends on IsDocument2Print; anything else has none.
        ''' </summary>
        Protected Overridable Function HasDataToExport(ByVal Type As CatalogElement.Type, ByVal ElementID As Int64, ByVal DocumentExtension As PrintEngine.OutputFormat) As Boolean
            Dim TemplateID As Int64 = GetCatalogStructureTemplateID(ElementID)
            If TemplateID <> 0 Then
                Return System.IO.File.Exists(GetTemplateCopy(TemplateID))
            ElseIf Type = CatalogElement.Type.Grouping Then
                Return IsDocument2Print(ElementID, DocumentExtension)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Appends each printed element into its HTML file without showing append progress.
        ''' </summary>
        Protected Overrides Sub OnCatalogElementPrinted(ByVal Info As PrintEngine.PrintInfo, ByVal FileName As String)
            MyBase.OnCatalogElementPrinted(Info, FileName)
            AppendFiles(FileName, OutputFormat.HTML, False, False, False)
        End Sub

        ''' <summary>
        ''' When structure is exported, an element enters the tree only if it has content: with data
        ''' export its HTML file must exist, otherwise HasDataToExport decides. Elements without
        ''' content get an empty file name and are left out.
        ''' </summary>
        Protected Overrides Sub OnAfterPrintCatalogElement(ByVal Info As PrintEngine.PrintInfo, ByVal FileName As String)
            MyBase.OnAfterPrintCatalogElement(Info, FileName)
            If CDExportStructure Then
                Dim RowIndex As Integer = GetCatalogStructureRowIndex(Info.ID)
                Dim Type As CatalogElement.Type = GetCatalogStructureType(RowIndex)

                If CDExportData Then
                    If Not System.IO.File.Exists(PrintFilesPath & "\" & FileName & GetFileExtension(OutputFormat.HTML)) Then FileName = ""
                Else
                    If Not HasDataToExport(Type, Info.ID, OutputFormat.HTML) Then FileName = ""
                End If

                If FileName <> "" Then m_TreeView.Add(AddTreeElement(FileName, Info, RowIndex, Type))
            End If
        End Sub
    End Class

End Namespace
