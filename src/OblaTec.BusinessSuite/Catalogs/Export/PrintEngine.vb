' Exports a catalog to Word documents. PrintCatalog either shows the export wizard or restores a
' multi-action's saved answers, loads the catalog structure table, opens local copies of the page
' and dimension templates, starts Word and then hands control to the subclass's OnPrintCatalog.
' Subclasses collect elements through SetPrintInfo and GetPrintInfo and print each one with
' PrintCatalogElement, which fills templates through PrintTemplate and records every output file
' with AddToFileInfo. AppendFiles then merges the recorded files, in order, into one document,
' inserting page, section and column breaks between them. The page counters are shared by
' RememberPage and AddToFileInfo, and Reset clears them together with the recorded file list.
' Dispose closes Word, deletes the template copies and removes the temporary picture folder.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Catalogs.Export.Dialog
Imports OblaTec.BusinessSuite.Common
Imports OblaTec.BusinessSuite.Documents
Imports System.IO

Namespace Catalogs.Export

	''' <summary>
	''' Subclasses must implement OnPrintCatalog and may override the many Overridable hooks to add
	''' placeholder items or skip elements. One instance holds the Word application, the template
	''' copies and the page state for a single PrintCatalog run, and Dispose releases them.
	''' </summary>
	Public MustInherit Class PrintEngine
		Implements IDisposable

		''' <summary>
		''' Provides the catalog ID, business item, progress window, dialogs and language mapping.
		''' Dispose sets it to Nothing, so no member that uses it may run after Dispose.
		''' </summary>
		Private m_Engine As ExportEngine = Nothing
		'Catalog Tree data table
		Private m_tbStructure As Table = Nothing
		'kann nur eingeschaltet werden, 
		'wenn kein einziger CatalogStructure Seitenelement
		Private m_UseInternalNumbers As Boolean = False
		''' <summary>
		''' Last page value seen by RememberPage when page numbers come from the structure rows; the
		''' comparison ignores case.
		''' </summary>
		Private m_OldPage As String = ""
		''' <summary>
		''' Placeholder page given to elements whose structure page is empty. It starts at -1 and
		''' counts down, but only after a content file or an empty page, so a page file shares its
		''' number with the content that follows. For example, element X gets -1 for its page file
		''' and -1 for its product file, after which the counter drops to -2.
		''' </summary>
		Private m_PageDummyNumber As Integer = -1
		''' <summary>
		''' Running page number used when m_UseInternalNumbers is set. AddToFileInfo raises it after
		''' each content file or empty page, and m_OldInternalPageNumber holds the value
		''' RememberPage last saw.
		''' </summary>
		Private m_InternalPageNumber As Integer = 1
		Private m_OldInternalPageNumber As Integer = 1
		''' <summary>
		''' When False, PrintPage prints the page template for every element, and AddToFileInfoInner
		''' records all files on page "1" with one column.
		''' </summary>
		Public UsePaging As Boolean = True
		''' <summary>
		''' Applied in AfterInsert to the OddAndEvenPagesHeaderFooter setting of every inserted page
		''' file.
		''' </summary>
		Public UseOddEvenPaging As Boolean = True

		''' <summary>
		''' Suffix of the m_Templates key for the catalog's page template, e.g. catalog 42 gives
		''' "42_page". Dimension templates are keyed by the bare dimension ID, so the suffix keeps
		''' the two kinds of key apart.
		''' </summary>
		Private Shared m_PageTemplatePostFix As String = "_page"

		''' <summary>
		''' These indicators are written into output file names by GetFileName. IsPageFile and
		''' IsGroupingFile later recognise a file by a case-insensitive substring search for them.
		''' </summary>
		Friend Shared m_PageFileIndicator As String = "Page"
		Friend Shared m_GroupingFileIndicator As String = "Grouping"
		Friend Shared m_ProductVariantFileIndicator As String = "ProductVariant"
		Friend Shared m_ProductFileIndicator As String = "Product"
		Friend Shared m_CustomFileIndicator As String = "Custom"

		''' <summary>
		''' Set by SetCurrentPrintLanguage through the engine's language mapping. It is used in
		''' "language&lt;code&gt;_" attachment prefixes and in the LanguageCode environment value.
		''' </summary>
		Friend m_CurrentLanguageCode As String = ""

		Public CurrentLanguage As Dialog.DialogBase.Language = Dialog.DialogBase.Language.English

		Public PrintRange As Dialog.DialogBase.Range = Dialog.DialogBase.Range.All
		''' <summary>
		''' Comma-separated two-digit codes of the kind SetCurrentPrintLanguage understands.
		''' ShowExportWizard overwrites this with the wizard's choice.
		''' </summary>
		Public PrintLanguages As String = "01,02,03,04,05"
		Public PrintPicturesFromDirectory As Boolean = False
		Public PrintPicturesPath As String = ""
		Public PrintFilesPath As String = ""
		Public PrintExactDate As DateTime = DateTime.MinValue
		Public PrintModifiedItems As Boolean = False

		''' <summary>
		''' Only stores the engine. The structure table, templates and Word application are created
		''' later, by PrintCatalog.
		''' </summary>
		Public Sub New(ByVal Engine As ExportEngine)
			m_Engine = Engine
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Lets every cleanup step run even when an earlier one throws. After Dispose,
			' m_Templates is Nothing and the instance cannot be reused.
			On Error Resume Next

			m_Engine = Nothing

			DisposeWordApplication()
			CloseTemplates()
			DeleteLocalAttachedPicturesCopies()

		End Sub

		''' <summary>
		''' Runs one export for one item of a possibly multi-item action. It shows the wizard, loads
		''' the structure, opens the templates on the first item only, runs OnPrintCatalog with Word
		''' open, and closes progress and Word afterwards. On the last item it opens the output
		''' folder.
		''' </summary>
		Public Overridable Sub PrintCatalog(ByVal Type As DialogType, ByVal Range As Dialog.DialogBase.Range)
			' Returns No when the user cancels the wizard or the journal dialog, and in that case
			' nothing else runs.
			If ShowExportWizard(Type, Range) = MessageBoxButton.Yes Then
				' The timestamps are only filled and logged when Portal.LogGetTables is on.
				Dim j As New DateTime(), n As New DateTime()
				If Portal.LogGetTables Then j = DateTime.Now
				' Loaded before anything else because every GetCatalogStructure* lookup and
				' GetPrintInfo read this table.
				m_tbStructure = GetCatalogStructureData()
				' Counts the distinct non-empty page values of the catalog. If there are none
				' (count 0), numbering switches to internal page numbers, which matches the
				' field's note that internal numbers only apply when no element carries a page.
				Dim sqlCount As String = "SELECT COUNT(DISTINCT CatalogStructure_Page) FROM terpCatalogsStructures "
				sqlCount &= " WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
				sqlCount &= " AND CatalogStructure_Page IS NOT NULL AND CatalogStructure_Page <> ''"
				Dim count As Integer = m_Engine.BusinessItem.GetSQLValue(sqlCount)
				m_UseInternalNumbers = (count <= 0)
				' Set to True just before OnPrintCatalog runs. The Finally block uses it to open
				' the output folder even if the export failed or was cancelled, but not when setup
				' before that point threw.
				Dim AsserionOK As Boolean = False
				Try
					'Multiaction ab printauswahl nur printmedien
					If m_Engine.BusinessItem.ActionCallerInfo.IsFirst Then

						' Only the first item of a multi-action opens the progress window, shows
						' the hourglass and opens templates. Later items skip this block.
						If Portal.LogGetTables Then n = DateTime.Now
						m_Engine.BusinessItem.Application.Hourglass()

						' Only Print and CD open templates here. A Web dialog type opens neither
						' progress nor templates.
						Select Case Type
							Case DialogType.Print
								m_Engine.OpenProgress("print")
								OpenTemplates("PrintExport")
							Case DialogType.CD : m_Engine.OpenProgress("cd-rom drive")
								OpenTemplates("CDExport")
						End Select
						If Portal.LogGetTables Then
							Dim m As DateTime = DateTime.Now
							m_Engine.BusinessItem.Portal.Trace.LogTiming(Format(m, "HH:mm:ss.ffff") & " ...... katalog templates opened", m.Subtract(n).TotalMilliseconds)
						End If
					End If

					' A new Word instance is created on every call and released in the Finally
					' block below.
					CreateWordApplication()

					Dim i As DateTime = New DateTime
					If Portal.LogGetTables Then i = DateTime.Now
					' A cancellation only adds a "Cancelled" line to the progress window, and any
					' other exception is logged and shown as failed. Neither is rethrown, so
					' PrintCatalog returns normally in both cases.
					Try
						AsserionOK = True
						OnPrintCatalog(PrintRange)
					Catch sqcex As BW2CancelledException
						m_Engine.Progress.Line3 = "(" & m_Engine.BusinessItem.GetCaptionByKey("Cancelled") & ")"
					Catch ex As Exception
						m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
						m_Engine.Progress.Line3 = "(" & m_Engine.BusinessItem.GetCaptionByKey("BW2RunExportFailed") & ")"
						m_Engine.Progress.Icon = "critical"
					End Try
					If Portal.LogGetTables Then
						Dim m As DateTime = DateTime.Now
						m_Engine.BusinessItem.Portal.Trace.LogTiming(Format(m, "HH:mm:ss.ffff") & " ...... katalog exported", m.Subtract(i).TotalMilliseconds)
					End If
				Finally
					' Progress and hourglass are closed only after the last item, so one progress
					' window spans the whole multi-action.
					If m_Engine.BusinessItem.ActionCallerInfo.IsLast Then
						m_Engine.CloseProgress()
						m_Engine.BusinessItem.Application.EndHourglass()
					End If

					' Placed in Finally so Word is closed even when setup or printing threw.
					DisposeWordApplication()

					If AsserionOK Then
						If m_Engine.BusinessItem.ActionCallerInfo.IsLast Then
							' The path is quoted so folders with spaces open as one argument. The
							' shell opens the output folder once, on the last item.
							Process.Start("""" & PrintFilesPath & """")
						End If
					End If
				End Try

				If Portal.LogGetTables Then
					Dim m As DateTime = DateTime.Now
					m_Engine.BusinessItem.Portal.Trace.LogTiming(Format(m, "HH:mm:ss.ffff") & " ...... katalog export completed", m.Subtract(j).TotalMilliseconds)
				End If
			End If
		End Sub

		''' <summary>
		''' Receives PrintRange as set by the wizard or by multi-action data, not the Range that was
		''' passed to PrintCatalog.
		''' </summary>
		Protected MustOverride Overloads Sub OnPrintCatalog(ByVal Range As Dialog.DialogBase.Range)

		Protected Overridable Overloads Sub OnBeforePrintLanguage(ByVal PrintInfo As ArrayList)
		End Sub

		''' <summary>
		''' Called with the dialog after the user presses OK, or with Nothing when settings are
		''' restored from multi-action data, so overrides must accept a null dialog.
		''' </summary>
		Protected Overridable Overloads Sub OnExportWizard(ByVal Dialog As Dialog.DialogBase, ByVal IsMultiaction As Boolean)
		End Sub

		''' <summary>
		''' Decides whether the export goes ahead and fills the Print* settings. With a dialog, it
		''' also stores them in ActionCallerInfo.CustomData for later multi-action items. Without
		''' one, it restores them from there and writes the journal note.
		''' </summary>
		Private Overloads Function ShowExportWizard(ByVal DialogType As Dialog.DialogType, ByVal Range As Dialog.DialogBase.Range) As MessageBoxButton

			Dim IsMultiAction As Boolean = m_Engine.BusinessItem.ActionCallerInfo.IsMultiAction
			Dim ContinueByMultiaction As Boolean = True

			' Later items show the dialog again only when the stored MultiActionAnswer is Yes. Any
			' other answer takes the Else branch, which reads the settings from CustomData.
			If Not m_Engine.BusinessItem.ActionCallerInfo.IsFirst Then
				ContinueByMultiaction = m_Engine.BusinessItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Yes
			End If

			If ContinueByMultiaction Then

				Dim dlg As Dialog.DialogBase = Nothing

				' For any other DialogType value, dlg stays Nothing.
				Select Case DialogType
					Case Dialog.DialogType.Print
						dlg = m_Engine.CreatePrintDialog(Range)
					Case Dialog.DialogType.Web
						dlg = m_Engine.CreateWebDialog(Range)
					Case Dialog.DialogType.CD
						dlg = m_Engine.CreateCDDialog(Range)
				End Select

				Try

					' Any result other than OK aborts the export. In a multi-action it also stores
					' No, so later items take the restore branch.
					If dlg.ShowDialog <> BusinessItem.BW2DialogResult.OK Then
						If IsMultiAction Then m_Engine.BusinessItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.No
						Return MessageBoxButton.No
					End If

					' When the caller asks for the whole catalog, the range chosen in the dialog
					' is ignored.
					If Range = Dialog.DialogBase.Range.All Then
						PrintRange = Dialog.DialogBase.Range.All
					Else
						PrintRange = dlg.ExportRange
					End If

					PrintLanguages = dlg.ExportLanguages
					PrintPicturesFromDirectory = dlg.ExportFromDirectory
					' The picture path is kept only when pictures are taken from a directory;
					' otherwise it is cleared.
					If PrintPicturesFromDirectory Then PrintPicturesPath = dlg.ExportPicturesPath Else PrintPicturesPath = ""
					PrintFilesPath = dlg.ExportFilesPath

					OnExportWizard(dlg, IsMultiAction)

					Dim journalsubject As String
					Dim journaltext As String

					' When journal logging is on, the user must enter a subject and text.
					' Cancelling that dialog aborts the export with a message, just like
					' cancelling the wizard.
					If m_Engine.m_WriteLog Then
						If Not AskJournalEntry(DialogType, journalsubject, journaltext) Then
							m_Engine.BusinessItem.MsgBox("ExportJournalEntryCancelled", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
							If IsMultiAction Then
								m_Engine.BusinessItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.No
							End If
							Return MessageBoxButton.No
						End If
					End If

					' These keys must match the ones read in the Else branch below, because that
					' is how later items of the multi-action get the same settings.
					If IsMultiAction Then

						m_Engine.BusinessItem.ActionCallerInfo.CustomData("Range") = PrintRange
						m_Engine.BusinessItem.ActionCallerInfo.CustomData("Language") = PrintLanguages
						m_Engine.BusinessItem.ActionCallerInfo.CustomData("PicturesFromDirectory") = PrintPicturesFromDirectory
						m_Engine.BusinessItem.ActionCallerInfo.CustomData("PicturesPath") = PrintPicturesPath
						m_Engine.BusinessItem.ActionCallerInfo.CustomData("FilesPath") = PrintFilesPath

						'journal info setzen
						m_Engine.BusinessItem.ActionCallerInfo.CustomData("JournalSubject") = journalsubject
						m_Engine.BusinessItem.ActionCallerInfo.CustomData("JournalText") = journaltext
					End If
				Finally
					' Runs on every path, including the early Returns above, so the wizard is
					' always closed.
					If dlg IsNot Nothing Then
						dlg.Close()
					End If
				End Try

			Else
				' Restores the settings saved by an earlier item. This branch is also the only
				' place that saves a journal note, using the subject and text stored with them.
				PrintRange = m_Engine.BusinessItem.ActionCallerInfo.CustomData("Range")
				PrintLanguages = m_Engine.BusinessItem.ActionCallerInfo.CustomData("Language")
				PrintPicturesFromDirectory = m_Engine.BusinessItem.ActionCallerInfo.CustomData("PicturesFromDirectory")
				PrintPicturesPath = m_Engine.BusinessItem.ActionCallerInfo.CustomData("PicturesPath")
				PrintFilesPath = m_Engine.BusinessItem.ActionCallerInfo.CustomData("FilesPath")

				Dim subject As String = m_Engine.BusinessItem.ActionCallerInfo.CustomData("JournalSubject")
				Dim text As String = m_Engine.BusinessItem.ActionCallerInfo.CustomData("JournalText")

				OnExportWizard(Nothing, IsMultiAction)

				If m_Engine.m_WriteLog Then
					AddJournalEntry(DialogType, subject, text)
				End If
			End If

			Return MessageBoxButton.Yes
		End Function

		''' <summary>
		''' PrintTemplate calls these three hooks in this order, with a cancel check after each:
		''' before the placeholders are replaced, after they are replaced, and just before saving.
		''' </summary>
		Protected Overridable Overloads Sub OnBeforeReplaceItems(ByVal WD As Word.Document, ByVal ReplaceItems As Hashtable, ByVal AdditionalFields As Hashtable)
		End Sub

		Protected Overridable Overloads Sub OnAfterReplaceItems(ByVal WD As Word.Document, ByVal ReplaceItems As Hashtable)
		End Sub

		Protected Overridable Overloads Sub OnBeforeSaveDocument(ByVal WD As Word.Document)
		End Sub

		''' <summary>
		''' Opens the local template copy as a new Word document, fills placeholders for each item
		''' ID in ReplaceItems, and saves the result as PrintFilesPath\FileName plus the extension.
		''' If the template file is missing, nothing is written and no error is raised. Callers
		''' still record the file name, and AppendFiles skips names whose file does not exist.
		''' </summary>
		Public Sub PrintTemplate(ByVal TemplateLocalCopy As String, ByVal FileName As String, ByVal Extension As PrintEngine.OutputFormat, Optional ByVal ReplaceItems As Hashtable = Nothing, Optional ByVal AdditionalFields As Hashtable = Nothing)
			Dim WD As Word.Document = Nothing

			Try

				If File.Exists(TemplateLocalCopy) Then

					WD = m_WordApp.AddDocument(TemplateLocalCopy)
					m_WordApp.InnerApplication.ActiveWindow.View.Type = 1

					OnBeforeReplaceItems(WD, ReplaceItems, AdditionalFields)
					' Turns a cancel request in the progress window into BW2CancelledException,
					' which ends the whole export in PrintCatalog.
					If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

					If ReplaceItems IsNot Nothing Then

						' Tags are collected once, and only when more than one item is replaced.
						' With a single item, tags stays Nothing when passed on. A page with both
						' an element ID and an item ID, for example, gathers tags once and reuses
						' them for both.
						Dim tags As Hashtable
						If ReplaceItems.Count > 1 Then
							tags = WD.FindTags
						End If

						' Keys are item IDs and values are placeholder prefixes such as
						' "CatalogElement." or "", as set by the On* hooks. Each item is opened
						' read-only and closed in Finally, even if replacement fails.
						For Each itemID As Object In ReplaceItems.Keys
							Dim itm As BusinessItem = Nothing
							Try
								itm = m_Engine.BusinessItem.OpenItem(CLng(itemID), BusinessItem.OpenStyle.OpenReadOnly, Nothing)
								WD.ReplaceBW2PlaceHolders(itm, CType(ReplaceItems(itemID), String), AdditionalFields, tags)
								If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
							Finally
								If itm IsNot Nothing Then
									itm.Close()
									itm = Nothing
								End If
							End Try
						Next

						' Column-break markers are handled only when ReplaceItems was given.
						ReplacePlaceHolders(WD)
					End If

					OnAfterReplaceItems(WD, ReplaceItems)
					If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

					OnBeforeSaveDocument(WD)
					If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
					m_WordApp.InnerApplication.ActiveWindow.View.Type = 3

					' Any Extension other than Doc is saved as HTML.
					If Extension = PrintEngine.OutputFormat.Doc Then
						WD.SaveAs(PrintFilesPath & "\" & FileName & GetFileExtension(PrintEngine.OutputFormat.Doc), Word.Document.SaveFormat.Document)
					Else
						WD.SaveAs(PrintFilesPath & "\" & FileName & GetFileExtension(PrintEngine.OutputFormat.HTML), Word.Document.SaveFormat.HTML)
					End If

				End If

			Finally
				If WD IsNot Nothing Then
					' Closed without saving again, because SaveAs has already written the output.
					WD.Close(False)
					WD = Nothing
				End If
			End Try

		End Sub

		''' <summary>
		''' Sets the page counters back to their starting values and drops the recorded files. Call
		''' it before building another merged output, so numbering and the AppendFiles list start
		''' fresh.
		''' </summary>
		Friend Sub Reset()
			m_OldPage = ""
			m_PageDummyNumber = -1
			m_InternalPageNumber = 1
			m_OldInternalPageNumber = 1
			m_FileInfos.Clear()
		End Sub

		Public ReadOnly Property CurrentPrintLanguageCode() As String
			Get
				Return m_CurrentLanguageCode
			End Get
		End Property

		''' <summary>
		''' Maps "01" to "05" to a language and maps an empty code to All. An unknown code leaves
		''' CurrentLanguage unchanged. The stored code comes from the engine's mapping, not from the
		''' argument. The progress caption for All uses the English caption.
		''' </summary>
		Protected Sub SetCurrentPrintLanguage(ByVal LanguageCode As String)

			If LanguageCode = "" Then
				CurrentLanguage = Dialog.DialogBase.Language.All
			Else
				Select Case LanguageCode
					Case "01" : CurrentLanguage = Dialog.DialogBase.Language.English
					Case "02" : CurrentLanguage = Dialog.DialogBase.Language.German
					Case "03" : CurrentLanguage = Dialog.DialogBase.Language.French
					Case "05" : CurrentLanguage = Dialog.DialogBase.Language.Italian
					Case "04" : CurrentLanguage = Dialog.DialogBase.Language.Spanish
				End Select
			End If

			m_CurrentLanguageCode = m_Engine.GetLanguageCode(CurrentLanguage)

			If m_Engine.Progress IsNot Nothing Then
				Dim langtranslated As String = ""
				Select Case CurrentLanguage
					Case Dialog.DialogBase.Language.All, Dialog.DialogBase.Language.English
						langtranslated = m_Engine.BusinessItem.GetCaptionByKey("InEnglish")
					Case Dialog.DialogBase.Language.German
						langtranslated = m_Engine.BusinessItem.GetCaptionByKey("InGerman")
					Case Dialog.DialogBase.Language.French
						langtranslated = m_Engine.BusinessItem.GetCaptionByKey("InFrench")
					Case Dialog.DialogBase.Language.Spanish
						langtranslated = m_Engine.BusinessItem.GetCaptionByKey("InSpanish")
					Case Dialog.DialogBase.Language.Italian
						langtranslated = m_Engine.BusinessItem.GetCaptionByKey("InItalian")
				End Select
				m_Engine.Progress.Line1 = langtranslated
				m_Engine.ProgressDefaultLine1 = langtranslated
			End If


		End Sub

		''' <summary>
		''' Tries to make sure BasePath\AdditionalFolder exists and falls back to BasePath if that
		''' throws. For example, "C:\out" and "docs" give "C:\out\docs", or "C:\out" on failure.
		''' </summary>
		Protected Function GetPath(ByVal BasePath As String, ByVal AdditionalFolder As String) As String
			Dim path As String = BasePath & "\" & AdditionalFolder

			Try
				FileTools.AssertPathExists(path, False)
			Catch ex As Exception
				path = BasePath
			End Try

			Return path
		End Function

		''' <summary>
		''' Inserts a continuous section break at every "||ColumnBreak||" marker found in the
		''' document. tmNr only counts the markers for the timing log.
		''' </summary>
		Private Sub ReplacePlaceHolders(ByVal WD As Word.Document)

			Dim tm As DateTime
			If Portal.LogGetTables Then tm = DateTime.Now


			Dim tmNr As Integer = 0
			Dim ColumnBreaks As Word.Range() = Word.Range.FindRanges(WD, "||ColumnBreak||")
			For Each br As Word.Range In ColumnBreaks
				tmNr += 1
				br.InsertBreak(BreakType.SectionContinuous)
			Next
			If Portal.LogGetTables Then
				Dim m As DateTime = DateTime.Now
				m_Engine.BusinessItem.Portal.Trace.LogTiming(Format(m, "HH:mm:ss.ffff") & " word - katalog replace type: PlaceHolders: " & tmNr, m.Subtract(tm).TotalMilliseconds)
			End If
		End Sub

		''' <summary>
		''' Reads the element's SkipEntry flag, which the default DoPrint uses to skip the element.
		''' </summary>
		Private Function SkipEntry(ByVal ElementID As Long) As Boolean
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)

			Return CatalogStructure.GetValue(rowindex, "CatalogStructure_SkipEntry")
		End Function

		''' <summary>
		''' Picks the ignore-flag column that matches the engine's export type. Any other type is
		''' never ignored.
		''' </summary>
		Private Function IgnoreStructureFromEntry(ByVal RowIndex As Integer) As Boolean
			Dim ign As Boolean

			Select Case m_Engine.Type
				Case ExportEngine.ExportType.Print
					ign = CatalogStructure.GetValue(RowIndex, "CatalogStructure_IgnorePrint")
				Case ExportEngine.ExportType.CD
					ign = CatalogStructure.GetValue(RowIndex, "CatalogStructure_IgnoreCD")
				Case ExportEngine.ExportType.Web
					ign = CatalogStructure.GetValue(RowIndex, "CatalogStructure_IgnoreWeb")
				Case Else : ign = False
			End Select

			Return ign
		End Function

		Protected ReadOnly Property UseInternalNumbers() As Boolean
			Get
				Return m_UseInternalNumbers
			End Get
		End Property

		Protected ReadOnly Property InternalPageNumber() As Integer
			Get
				Return m_InternalPageNumber
			End Get
		End Property

		''' <summary>
		''' Returns True when the page differs from the one seen on the previous call, and records
		''' it; otherwise the default False is returned. In internal mode the Page argument is
		''' ignored and the internal counter is compared. For example, pages "12", "12", "13" give
		''' True, False, True, and "a" after "A" gives False.
		''' </summary>
		Protected Function RememberPage(ByVal Page As String) As Boolean

			If m_UseInternalNumbers Then
				If m_OldInternalPageNumber <> m_InternalPageNumber Then
					m_OldInternalPageNumber = m_InternalPageNumber
					RememberPage = True
				End If
			Else
				If String.Compare(m_OldPage, Page, True) <> 0 Then
					m_OldPage = Page
					RememberPage = True
				End If
			End If

		End Function

#Region " Templates "

		''' <summary>
		''' Fills m_Templates with local file copies. The catalog's own .dot or .doc attachment
		''' named PageName goes in under "&lt;catalogID&gt;_page". Each template dimension used by
		''' the selected structure rows adds its print_ (or, failing that, standard_) attachment
		''' under its ID.
		''' </summary>
		Protected Overridable Overloads Sub OpenTemplates(ByVal PageName As String)
			Dim DotExtension As String = ".dot"
			Dim DocExtension As String = ".doc"

			Dim standardPrefix As String = "standard_"
			Dim printPrefix As String = "print_"

			Dim selectionDimension As String = ""

			' For a partial range, only the selected elements and their descendants count, matched
			' through ParentPath. For example, related IDs 5 and 9 give "(CatalogStructure_ID IN
			' (5,9) OR ( CatalogStructure_ParentPath LIKE '%5%' OR CatalogStructure_ParentPath
			' LIKE '%9%'))".
			If PrintRange <> Dialog.DialogBase.Range.All Then

				If m_Engine.BusinessItem.ActionCallerInfo.IsMultiAction Then
					Dim parentSQLStrDimension As String = ""
					Dim parentSQLStr As String = ""
					For per As Integer = 0 To m_Engine.BusinessItem.ActionCallerInfo.RelatedItemIDRange.GetUpperBound(0)
						Dim parentID As Long = m_Engine.BusinessItem.ActionCallerInfo.RelatedItemIDRange(per)
						If parentSQLStrDimension <> "" Then parentSQLStrDimension &= ","
						parentSQLStrDimension &= parentID

						If parentSQLStr <> "" Then parentSQLStr &= " OR "
						parentSQLStr &= " CatalogStructure_ParentPath LIKE '%" & parentID & "%'"
					Next
					selectionDimension &= " (CatalogStructure_ID IN (" & parentSQLStrDimension & ")"
					selectionDimension &= " OR (" & parentSQLStr & "))"
				Else
					selectionDimension &= " (CatalogStructure_ID IN (" & m_Engine.BusinessItem.ActionCallerInfo.RelatedItemID & ")"
					selectionDimension &= " OR CatalogStructure_ParentPath LIKE '%" & m_Engine.BusinessItem.ActionCallerInfo.RelatedItemID & "%')"
				End If

			End If


			Dim sql As String = "SELECT DISTINCT Dimension_ID, Dimension_BOID FROM terpDimensions"
			sql &= " INNER JOIN terpCatalogsStructures ON CatalogStructure_ExportTemplate_Dimension_ID = Dimension_ID "
			sql &= " WHERE Dimension_BOID = " & m_Engine.BusinessItem.Portal.GetItemIDbyGUID("f93f1385-bdbc-4a7b-872a-7dd80feb8236")
			sql &= " AND CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
			If selectionDimension <> "" Then sql &= " AND " & selectionDimension

			Dim tb As Table = m_Engine.BusinessItem.Portal.GetTable(sql)

			If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
			' One step for the catalog page template plus one per dimension, e.g. 3 dimensions
			' give 4 steps.
			m_Engine.ResetProgress(tb.RowCount + 1)

			Dim itm As BusinessItem = Nothing
			Try
				m_Engine.IncreaseProgress(m_Engine.BusinessItem.GetCaptionByKey("OpenTemplates"), "")

				itm = m_Engine.BusinessItem.OpenItem(m_Engine.CatalogID, BusinessItem.OpenStyle.OpenReadOnly, Nothing)

				Dim tpl As Attachment = Nothing
				itm.Attachments.Fill()

				' Takes the first .dot or .doc attachment whose name equals PageName, ignoring
				' case.
				For i As Integer = 0 To itm.Attachments.Count - 1
					Dim a As Attachment = itm.Attachments.Item(i)
					If (String.Compare(a.Extension, DotExtension, True) = 0 OrElse String.Compare(a.Extension, DocExtension, True) = 0) Then
						If String.Compare(a.Name, PageName, True) = 0 Then
							tpl = a
							Exit For
						End If
					End If
				Next

				If tpl IsNot Nothing Then
					' Hashtable.Add rejects an existing key, so the page template can be added
					' only once per instance.
					m_Templates.Add(m_Engine.CatalogID & m_PageTemplatePostFix, tpl.GetFileCopy)
				End If

			Finally
				If itm IsNot Nothing Then
					itm.Close()
					itm = Nothing
				End If
			End Try

			If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

			If tb.RowCount > 0 Then

				Dim dimensionsIDs() As Long = New Long(tb.RowCount - 1) {}
				Dim dimensionsBOIDs() As Long = New Long(tb.RowCount - 1) {}
				For i As Integer = 0 To tb.RowCount - 1
					dimensionsIDs(i) = tb.GetValue(i, "Dimension_ID")
					dimensionsBOIDs(i) = tb.GetValue(i, "Dimension_BOID")
				Next
				Dim dimensions() As BusinessItem = m_Engine.BusinessItem.Portal.OpenItems(dimensionsIDs, dimensionsBOIDs, BusinessItem.OpenStyle.OpenReadOnly, m_Engine.BusinessItem.Application.ProgressBarProvider, Nothing)
				Try

					For d As Integer = 0 To dimensions.GetUpperBound(0)
						m_Engine.IncreaseProgress(m_Engine.BusinessItem.GetCaptionByKey("OpenTemplates"), "")
						' Keeps this phase between 70 and 80 percent. For example, the third of
						' four dimensions (d = 2) gives 70 + 10*2/4 = 75.
						m_Engine.BusinessItem.Application.ProgressBarProvider.ProgressBarPercent = 70 + (10 * d / dimensions.Length)

						Dim itm1 As BusinessItem = dimensions(d)
						itm1.Attachments.Fill()

						Dim tplPrint As Attachment = Nothing
						Dim tplStandard As Attachment = Nothing

						' The first standard_ attachment is remembered, but a print_ attachment
						' wins and ends the scan. For example, "standard_a.doc" and "print_b.dot"
						' give print_b. If there is only "standard_a.doc", the fallback below uses
						' it.
						For i As Integer = 0 To itm1.Attachments.Count - 1
							Dim a As Attachment = itm1.Attachments.Item(i)
							If (String.Compare(a.Extension, DotExtension, True) = 0 OrElse String.Compare(a.Extension, DocExtension, True) = 0) Then
								If tplStandard Is Nothing AndAlso a.Name.StartsWith(standardPrefix, StringComparison.InvariantCultureIgnoreCase) Then
									tplStandard = a
								End If
								If a.Name.StartsWith(printPrefix, StringComparison.InvariantCultureIgnoreCase) Then
									tplPrint = a
									Exit For
								End If
							End If
						Next

						If tplPrint Is Nothing AndAlso tplStandard IsNot Nothing Then
							tplPrint = tplStandard
						End If

						If tplPrint IsNot Nothing Then
							' Keyed by the dimension ID as a string, which is the form
							' PrintCustom, PrintGrouping and the other Print* methods look up with
							' CStr(TemplateID).
							m_Templates.Add(CStr(itm1.ID), tplPrint.GetFileCopy)
						End If

						If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
					Next


				Finally
					' Placed in Finally so the opened dimension items are released even on
					' cancellation.
					m_Engine.BusinessItem.Portal.CloseItems(dimensions, m_Engine.BusinessItem.Application.ProgressBarProvider)
				End Try
			End If
		End Sub

		''' <summary>
		''' Deletes every template copy and ignores failed deletes. The table is then set to
		''' Nothing, so Templates and GetTemplateCopy cannot be used afterwards.
		''' </summary>
		Protected Sub CloseTemplates()
			For Each o As Object In m_Templates.Keys
				Try
					FileFunctions.DeleteFile(CType(m_Templates.Item(o), String))
				Catch
				End Try
			Next
			m_Templates.Clear()
			m_Templates = Nothing
		End Sub

		Private m_Templates As Hashtable = New Hashtable

		Friend ReadOnly Property Templates() As Hashtable
			Get
				Return m_Templates
			End Get
		End Property

		''' <summary>
		''' Returns Nothing for an unknown key. Callers pass the result to File.Exists, which
		''' returns False for Nothing, so an element without a template is simply not printed.
		''' </summary>
		Protected Function GetTemplateCopy(ByVal Key As Object) As String
			If m_Templates.ContainsKey(Key) Then
				Return CType(m_Templates.Item(Key), String)
			End If
		End Function

#End Region

#Region " Catalog Structure & Items "

		''' <summary>
		''' Loads every structure row of the catalog in node order. Captions 01 to 05 come for both
		''' the structure element and its linked item, plus the dimension code. GetPrintInfo depends
		''' on the resulting row order putting each element's descendants directly after it.
		''' </summary>
		Protected Overridable Function GetCatalogStructureData() As Table
			Dim sql As String = "SELECT terpCatalogsStructures.* "
			sql &= ", struct.Caption_Caption01 AS CECaption01, struct.Caption_Caption02 AS CECaption02, struct.Caption_Caption03 AS CECaption03, struct.Caption_Caption04 AS CECaption04, struct.Caption_Caption05 AS CECaption05 "
			sql &= ", item.Caption_Caption01 AS ItemCaption01, item.Caption_Caption02 AS ItemCaption02, item.Caption_Caption03 AS ItemCaption03, item.Caption_Caption04 AS ItemCaption04, item.Caption_Caption05 AS ItemCaption05 "
			sql &= ", Dimension_Code "
			sql &= " FROM terpCatalogsStructures "
			sql &= "LEFT OUTER JOIN terpDimensions ON CatalogStructure_ID = Dimension_ID "
			sql &= "LEFT OUTER JOIN terpCaptions AS struct ON CatalogStructure_ID = struct.Caption_ID "
			sql &= "LEFT OUTER JOIN terpCaptions AS item ON CatalogStructure_Item_ID = item.Caption_ID "
			sql &= "WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
			sql &= " ORDER BY CatalogStructure_NodeOrder"

			Dim tb As Table = m_Engine.BusinessItem.Portal.GetTable(sql)

			TableUtilities.UpdateLevelOrder(tb, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID")

			Return tb
		End Function

		Public Function GetCatalogStructureRowIndex(ByVal ElementID As Long) As Integer
			Return CatalogStructure.GetRowIndex(ElementID, "CatalogStructure_ID")
		End Function

		Protected Function GetCatalogStructureItemID(ByVal ElementID As Long) As Long
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)

			Return CatalogStructure.GetValue(rowindex, "CatalogStructure_Item_ID")
		End Function

		Public Function GetCatalogStructureTemplateID(ByVal ElementID As Long) As Long
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)

			Return CatalogStructure.GetValue(rowindex, "CatalogStructure_ExportTemplate_Dimension_ID")
		End Function

		''' <summary>
		''' Turns the item-type dimension ID into a GUID and then into a CatalogElement type.
		''' </summary>
		Public Function GetCatalogStructureType(ByVal ElementRowIndex As Integer) As CatalogElement.Type
			Dim typeid As Long = CatalogStructure.GetValue(ElementRowIndex, "CatalogStructure_ItemType_Dimension_ID")
			Return CatalogElement.GetElementType(m_Engine.BusinessItem.Portal.GetItemGUIDbyID(typeid))
		End Function

		Public ReadOnly Property CatalogStructure() As Table
			Get
				Return m_tbStructure
			End Get
		End Property

		''' <summary>
		''' Filters the shared structure table by parent, copies the IDs and clears the filter
		''' again. While the filter is active, row indices refer to filtered rows, so the clear must
		''' happen before any other lookup. ID 0 or an empty table gives an empty array.
		''' </summary>
		Protected Function GetChildrenIDs(ByVal ID As Long) As Long()
			Dim idx() As Long = New Long() {}

			If ID = 0 OrElse m_tbStructure Is Nothing OrElse m_tbStructure.RowCount <= 0 Then
				Return idx
			End If

			m_tbStructure.Filters.Add(m_tbStructure.Columns.Column("CatalogStructure_Parent_CatalogStructure_ID").Index, FilterOperator.Equal, ID, False, False)
			m_tbStructure.Filters.Filter()

			idx = New Long(m_tbStructure.RowCount - 1) {}
			For j As Integer = 0 To m_tbStructure.RowCount - 1
				idx(j) = m_tbStructure.GetValue(j, "CatalogStructure_ID")
			Next

			m_tbStructure.Filters.Clear()
			m_tbStructure.Filters.Filter()

			Return idx
		End Function

		''' <summary>
		''' Runs a fresh query for top-level rows (parent NULL or 0), in node order. It does not use
		''' the loaded structure table.
		''' </summary>
		Protected Function GetCatalogChapters() As Table
			Dim sql As String = "SELECT * FROM terpCatalogsStructures "
			sql &= "WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
			sql &= " AND ((CatalogStructure_Parent_CatalogStructure_ID IS NULL) OR (CatalogStructure_Parent_CatalogStructure_ID = 0))"
			sql &= "ORDER BY CatalogStructure_NodeOrder"
			Return m_Engine.BusinessItem.Portal.GetTable(sql)
		End Function

		''' <summary>
		''' Adds one PrintInfo array per chapter to ChapterPrintInfos and returns the element total
		''' times Count. For example, Range All with chapters of 3 and 5 elements and Count 2
		''' returns 16. Range values not listed add nothing and return 0.
		''' </summary>
		Protected Function SetPrintInfo(ByVal Range As Dialog.DialogBase.Range, ByVal ChapterPrintInfos As ArrayList, ByVal Chapters As Table, ByRef ForcePrintPage As Boolean, ByVal Count As Integer) As Integer
			Dim totalCount As Integer = 0
			Select Case Range
				Case Dialog.DialogBase.Range.All
					Dim allPrintInfos As New ArrayList
					For i As Integer = 0 To Chapters.RowCount - 1
						Dim ID As Long = Chapters.GetValue(i, "CatalogStructure_ID")
						Dim prtInfo() As PrintInfo = GetPrintInfo(ID, Chapters.GetValue(i, "CatalogStructure_ParentPath"))
						ChapterPrintInfos.Add(prtInfo)
						totalCount += (prtInfo.GetUpperBound(0) + 1) * Count
					Next
				Case Dialog.DialogBase.Range.OnlyCurrent, Dialog.DialogBase.Range.FromCurrent
					Dim idx As Integer = GetCatalogStructureRowIndex(m_Engine.BusinessItem.ID)
					Dim objtype As CatalogElement.Type = GetCatalogStructureType(idx)
					' A grouping, custom element or product family printed with FromCurrent brings
					' its whole subtree. Anything else, including OnlyCurrent, prints just this
					' element and sets ForcePrintPage so its page is printed even if the page
					' value has not changed.
					If Range <> Dialog.DialogBase.Range.OnlyCurrent AndAlso (objtype = CatalogElement.Type.Grouping OrElse objtype = CatalogElement.Type.Custom OrElse objtype = CatalogElement.Type.ProductFamily) Then
						Dim prtInfo() As PrintInfo = GetPrintInfo(m_Engine.BusinessItem.ID, CatalogStructure.GetValue(idx, "CatalogStructure_ParentPath"))
						ChapterPrintInfos.Add(prtInfo)
						totalCount += (prtInfo.GetUpperBound(0) + 1) * Count
					Else
						Dim prtInfo As New PrintInfo
						prtInfo.ID = m_Engine.BusinessItem.ID
						ChapterPrintInfos.Add(New PrintInfo() {prtInfo})
						totalCount += Count
						ForcePrintPage = True
					End If
			End Select
			Return totalCount
		End Function

		''' <summary>
		''' Walks the rows forward from FromID while they sit deeper than its level, so it relies on
		''' descendants being stored directly after their parent. An ignored row hides all deeper
		''' rows until the level comes back to its own. If the start row is ignored, the result is
		''' empty.
		''' </summary>
		Protected Function GetPrintInfo(ByVal FromID As Long, ByVal ParentPath As String) As PrintInfo()
			Dim infoList As New ArrayList
			Dim idx As Integer = m_tbStructure.GetRowIndex(FromID, "CatalogStructure_ID")
			If IgnoreStructureFromEntry(idx) Then Return New PrintInfo() {}
			Dim i As Integer = idx
			Dim beginLevel As Integer = HierarchicalFunctions.GetLevel(ParentPath)
			Dim level As Integer = beginLevel
			Dim ignore_levelStart As Integer = -1
			Dim inRange As Boolean = (i >= 0 AndAlso i < m_tbStructure.RowCount)
			While inRange AndAlso (level > beginLevel OrElse i = idx)

				Dim ignore As Boolean = IgnoreStructureFromEntry(i)

				' Trace with rows A (level 1), B (2, ignored), C (3), D (2), E (1), starting at A.
				' A is added. B sets the mark to 2. C, at level 3, is skipped. D, at level 2,
				' clears the mark and is added. E stops the loop. The result is A and D.
				If ignore_levelStart <> -1 AndAlso ignore_levelStart >= level Then
					ignore_levelStart = -1
				End If

				If ignore_levelStart = -1 Then
					If ignore Then
						' Math.Max against -1 always gives level here, because the mark is -1
						' inside this branch.
						ignore_levelStart = Math.Max(level, ignore_levelStart)
					Else
						Dim prtInfo As PrintInfo
						prtInfo.ID = m_tbStructure.GetValue(i, "CatalogStructure_ID")

						infoList.Add(prtInfo)
					End If
				End If

				i += 1
				inRange = (i >= 0 AndAlso i < m_tbStructure.RowCount)
				If inRange Then
					level = HierarchicalFunctions.GetLevel(m_tbStructure.GetValue(i, "CatalogStructure_ParentPath"))
				End If
			End While

			' With no entries this declares an array with upper bound -1, i.e. an empty array.
			Dim ReturnStructure(infoList.Count - 1) As PrintEngine.PrintInfo
			infoList.CopyTo(ReturnStructure)
			Return ReturnStructure
		End Function

		''' <summary>
		''' Same forward walk as GetPrintInfo, but with no ignore flags and no other filter, so
		''' every descendant row is returned.
		''' </summary>
		Protected Function GetPrintInfoByDate(ByVal FromID As Long, ByVal ParentPath As String) As PrintInfo()
			Dim infoList As New ArrayList

			Dim idx As Integer = m_tbStructure.GetRowIndex(FromID, "CatalogStructure_ID")
			Dim i As Integer = idx
			Dim beginLevel As Integer = HierarchicalFunctions.GetLevel(ParentPath)
			Dim level As Integer = beginLevel
			Dim inRange As Boolean = (i >= 0 AndAlso i < m_tbStructure.RowCount)

			While inRange AndAlso (level > beginLevel OrElse i = idx)

				Dim prtInfo As PrintInfo
				prtInfo.ID = m_tbStructure.GetValue(i, "CatalogStructure_ID")
				infoList.Add(prtInfo)

				i += 1
				inRange = (i >= 0 AndAlso i < m_tbStructure.RowCount)
				If inRange Then
					level = HierarchicalFunctions.GetLevel(m_tbStructure.GetValue(i, "CatalogStructure_ParentPath"))
				End If
			End While

			Dim returnStructure(infoList.Count - 1) As PrintInfo
			infoList.CopyTo(returnStructure)
			Return returnStructure
		End Function
#End Region

#Region " WordApp "

		Private m_WordApp As Word.Application = Nothing

		''' <summary>
		''' PrintTemplate, SaveAsHTML and AppendFiles all use m_WordApp, so this must run before
		''' them.
		''' </summary>
		Protected Function CreateWordApplication() As Word.Application
			m_WordApp = New Word.Application(m_Engine.BusinessItem.Portal)
			Return m_WordApp
		End Function

		''' <summary>
		''' Clears the field after closing, so calling this again does nothing.
		''' </summary>
		Protected Sub DisposeWordApplication()
			If m_WordApp IsNot Nothing Then
				m_WordApp.Close()
				m_WordApp = Nothing
			End If
		End Sub

#End Region

#Region " FileNames "

		''' <summary>
		''' Trims the text and replaces characters not allowed in paths with "_". "\\" is replaced
		''' before "\" so that "a\\b" becomes "a_b" rather than "a__b". Empty input returns Nothing.
		''' </summary>
		Private Function ValidateFileNamePart(ByVal FileNamePart As String) As String
			If FileNamePart <> "" Then
				FileNamePart = FileNamePart.Trim
				FileNamePart = Replace(FileNamePart, "\\", "_")
				FileNamePart = Replace(FileNamePart, "\", "_")
				FileNamePart = Replace(FileNamePart, ":", "_")
				FileNamePart = Replace(FileNamePart, "<", "_")
				FileNamePart = Replace(FileNamePart, ">", "_")
				FileNamePart = Replace(FileNamePart, """", "_")
				FileNamePart = Replace(FileNamePart, "/", "_")
				FileNamePart = Replace(FileNamePart, "|", "_")
				Return FileNamePart
			End If
		End Function

		''' <summary>
		''' Builds "(Prefix)_ItemText_(GUID)" and turns spaces into "_". The item text is used only
		''' when ID is not 0, taken from the cache in the Medium or given format. For example,
		''' Prefix "Page", GUID "g1" and ID 0 give "(Page)_(g1)".
		''' </summary>
		Protected Function GetFileName(ByVal Prefix As String, ByVal UniqueGUID As String, Optional ByVal ID As Long = 0, Optional ByVal TranslationFormat As String = "", Optional ByVal BracketsForPrefix As Boolean = True) As String
			Dim ret As String = ""
			Prefix = ValidateFileNamePart(Prefix)

			If Prefix <> "" Then
				If BracketsForPrefix Then
					ret &= "(" & Prefix & ")"
				Else
					ret &= Prefix
				End If
			End If

			If ID <> 0 Then
				Dim itemtext As String = ""

				If TranslationFormat = "" Then
					itemtext = m_Engine.BusinessItem.Portal.Cache.GetItemText(ID, "Medium")
				Else
					itemtext = m_Engine.BusinessItem.Portal.Cache.GetItemText(ID, TranslationFormat)
				End If
				itemtext = OblaTec.BW2Browser.Tools.StringFunctions.CleanText(itemtext)

				itemtext = ValidateFileNamePart(itemtext)
				If itemtext <> "" Then
					If ret <> "" Then
						ret &= "_"
					End If
					ret &= itemtext
				End If
			End If

			If ret <> "" Then ret &= "_"
			ret &= "(" & UniqueGUID & ")"


			Return Replace(ret, " ", "_")
		End Function

		''' <summary>
		''' Returns Nothing for any value other than Doc or HTML.
		''' </summary>
		Public Function GetFileExtension(ByVal OutputFormat As PrintEngine.OutputFormat) As String
			Select Case OutputFormat
				Case OutputFormat.Doc : Return ".doc"
				Case OutputFormat.HTML : Return ".htm"
			End Select
		End Function

		''' <summary>
		''' One record per generated file, kept for AppendFiles. Page decides when a new page
		''' starts, ColumnsCount drives the column sections, and IsCustomFile skips the page setup
		''' and column handling in AfterInsert.
		''' </summary>
		Public Structure FileInfo
			Dim FileName As String
			Dim Page As String
			Dim ColumnsCount As Integer
			Dim IsCustomFile As Boolean
			Dim ElementID As Long
		End Structure

		Public Enum OutputFormat As Integer
			Doc
			HTML
		End Enum

		''' <summary>
		''' Case-insensitive substring test, e.g. "(Page)_(g1)" is a page file.
		''' </summary>
		Protected Function IsPageFile(ByVal FileName As String) As Boolean
			IsPageFile = (InStr(FileName, m_PageFileIndicator, CompareMethod.Text) > 0)
		End Function

		Protected Function IsGroupingFile(ByVal FileName As String) As Boolean
			IsGroupingFile = (InStr(FileName, m_GroupingFileIndicator, CompareMethod.Text) > 0)
		End Function

#End Region

		''' <summary>
		''' Files in print order. AppendFiles consumes and clears this list, and Reset clears it
		''' too.
		''' </summary>
		Private m_FileInfos As New ArrayList

		''' <summary>
		''' The Try wraps the whole loop, so the first failed delete ends it and is logged.
		''' </summary>
		Private Sub DeleteTemporaryFiles(ByVal ToDelete As ArrayList)
			Try
				For l As Integer = 0 To ToDelete.Count - 1
					FileFunctions.DeleteFile(CType(ToDelete(l), String))
				Next
			Catch ex As Exception
				m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
			End Try
		End Sub

		Protected Overridable Overloads Sub OnBeforeSaveAsHTML(ByVal WD As Word.Document)
		End Sub

		''' <summary>
		''' Converts a .doc file to HTML under PrintFilesPath\FileName.htm. The source file is left
		''' in place, and the caller deletes it.
		''' </summary>
		Protected Sub SaveAsHTML(ByVal OriginalFileName As String, ByVal FileName As String)
			Dim WD As Word.Document = Nothing
			Try
				'Offnen aktuelle Datei
				If File.Exists(OriginalFileName) Then

					WD = m_WordApp.AddDocument(OriginalFileName)
					m_WordApp.InnerApplication.ActiveWindow.View.Type = 1

					OnBeforeSaveAsHTML(WD)

					m_WordApp.InnerApplication.ActiveWindow.View.Type = 3
					WD.SaveAs(PrintFilesPath & "\" & FileName & GetFileExtension(PrintEngine.OutputFormat.HTML), Word.Document.SaveFormat.HTML)
				End If
			Finally
				If WD IsNot Nothing Then
					WD.Close(False)
					WD = Nothing
				End If
			End Try
		End Sub

		''' <summary>
		''' Selects the character after the last paragraph and, unless its code is 7, types a
		''' backspace to remove the trailing paragraph before saving. FileName already includes the
		''' folder.
		''' </summary>
		Private Sub SaveFile(ByVal wd As Word.Document, ByVal FileName As String, ByVal Extension As PrintEngine.OutputFormat)
			If wd IsNot Nothing Then
				Dim wdr As Word.Range = wd.GetLastParagraph
				wdr.InnerRange.setrange(wdr.InnerRange.end, wdr.InnerRange.end + 1)
				wdr.InnerRange.Select()
				If Asc(Right(wdr.Text, 1)) <> 7 Then
					wd.Application.InnerApplication.Selection.TypeBackspace()
				End If

				wd.Application.Reset()

				m_WordApp.InnerApplication.ActiveWindow.View.Type = 3
				If Extension = PrintEngine.OutputFormat.Doc Then
					wd.SaveAs(FileName & GetFileExtension(PrintEngine.OutputFormat.Doc), Word.Document.SaveFormat.Document)
				Else
					wd.SaveAs(FileName & GetFileExtension(PrintEngine.OutputFormat.HTML), Word.Document.SaveFormat.HTML)
				End If
			End If
		End Sub

		''' <summary>
		''' Opens the first recorded file that exists as the base document and inserts each later
		''' one at its last paragraph, after the breaks from BeforeInsert. Missing files are
		''' skipped. On cancel the partial result is still saved, then BW2CancelledException is
		''' thrown. After an error the partial result is saved as "ErrorFile" plus the name. The
		''' list is always cleared.
		''' </summary>
		Public Sub AppendFiles(ByVal FileName As String, ByVal SaveExtension As PrintEngine.OutputFormat, ByVal ShowProgress As Boolean, Optional ByVal ProgressBeginCount As Boolean = True, Optional ByVal LeaveTemporaryFiles As Boolean = False)

			Try
				If m_FileInfos.Count <= 0 Then
					Return
				End If

				Dim merged As Word.Document = Nothing
				Dim newFiles As New ArrayList

				Dim docExt As String = GetFileExtension(PrintEngine.OutputFormat.Doc)
				Try

					Dim progressline As String = m_Engine.BusinessItem.GetCaptionByKey("AppendFiles")
					If ShowProgress Then
						If ProgressBeginCount Then
							m_Engine.ResetProgress(m_FileInfos.Count)
						End If
					End If

					Dim lastPage As String = ""
					Dim lastColsCount As Integer = 0
					Dim inColumnModus As Boolean = False

					For Each info As FileInfo In m_FileInfos
						Dim fileName2Add As String = PrintFilesPath & "\" & info.FileName & docExt
						If File.Exists(fileName2Add) Then

							' A new page starts whenever the page value changes, ignoring case.
							' Against the initial "", the first file usually differs, but it
							' becomes the base document anyway.
							Dim toNextPage As Boolean = String.Compare(lastPage, info.Page, True) <> 0
							lastPage = info.Page

							newFiles.Add(fileName2Add)

							If ShowProgress Then
								If ProgressBeginCount Then
									m_Engine.IncreaseProgress(progressline, fileName2Add)
								Else
									m_Engine.Progress.Line3 = progressline
								End If
							End If

							If merged Is Nothing Then
								merged = m_WordApp.AddDocument(fileName2Add, AccessMethod.CreateOrOverride)
								m_WordApp.InnerApplication.ActiveWindow.View.Type = 1
							Else
								Dim w As Word.Document = merged.Application.AddDocument(fileName2Add, AccessMethod.CreateOrOverride)
								merged.Application.InnerApplication.ActiveWindow.View.Type = 1
								Try

									Dim r As Word.Range = merged.GetLastParagraph
									BeforeInsert(merged, r, toNextPage, info.ColumnsCount, lastColsCount, inColumnModus)
									r.InsertContent(w)
									AfterInsert(r, info, inColumnModus, lastColsCount)
								Finally
									w.Close(False)
								End Try
							End If
						End If
						If m_Engine.Progress.Cancelled Then
							Exit For
						End If
					Next

					' Also runs after the loop has stopped on a cancel, so what was merged so far
					' is kept.
					SaveFile(merged, PrintFilesPath & "\" & FileName, SaveExtension)

				Catch ex As Exception
					m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
					SaveFile(merged, PrintFilesPath & "\ErrorFile" & FileName, SaveExtension)
				Finally
					m_FileInfos.Clear()

					If merged IsNot Nothing Then
						merged.Close(False)
						merged = Nothing
					End If
				End Try

				' Checked only after the merged document is closed. The temporary files are then
				' left in place, because the throw skips the delete.
				If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
				If Not LeaveTemporaryFiles Then DeleteTemporaryFiles(newFiles)
			Catch ex As BW2CancelledException
				Throw ex
			Catch ex As Exception
				m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
			End Try
		End Sub

		Protected Overridable Function DoIncreaseInternalPageNumber(ByVal Info As FileInfo) As Boolean
			Return True
		End Function


		''' <summary>
		''' Records a file with an explicit page. Only content files or empty pages advance the
		''' internal page number, so a page file shares its number with the content that follows it.
		''' </summary>
		Public Sub AddToFileInfo(ByVal FileName As String, ByVal Page As String, ByVal ColumnsCount As Integer, Optional ByVal IsEmptyPage As Boolean = False, Optional ByVal IsCustomFile As Boolean = False)
			Dim pinfo As FileInfo
			pinfo.FileName = FileName
			pinfo.Page = Page
			pinfo.ColumnsCount = ColumnsCount
			pinfo.IsCustomFile = IsCustomFile

			If (Not IsPageFile(FileName)) OrElse IsEmptyPage Then
				If DoIncreaseInternalPageNumber(pinfo) Then
					m_InternalPageNumber += 1
				End If
			End If

			m_FileInfos.Add(pinfo)
		End Sub

		''' <summary>
		''' Reads page, columns and type from the structure row. With internal numbers, element X's
		''' page file gets "1" and its product file gets "1", after which the counter moves to 2.
		''' Without them, an empty page value takes the decreasing dummy number. Page files always
		''' use one column.
		''' </summary>
		Public Sub AddToFileInfo(ByVal FileName As String, ByVal ElementID As Long, Optional ByVal IsCustomFile As Boolean = False)
			Dim rowIndex As Integer = GetCatalogStructureRowIndex(ElementID)
			Dim isEmptyPage As Boolean = GetCatalogStructureType(rowIndex) = CatalogElement.Type.EmptyPage
			Dim pageFile As Boolean = IsPageFile(FileName)

			Dim pinfo As FileInfo
			pinfo.ElementID = ElementID
			pinfo.FileName = FileName
			pinfo.IsCustomFile = IsCustomFile

			If pageFile Then
				pinfo.ColumnsCount = 1
			Else
				pinfo.ColumnsCount = CatalogStructure.GetValue(rowIndex, "CatalogStructure_ColumnsCount")
			End If

			If m_UseInternalNumbers Then
				pinfo.Page = m_InternalPageNumber
			Else
				Dim page As String = CatalogStructure.GetValue(rowIndex, "CatalogStructure_Page")
				If page = "" Then
					pinfo.Page = m_PageDummyNumber
					If (Not pageFile) OrElse isEmptyPage Then m_PageDummyNumber -= 1
				Else
					pinfo.Page = page
				End If
			End If

			If (Not pageFile) OrElse isEmptyPage Then
				If DoIncreaseInternalPageNumber(pinfo) Then
					m_InternalPageNumber += 1
				End If
			End If

			m_FileInfos.Add(pinfo)
		End Sub

		''' <summary>
		''' Without paging, every file lands on page "1" with one column, so AppendFiles never sees
		''' a page change after the first file.
		''' </summary>
		Private Sub AddToFileInfoInner(ByVal Filename As String, ByVal ElementID As Long, Optional ByVal IsCustomFile As Boolean = False)
			If UsePaging Then
				AddToFileInfo(Filename, ElementID, IsCustomFile)
			Else
				AddToFileInfo(Filename, "1", 1, False, IsCustomFile)
			End If
		End Sub

		''' <summary>
		''' Inserts the break and shrinks the break paragraph to size 1 with no spacing, so it takes
		''' almost no room. Failures are logged, not thrown.
		''' </summary>
		Private Sub AddBreak(ByVal WD As Word.Document, ByVal Range As Word.Range, ByVal Break As BreakType)

			Try
				Range.InsertBreak(Break)
				Range.Font.Size = 1
				Range.ParagraphFormat.SpaceBefore = 0
				Range.ParagraphFormat.SpaceAfter = 0
				Range.ParagraphFormat.LineSpacing = 0
			Catch ex As Exception
				m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
			End Try
		End Sub

		''' <summary>
		''' Chooses the break before the next file is inserted. A page change gives a next-page
		''' break. On the same page, an active column run gets a continuous break until ColsCount
		''' reaches the file's column count; otherwise SectionEvenPage is used. Leaving a column run
		''' splits back to one column and resets ColsCount.
		''' </summary>
		Private Sub BeforeInsert(ByVal WD As Word.Document, ByVal r As Word.Range, ByVal ToNextPage As Boolean, ByVal CurrentColsCount As Integer, ByRef ColsCount As Integer, ByRef InColumnModus As Boolean)
			Dim needInsertnewSection As Boolean = False
			If ToNextPage Then
				AddBreak(WD, r, BreakType.SectionNextPage)
				If InColumnModus Then
					InColumnModus = False
					needInsertnewSection = True
				End If
			Else
				If InColumnModus Then
					' Trace for three files on one page, each with 2 columns. The first opens the
					' run and ColsCount becomes 1. The second gets a continuous break and
					' ColsCount becomes 2. The third has 2 < 2 false, so it starts a new section,
					' the range is split to 1, and AfterInsert starts a fresh 2-column run.
					If ColsCount < CurrentColsCount Then
						AddBreak(WD, r, BreakType.SectionContinuous)
					Else
						InColumnModus = False
						AddBreak(WD, r, BreakType.SectionEvenPage)
						needInsertnewSection = True
					End If
				Else
					AddBreak(WD, r, BreakType.SectionEvenPage)
				End If
			End If
			If needInsertnewSection Then
				r.Split(1, True, False, 0, 0)
				ColsCount = 0
			End If
		End Sub

		''' <summary>
		''' Custom files change nothing. Page files take the odd/even header setting. Content with
		''' more than one column starts a column run, splitting only at the run's first file, and
		''' counts the files placed in it.
		''' </summary>
		Private Sub AfterInsert(ByVal r As Word.Range, ByVal PF As PrintEngine.FileInfo, ByRef InColumnModus As Boolean, ByRef ColsCount As Integer)
			If Not PF.IsCustomFile Then
				If IsPageFile(PF.FileName) Then
					r.InnerRange.PageSetup.OddAndEvenPagesHeaderFooter = UseOddEvenPaging
				Else
					If PF.ColumnsCount > 1 Then
						InColumnModus = True
						If ColsCount = 0 Then r.Split(PF.ColumnsCount, True, False, 0, 0)
						ColsCount += 1
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Copies every document linked to the catalog whose lowercased type equals one of
		''' AllowedExtensions into BasePath\NewFolder, or into BasePath if that folder cannot be
		''' made. The extensions must be given in lowercase to match. An empty array queries
		''' nothing.
		''' </summary>
		Protected Sub DownloadAdditionalFiles(ByVal BasePath As String, ByVal NewFolder As String, ByVal AllowedExtensions() As String)
			Dim maxExt As Integer = AllowedExtensions.GetUpperBound(0)
			If maxExt >= 0 Then

				Dim sql As String = "SELECT Document_ID, Document_BOID FROM terpDocuments "
				sql &= " INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID "
				sql &= " AND DocumentLink_Item_ID = " & m_Engine.CatalogID

				Dim sqlExt As String = ""
				For Each ext As String In AllowedExtensions
					If sqlExt <> "" Then sqlExt &= " OR "
					' Quotes are doubled so an extension containing ' cannot end the SQL string
					' early.
					sqlExt &= " lower(Document_Type) = '" & Replace(ext, "'", "''") & "'"
				Next

				sql &= " AND (" & sqlExt & ") "

				Dim tb As Table = m_Engine.BusinessItem.Portal.GetTable(sql)

				If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
				If tb.RowCount > 0 Then
					Dim folder As String = GetPath(BasePath, NewFolder)
					' Several documents are opened in one OpenItems call and closed together. A
					' single document is opened and closed on its own.
					If tb.RowCount > 1 Then
						Dim idx() As Long = New Long(tb.RowCount - 1) {}
						Dim typ() As Long = New Long(tb.RowCount - 1) {}
						For j As Integer = 0 To tb.RowCount - 1
							idx(j) = tb.GetValue(j, 0)
							typ(j) = tb.GetValue(j, 1)
						Next
						Dim itms() As BusinessItem = m_Engine.BusinessItem.Portal.OpenItems(idx, typ, BusinessItem.OpenStyle.OpenReadOnly, m_Engine.Progress, Nothing)
						Try
							For j As Integer = 0 To itms.GetUpperBound(0)
								Dim doc As DocumentBase = itms(j)
								FileManager.ForceMove(doc.GetDocumentCopy, folder & "\" & doc.DisplayFilename)
								If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
							Next
						Finally
							m_Engine.BusinessItem.Portal.CloseItems(itms, m_Engine.Progress)
						End Try
					Else
						Dim doc As DocumentBase = m_Engine.BusinessItem.Portal.OpenItem(tb.GetValue(0, 0), BusinessItem.OpenStyle.OpenReadOnly, Nothing)
						Try
							FileManager.ForceMove(doc.GetDocumentCopy, folder & "\" & doc.DisplayFilename)
						Finally
							doc.Close()
						End Try
					End If
				End If
			End If
			If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
		End Sub

		''' <summary>
		''' Deletes each file and then the folder. Directory.Delete without the recursive flag
		''' throws if subfolders remain, and any failure is only logged.
		''' </summary>
		Private Sub DeleteLocalAttachedPicturesCopies()
			Try
				If AttachedPicturesPath <> "" AndAlso Directory.Exists(AttachedPicturesPath) Then
					Dim files() As String = Directory.GetFiles(AttachedPicturesPath)
					For j As Integer = 0 To files.GetUpperBound(0)
						FileFunctions.DeleteFile(files(j))
					Next

					Directory.Delete(AttachedPicturesPath)
				End If
			Catch ex As Exception
				m_Engine.BusinessItem.Portal.Trace.Log("Could not delete temporary pictures. " & ex.Message, m_Engine.BusinessItem)
			End Try
		End Sub

		''' <summary>
		''' Publishes the language code and the picture folder to the application environment.
		''' Without a picture directory, a temporary folder under the output path is created on
		''' first use and reused afterwards. Dispose deletes it.
		''' </summary>
		Protected Overridable Sub OnAddEnvironmentConstants()
			m_Engine.BusinessItem.Application.Environment("LanguageCode") = m_CurrentLanguageCode

			If PrintPicturesFromDirectory Then
				m_Engine.BusinessItem.Application.Environment("PicturePath") = PrintPicturesPath
			Else
				If AttachedPicturesPath = "" Then
					AttachedPicturesPath = PrintFilesPath & "\tmpPictuers"
					FileTools.AssertPathExists(AttachedPicturesPath, False)
				Else
					If Not Directory.Exists(AttachedPicturesPath) Then FileTools.AssertPathExists(AttachedPicturesPath, False)
				End If

				m_Engine.BusinessItem.Application.Environment("PicturePath") = AttachedPicturesPath
			End If
		End Sub

		Friend AttachedPicturesPath As String = ""

		''' <summary>
		''' The extension must match, ignoring case. Names starting with "language" qualify only
		''' with the current code, e.g. with code "02", "language02_intro" qualifies and
		''' "language01_intro" does not. Other names qualify unless OnlyLanguageDocument is set.
		''' Otherwise the default False is returned.
		''' </summary>
		Protected Function IsDocument2Print(ByVal Attachment As OblaTec.BW2Browser.BusinessObjects.Attachment, ByVal Extension As String, Optional ByVal OnlyLanguageDocument As Boolean = False) As Boolean
			If Attachment IsNot Nothing AndAlso String.Compare(Attachment.Extension, Extension, True) = 0 Then
				If Attachment.Name.StartsWith("language", StringComparison.InvariantCultureIgnoreCase) Then
					If Attachment.Name.StartsWith("language" & m_CurrentLanguageCode & "_", StringComparison.InvariantCultureIgnoreCase) Then
						Return True
					End If
				Else
					If Not OnlyLanguageDocument Then
						Return True
					End If
				End If
			End If
		End Function

		''' <summary>
		''' True when the element has a template dimension or a current-language attachment in the
		''' requested format. HTML also accepts a .doc attachment. Errors are logged and give False.
		''' The engine's own item is reused and is not closed.
		''' </summary>
		Protected Function IsDocument2Print(ByVal ElementID As Long, ByVal Extension As PrintEngine.OutputFormat) As Boolean
			Dim itm As BusinessItem = Nothing
			Dim oArgItem As Boolean = m_Engine.BusinessItem.ID = ElementID
			Try
				If GetCatalogStructureTemplateID(ElementID) <> 0 Then Return True

				If oArgItem Then itm = m_Engine.BusinessItem Else itm = m_Engine.BusinessItem.OpenItem(ElementID, BusinessItem.OpenStyle.OpenReadOnly, Nothing)
				itm.Attachments.Fill()
				If itm.Attachments.Count > 0 Then
					Dim docExt As String = GetFileExtension(Extension)
					For d As Integer = 0 To itm.Attachments.Count - 1
						If IsDocument2Print(itm.Attachments(d), docExt, True) Then Return True
					Next
					If Extension = PrintEngine.OutputFormat.HTML Then
						docExt = GetFileExtension(PrintEngine.OutputFormat.Doc)
						For d As Integer = 0 To itm.Attachments.Count - 1
							If IsDocument2Print(itm.Attachments(d), docExt, True) Then Return True
						Next
					End If
				End If
			Catch ex As Exception
				m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
			Finally
				If Not oArgItem AndAlso itm IsNot Nothing Then
					itm.Close()
					itm = Nothing
				End If
			End Try
		End Function

		Protected Overridable Function DoPrint(ByVal ElementID As Long, ByVal Type As CatalogElement.Type) As Boolean
			Return Not SkipEntry(ElementID)
		End Function

		''' <summary>
		''' Shows the element name, prefixed by its parent path, in the progress window, then
		''' dispatches on the element type. Every element is printed as .doc, and only the grouping
		''' attachment path uses OutputFormat. The element's GUID is passed as the grouping's output
		''' name and to the hooks.
		''' </summary>
		Protected Sub PrintCatalogElement(ByVal Info As PrintInfo, ByVal ForcePrintPage As Boolean, ByVal OutputFormat As PrintEngine.OutputFormat)

			Dim idx As Integer = GetCatalogStructureRowIndex(Info.ID)
			Dim objtype As CatalogElement.Type = GetCatalogStructureType(idx)

			Dim elementName As String = m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(Info.ID)

			' Falls back to the linked item's text when the cache has no text for the element, or
			' returns just its ID.
			If elementName = "" OrElse elementName = CStr(Info.ID) Then
				elementName = m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(CatalogStructure.GetValue(idx, "CatalogStructure_Item_ID"))
			End If

			Dim parentPath As String = HierarchicalFunctions.GetParentPath(m_Engine.BusinessItem.Portal, CatalogStructure.GetValue(idx, "CatalogStructure_ParentPath"), " ", 1)
			If parentPath <> "" Then elementName = parentPath & " " & elementName
			m_Engine.IncreaseProgress(elementName, "")

			Dim printIt As Boolean = DoPrint(Info.ID, objtype)
			Dim obj As String = m_Engine.BusinessItem.Portal.GetItemGUIDbyID(Info.ID)
			If printIt Then
				Select Case objtype
					Case CatalogElement.Type.Grouping
						Dim tplID As Long = GetCatalogStructureTemplateID(Info.ID)
						' A grouping with a template dimension always gets its page printed first,
						' forced, before the grouping itself.
						If tplID <> 0 Then
							Dim tplCopy As String = GetTemplateCopy(CStr(tplID))
							If File.Exists(tplCopy) Then
								PrintPage(Info.ID, True, PrintEngine.OutputFormat.Doc)
							End If
						End If
						PrintGrouping(Info.ID, PrintEngine.OutputFormat.Doc, OutputFormat, obj)
					Case CatalogElement.Type.Product
						PrintPage(Info.ID, ForcePrintPage, PrintEngine.OutputFormat.Doc)
						PrintProduct(Info.ID, PrintEngine.OutputFormat.Doc)
					Case CatalogElement.Type.ProductVariant
						PrintPage(Info.ID, ForcePrintPage, PrintEngine.OutputFormat.Doc)
						PrintProductVariant(Info.ID, PrintEngine.OutputFormat.Doc)
					Case CatalogElement.Type.ProductFamily
						PrintPage(Info.ID, ForcePrintPage, PrintEngine.OutputFormat.Doc)
						PrintCustom(Info.ID, PrintEngine.OutputFormat.Doc)
					Case CatalogElement.Type.EmptyPage
						PrintPage(Info.ID, True, PrintEngine.OutputFormat.Doc)
					Case CatalogElement.Type.Custom
						PrintPage(Info.ID, ForcePrintPage, PrintEngine.OutputFormat.Doc)
						PrintCustom(Info.ID, PrintEngine.OutputFormat.Doc)
				End Select
				OnCatalogElementPrinted(Info, obj)
			End If
			OnAfterPrintCatalogElement(Info, obj)

			If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
		End Sub

		Protected Overridable Sub OnCatalogElementPrinted(ByVal Info As PrintInfo, ByVal FileName As String)
		End Sub

		Protected Overridable Sub OnAfterPrintCatalogElement(ByVal Info As PrintInfo, ByVal FileName As String)
		End Sub

#Region " Printing Page "

		''' <summary>
		''' RememberPage is called before the OrElse, so the remembered page is updated even when
		''' the page is forced.
		''' </summary>
		Protected Overridable Function DoPrintPage(ByVal ElementID As Long, ByVal Page As String, ByVal ForcePrintPage As Boolean) As Boolean
			Dim printIt As Boolean
			Dim CurrentPageRememberdOK As Boolean = RememberPage(Page)
			If ForcePrintPage OrElse CurrentPageRememberdOK Then
				printIt = True
			Else
				printIt = False
			End If
			Return printIt
		End Function

		''' <summary>
		''' When the element is its own item, only one key is added, because Hashtable.Add would
		''' reject the same key twice.
		''' </summary>
		Protected Overridable Sub OnPrintPage(ByVal ElementID As Long, ByVal IDs As Hashtable, ByVal AdditionalFields As Hashtable)
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)
			Dim ItemID As Long = CatalogStructure.GetValue(rowindex, "CatalogStructure_Item_ID")
			If ElementID = ItemID Then
				IDs.Add(ItemID, "CatalogElement.")
			Else
				IDs.Add(ElementID, "CatalogElement.")
				IDs.Add(ItemID, "")
			End If
		End Sub

		''' <summary>
		''' A missing page value is read as "". With UsePaging off, DoPrintPage is not called, so
		''' the remembered page stays as it was. Without a page template, nothing is printed or
		''' recorded.
		''' </summary>
		Protected Sub PrintPage(ByVal ElementID As Long, ByVal ForcePrintPage As Boolean, ByVal Extension As PrintEngine.OutputFormat)
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)
			Dim Page As String = CatalogStructure.GetValue(rowindex, "CatalogStructure_Page")
			If Page Is Nothing Then Page = ""

			If UsePaging = False OrElse DoPrintPage(ElementID, Page, ForcePrintPage) Then

				Dim DocCopyPageTemp As String = GetTemplateCopy(m_Engine.CatalogID & m_PageTemplatePostFix)

				If File.Exists(DocCopyPageTemp) Then

					m_Engine.Progress.Line3 = m_Engine.BusinessItem.GetCaptionByKey("PrintPage")

					Dim ReplaceItems As New Hashtable
					Dim AdditionalFields As New Hashtable
					Dim pageFileName As String = GetFileName(PrintEngine.m_PageFileIndicator, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(ElementID), , , True)

					OnPrintPage(ElementID, ReplaceItems, AdditionalFields)
					PrintTemplate(DocCopyPageTemp, pageFileName, Extension, ReplaceItems, AdditionalFields)
					AddToFileInfoInner(pageFileName, ElementID, False)
				End If

				If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)
			End If
		End Sub

#End Region

#Region " Printing Custom "

		Protected Overridable Function GetPrintCustomProgressCaption(ByVal ElementID As Long) As String
			Return m_Engine.BusinessItem.GetCaptionByKey("PrintCustom")
		End Function

		Protected Overridable Sub OnPrintCustom(ByVal ElementID As Long, ByVal IDs As Hashtable, ByVal AdditionalFields As Hashtable)
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)
			Dim ItemID As Long = CatalogStructure.GetValue(rowindex, "CatalogStructure_Item_ID")
			If ElementID = ItemID Then
				IDs.Add(ItemID, "CatalogElement.")
			Else
				IDs.Add(ElementID, "CatalogElement.")
				IDs.Add(ItemID, "")
			End If
		End Sub

		''' <summary>
		''' Prints only when the element has a template dimension and its copy exists, and records
		''' the file as "(Custom)_(GUID)".
		''' </summary>
		Protected Sub PrintCustom(ByVal ElementID As Long, ByVal Extension As PrintEngine.OutputFormat)
			Dim TemplateID As Long = GetCatalogStructureTemplateID(ElementID)
			If TemplateID <> 0 Then

				Dim docCopy As String = GetTemplateCopy(CStr(TemplateID))

				If File.Exists(docCopy) Then
					m_Engine.Progress.Line3 = GetPrintCustomProgressCaption(ElementID)
					Dim ReplaceItems As New Hashtable
					Dim AdditionalFields As New Hashtable
					Dim FileName As String = GetFileName(PrintEngine.m_CustomFileIndicator, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(ElementID), , , True)
					OnPrintCustom(ElementID, ReplaceItems, AdditionalFields)
					PrintTemplate(docCopy, FileName, Extension, ReplaceItems, AdditionalFields)
					AddToFileInfoInner(FileName, ElementID, False)
				End If
			End If
		End Sub

#End Region

		''' <summary>
		''' A numeric prefix before the first "_" gives the sort key, and anything else gives 1.
		''' Taken keys move to the next free one. For example, "2_x", "intro", "2_y" get 2, 1, 3.
		''' </summary>
		Private Function GetDocumentOrder(ByVal Files As SortedList, ByVal DocumentName As String) As Integer
			Dim order As Integer = 1
			Dim index As Integer = DocumentName.IndexOf("_")
			If index >= 0 Then
				Dim t As String = DocumentName.Substring(0, index)
				If IsNumeric(t) Then
					order = CInt(t)
				End If
			End If
			Do While Files.ContainsKey(order)
				order += 1
			Loop
			Return order
		End Function

		Protected Overridable Function DoExportGroupingDocument(ByVal Element As BusinessItem, ByVal Attachment As Attachment) As Boolean
			Return True
		End Function

		Protected Overridable Sub OnPrintGrouping(ByVal ElementID As Long, ByVal IDs As Hashtable, ByVal AdditionalFields As Hashtable)
			IDs.Add(ElementID, "CatalogElement.")
		End Sub

		''' <summary>
		''' With a template dimension it fills that template. Otherwise it exports the element's own
		''' attachments in the requested format, ordered by prefix and limited to the current
		''' language. Their errors are logged, not thrown.
		''' </summary>
		Protected Sub PrintGrouping(ByVal ElementID As Long, ByVal Extension As PrintEngine.OutputFormat, ByVal OutputExtension As PrintEngine.OutputFormat, Optional ByVal OutputFileName As String = "")

			Dim TemplateID As Long = GetCatalogStructureTemplateID(ElementID)

			If TemplateID <> 0 Then
				Dim docCopy As String = GetTemplateCopy(CStr(TemplateID))
				If File.Exists(docCopy) Then
					m_Engine.Progress.Line3 = m_Engine.BusinessItem.GetCaptionByKey("PrintGrouping")
					'Grouping Header, page und language dependent
					Dim ReplaceItems As New Hashtable
					Dim AdditionalFields As New Hashtable
					Dim FileName As String = GetFileName(PrintEngine.m_GroupingFileIndicator, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(ElementID), , , True)

					OnPrintGrouping(ElementID, ReplaceItems, AdditionalFields)

					PrintTemplate(docCopy, FileName, Extension, ReplaceItems, AdditionalFields)
					AddToFileInfoInner(FileName, ElementID, False)

				End If
			Else
				Dim itm As BusinessItem = Nothing
				Dim oArgItem As Boolean = m_Engine.BusinessItem.ID = ElementID
				Try

					If oArgItem Then
						itm = m_Engine.BusinessItem
					Else
						itm = m_Engine.BusinessItem.OpenItem(ElementID, BusinessItem.OpenStyle.OpenReadOnly, Nothing)
					End If

					itm.Attachments.Fill()
					If itm.Attachments.Count > 0 Then

						m_Engine.Progress.Line3 = m_Engine.BusinessItem.GetCaptionByKey("PrintGrouping")
						Dim docExt As String = GetFileExtension(OutputExtension)
						Dim langexp As String = "language" & m_CurrentLanguageCode & "_"

						Dim docList As New SortedList
						For d As Integer = 0 To itm.Attachments.Count - 1
							Dim aa As Attachment = itm.Attachments(d)
							If aa IsNot Nothing AndAlso String.Compare(aa.Extension, docExt, True) = 0 Then
								If aa.Name.StartsWith("language", StringComparison.InvariantCultureIgnoreCase) Then
									If aa.Name.StartsWith(langexp, StringComparison.InvariantCultureIgnoreCase) Then
										docList.Add(GetDocumentOrder(docList, aa.Name.Substring(langexp.Length)), aa)
									End If
								Else
									docList.Add(GetDocumentOrder(docList, aa.Name), aa)
								End If
							End If
						Next

						' If no attachment has the requested HTML extension, .doc attachments are
						' collected instead and converted below.
						If docList.Count <= 0 AndAlso OutputExtension = PrintEngine.OutputFormat.HTML Then
							'wenn HTML angefordert, statt HTML suchen, versuch Doc zu finden
							Dim fallbackExt As String = GetFileExtension(PrintEngine.OutputFormat.Doc)
							For d As Integer = 0 To itm.Attachments.Count - 1
								Dim aa As Attachment = itm.Attachments(d)
								If aa IsNot Nothing AndAlso String.Compare(aa.Extension, fallbackExt, True) = 0 Then
									If aa.Name.StartsWith("language", StringComparison.InvariantCultureIgnoreCase) Then
										If aa.Name.StartsWith(langexp, StringComparison.InvariantCultureIgnoreCase) Then
											docList.Add(GetDocumentOrder(docList, aa.Name.Substring(langexp.Length)), aa)
										End If
									Else
										docList.Add(GetDocumentOrder(docList, aa.Name), aa)
									End If
								End If
							Next
						End If

						For i As Integer = 0 To docList.Count - 1
							Dim a As Attachment = CType(docList.GetByIndex(i), Attachment)
							If DoExportGroupingDocument(itm, a) Then
								Dim FileName As String = GetFileName(PrintEngine.m_GroupingFileIndicator, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(a.ID), , , True)
								' A non-empty OutputFileName replaces the generated name.
								If OutputFileName <> "" Then FileName = OutputFileName
								Dim fileCopy As String = a.GetFileCopy
								' An attachment already in the requested format is moved as it is.
								' A .doc used for HTML output goes through SaveAsHTML, and its
								' copy is then deleted.
								If String.Compare(a.Extension, docExt, True) = 0 Then
									FileManager.ForceMove(fileCopy, PrintFilesPath & "\" & FileName & docExt)
								Else
									Me.SaveAsHTML(fileCopy, FileName)
									Try
										FileFunctions.DeleteFile(fileCopy)
									Catch
									End Try
								End If
								' Calls AddToFileInfo directly, so paging applies even when
								' UsePaging is off. IsCustomFile makes AfterInsert skip page setup
								' and columns.
								AddToFileInfo(FileName, ElementID, True)
							End If
						Next
					End If


				Catch ex As Exception
					m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
				Finally
					If Not oArgItem AndAlso itm IsNot Nothing Then
						itm.Close()
						itm = Nothing
					End If
				End Try
			End If
		End Sub

#Region " Printing Product "

		''' <summary>
		''' Always adds both the element and its linked item as placeholder sources.
		''' </summary>
		Protected Overridable Sub OnPrintProduct(ByVal ElementID As Long, ByVal IDs As Hashtable, ByVal AdditionalFields As Hashtable)
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)
			Dim ItemID As Long = CatalogStructure.GetValue(rowindex, "CatalogStructure_Item_ID")
			IDs.Add(ElementID, "CatalogElement.")
			IDs.Add(ItemID, "")
		End Sub

		Protected Sub PrintProduct(ByVal ElementID As Long, ByVal Extension As PrintEngine.OutputFormat)

			Dim TemplateID As Long = GetCatalogStructureTemplateID(ElementID)

			If TemplateID <> 0 Then
				Dim docCopy As String = GetTemplateCopy(CStr(TemplateID))
				If File.Exists(docCopy) Then
					m_Engine.Progress.Line3 = m_Engine.BusinessItem.GetCaptionByKey("PrintProduct")
					Dim ReplaceItems As New Hashtable
					Dim AdditionalFields As New Hashtable
					Dim FileName As String = GetFileName(PrintEngine.m_ProductFileIndicator, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(ElementID), , , True)

					OnPrintProduct(ElementID, ReplaceItems, AdditionalFields)

					PrintTemplate(docCopy, FileName, Extension, ReplaceItems, AdditionalFields)
					AddToFileInfoInner(FileName, ElementID, False)

				End If

			End If
		End Sub

#End Region

#Region " Printing ProductVariant "

		Protected Overridable Sub OnPrintProductVariant(ByVal ElementID As Long, ByVal IDs As Hashtable, ByVal AdditionalFields As Hashtable)
			Dim rowindex As Integer = GetCatalogStructureRowIndex(ElementID)
			Dim ItemID As Long = CatalogStructure.GetValue(rowindex, "CatalogStructure_Item_ID")
			IDs.Add(ElementID, "CatalogElement.")
			IDs.Add(ItemID, "")
		End Sub

		Protected Sub PrintProductVariant(ByVal ElementID As Long, ByVal Extension As PrintEngine.OutputFormat)

			Dim TemplateID As Long = GetCatalogStructureTemplateID(ElementID)

			If TemplateID <> 0 Then
				Dim docCopy As String = GetTemplateCopy(CStr(TemplateID))
				If File.Exists(docCopy) Then
					m_Engine.Progress.Line3 = m_Engine.BusinessItem.GetCaptionByKey("PrintProductVariant")
					Dim ReplaceItems As New Hashtable
					Dim AdditionalFields As New Hashtable
					Dim FileName As String = GetFileName(PrintEngine.m_ProductVariantFileIndicator, m_Engine.BusinessItem.Portal.GetItemGUIDbyID(ElementID), , , True)

					OnPrintProductVariant(ElementID, ReplaceItems, AdditionalFields)

					PrintTemplate(docCopy, FileName, Extension, ReplaceItems, AdditionalFields)
					AddToFileInfoInner(FileName, ElementID, False)

				End If
			End If
		End Sub

#End Region

		''' <summary>
		''' Creates an unsaved note linked to the catalog, with a topic chosen by the dialog type.
		''' </summary>
		Private Function CreateJournalEntry(ByVal Type As Dialog.DialogType) As BusinessItem
			Dim itm As BusinessItem = m_Engine.BusinessItem.CreateItem("f3570f5b-b39c-416c-a160-aa9b67623cf1", False)
			itm.Properties("Note_Item_ID").Value = m_Engine.CatalogID

			Select Case Type
				Case Dialog.DialogType.CD : itm.Properties("Note_Topic_Dimension_ID").Value = m_Engine.BusinessItem.Portal.GetItemIDbyGUID("4e9a7535-2496-4f48-8a7e-738b99030530")
				Case Dialog.DialogType.Print : itm.Properties("Note_Topic_Dimension_ID").Value = m_Engine.BusinessItem.Portal.GetItemIDbyGUID("aced6975-3696-4981-a910-85c6e357c7fd")
				Case Dialog.DialogType.Web : itm.Properties("Note_Topic_Dimension_ID").Value = m_Engine.BusinessItem.Portal.GetItemIDbyGUID("3df7ea42-862c-48c0-9083-2d6d7c20d509")
			End Select

			Return itm
		End Function

		''' <summary>
		''' Shows a pre-filled runtime item and returns its subject and text only when the user
		''' presses OK. False means the user cancelled. The item is closed in every case.
		''' </summary>
		Private Function AskJournalEntry(ByVal Type As Dialog.DialogType, ByRef Subject As String, ByRef Text As String) As Boolean
			Dim itm As BusinessItem = m_Engine.BusinessItem.CreateItem("07362b30-acbd-4843-8d60-3dc9c2089824", False)
			Try

				itm.AutoDispose = False
				itm.Properties("Runtime_JournalItem_ID").Value = m_Engine.CatalogID
				itm.Properties("Runtime_JournalPersonnel_ID").Value = m_Engine.BusinessItem.Portal.User.ID
				itm.Properties("Runtime_JournalCreationDate").Value = DateTime.Now

				Select Case Type
					Case Dialog.DialogType.CD : itm.Properties("Runtime_JournalTopic_Dimension_ID").Value = m_Engine.BusinessItem.Portal.GetItemIDbyGUID("4e9a7535-2496-4f48-8a7e-738b99030530")
					Case Dialog.DialogType.Print : itm.Properties("Runtime_JournalTopic_Dimension_ID").Value = m_Engine.BusinessItem.Portal.GetItemIDbyGUID("aced6975-3696-4981-a910-85c6e357c7fd")
					Case Dialog.DialogType.Web : itm.Properties("Runtime_JournalTopic_Dimension_ID").Value = m_Engine.BusinessItem.Portal.GetItemIDbyGUID("3df7ea42-862c-48c0-9083-2d6d7c20d509")
				End Select

				If itm.ShowDialog = BusinessItem.BW2DialogResult.OK Then
					Subject = itm.Properties("Runtime_JournalSubject").Value
					Text = itm.Properties("Runtime_JournalText").Value
				Else
					Return False
				End If
			Finally
				If itm IsNot Nothing Then
					itm.Close()
					itm = Nothing
				End If
			End Try

			Return True
		End Function

		''' <summary>
		''' Builds the note, fills the subject and text, and saves it. The Finally block then calls
		''' Close again.
		''' </summary>
		Private Sub AddJournalEntry(ByVal Type As Dialog.DialogType, ByVal Subject As String, ByVal Text As String)
			Dim itm As BusinessItem = CreateJournalEntry(Type)
			Try
				itm.Properties("Note_Subject").Value = Subject
				itm.Properties("Note_Text").Value = Text
				itm.SaveAndClose()
			Finally
				If itm IsNot Nothing Then
					itm.Close()
					itm = Nothing
				End If
			End Try
		End Sub

		Public Structure PrintInfo
			Public ID As Long
		End Structure

		Public Structure TreeElement
			Dim ID As Long
			Dim ParentID As Long
			Dim RowIndex As Integer
			Dim Type As CatalogElement.Type
			Dim Caption As String
			Dim FilePath As String
			Dim ProductsInfo As String
			Dim GeneralInfo As String
		End Structure

	End Class

End Namespace
