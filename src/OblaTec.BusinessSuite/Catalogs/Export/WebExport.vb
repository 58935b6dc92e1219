' Exports one catalog as per-language XML files and resized picture files for a web shop.
' OnWebExport first sizes the progress bar from GetExportCount. For each configured language it
' then sets the shared language code, target folder and file names, and calls ExportStructure and
' ExportTranslations, which read those fields. For the All range, pictures are exported once after
' the language loop. ExportStructure writes categories, attributes, product types and products
' into one document in that order. The category, product-type and product steps each filter the
' shared TableCatalogStructure and clear it in a Finally block, so the next step starts from the
' full table. WritePicture and ExportPictures build the same "<name>_<guid>_small/_med<type>" file
' names, so the XML points at the generated images.
#Region " Imports "

Imports System.Globalization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports OblaTec.BusinessSuite.Catalogs.Export.Dialog
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

#End Region

Namespace Catalogs.Export

	''' <summary>
	''' The public fields are export options read while OnWebExport runs. The engine passed to the
	''' constructor supplies database access, captions, the item cache, the catalog ID and progress
	''' reporting.
	''' </summary>
	Public Class WebExport : Inherits WebExportBase

		' Hier die Controls für den gesamten Export (keine UI-Controls!)

		' Allgemeine Parameter
		Public ShowCategoriesToLevel As Integer = 0
		''' <summary>
		''' UseDefault and Selected both write SourceType 1 for categories and give each product a
		''' CategoryLink. The other values only change the category SourceType element and its fixed
		''' companion values.
		''' </summary>
		Public ShowProductVariants As ShowProductVariant = ShowProductVariant.UseDefault
		''' <summary>
		''' UseDefault makes ExportCategories choose List or Grid for each category and load an
		''' extra copy of the structure for that. The explicit values give every category the same
		''' DisplayType.
		''' </summary>
		Public ShowProductVariantsAs As DisplayProductVariantAs = DisplayProductVariantAs.UseDefault
		''' <summary>
		''' When True, pictures are taken from documents linked to products and looked up by the
		''' variant's product ID. When False, they come from documents linked to the variant itself.
		''' </summary>
		Public SetProductVariantPictureFromProduct As Boolean = False
		''' <summary>
		''' Short uses Dimension_Code, Medium uses the caption in the export language, and Long uses
		''' both joined by a space. It applies to category names and to the CategoryName of product
		''' links, not to product-type names.
		''' </summary>
		Public CategoryTextFormat As TextFormat = TextFormat.Medium

		' Allgemeine Variablen
		Private m_FileNameTranslations As String = ""
		''' <summary>
		''' Set once per language pass in OnWebExport together with the translations file name.
		''' ExportStructure and ExportTranslations open these paths, so they only work after that
		''' assignment.
		''' </summary>
		Private m_FileNameStructure As String = ""
		''' <summary>
		''' Language code of the current pass. It is appended to column names such as ItemCaption,
		''' CECaption, Caption_Caption and Description_Description to pick that language's text, and
		''' it is written into each document's Language element.
		''' </summary>
		Private m_tmpLanguageCode As String = ""
		''' <summary>
		''' ProductTypeID for the placeholder product type and for variants whose product ID is 0.
		''' It is positive, while IDs taken from the database are written negated.
		''' </summary>
		Private m_DummyProductID As Integer = Integer.MaxValue

		''' <summary>
		''' Used by every method here for SQL access, captions, cache lookups, the catalog ID and
		''' progress.
		''' </summary>
		Private m_Engine As ExportEngine = Nothing

#Region " Enumerations "

		''' <summary>
		''' Written into the category SourceType element as its number, e.g. Latest as 7.
		''' </summary>
		Public Enum ShowProductVariant
			UseDefault = 0
			Selected = 1
			BetweenPriceRange = 2
			FromManufacturer = 3
			FromVendor = 4
			FromProductType = 5
			Latest = 7
		End Enum

		''' <summary>
		''' Only Text is used; every attribute gets it as TypeCode.
		''' </summary>
		Public Enum PropertyType
			Text = 1
			MultipleChoice = 2
			[Date] = 3
			Currency = 4
		End Enum

		''' <summary>
		''' Written into DisplayType as its number, e.g. Grid as 1 and List as 2.
		''' </summary>
		Public Enum DisplayProductVariantAs
			UseDefault = 0
			Grid = 1
			List = 2
			DetailedList = 3
		End Enum

		Public Enum TextFormat
			[Short] = 1
			Medium = 2
			[Long] = 3
		End Enum

#End Region

#Region " Functions "

		''' <summary>
		''' Hands the engine to the base class and keeps it in m_Engine for this class's own
		''' methods.
		''' </summary>
		Public Sub New(ByVal Engine As ExportEngine)
			MyBase.New(Engine)
			m_Engine = Engine
		End Sub

		''' <summary>
		''' Loads every structure node of the current catalog in node order, with the captions of
		''' the node and of its item. The five caption columns are aliased so that appending a
		''' language code selects one. Left joins keep nodes that lack a dimension or caption.
		''' UpdateLevelOrder then runs on the ID/parent-ID pair before the table is returned.
		''' </summary>
		Protected Overrides Function GetCatalogStructure() As Table
			Dim fSQL As String = "SELECT terpCatalogsStructures.* "
			fSQL += ", struct.Caption_Caption01 AS CECaption01, struct.Caption_Caption02 AS CECaption02, struct.Caption_Caption03 AS CECaption03, struct.Caption_Caption04 AS CECaption04, struct.Caption_Caption05 AS CECaption05 "
			fSQL += ", item.Caption_Caption01 AS ItemCaption01, item.Caption_Caption02 AS ItemCaption02, item.Caption_Caption03 AS ItemCaption03, item.Caption_Caption04 AS ItemCaption04, item.Caption_Caption05 AS ItemCaption05 "
			fSQL += ", Dimension_Code "
			fSQL += " FROM terpCatalogsStructures "
			fSQL += "LEFT OUTER JOIN terpDimensions ON CatalogStructure_ID = Dimension_ID "
			fSQL += "LEFT OUTER JOIN terpCaptions AS struct ON CatalogStructure_ID = struct.Caption_ID "
			fSQL += "LEFT OUTER JOIN terpCaptions AS item ON CatalogStructure_Item_ID = item.Caption_ID "
			fSQL += "WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
			fSQL += " ORDER BY CatalogStructure_NodeOrder"
			Dim tbRetVal As Table = m_Engine.BusinessItem.Portal.GetTable(fSQL)
			TableUtilities.UpdateLevelOrder(tbRetVal, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID")

			Return tbRetVal
		End Function

		''' <summary>
		''' Predicts how many IncreaseProgress calls one language pass makes, so the progress bar
		''' can be sized. Only the All range counts anything; FromCurrent and OnlyCurrent return 0.
		''' </summary>
		Private Function GetExportCount(ByVal Range As DialogBase.Range) As Integer
			Dim retval As Integer = 0

			Select Case Range

				Case DialogBase.Range.All

					If WebExportStructure Then
						' Categories
						Dim iCategoryPosition As Integer = TableCatalogStructure.Columns.Column("CatalogStructure_ItemType_Dimension_ID").Index
						' Uses the same filter and the same level rule as ExportCategories, so
						' this part of the count equals the number of Category elements written.
						TableCatalogStructure.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.ProductVariant)), True, False)
						TableCatalogStructure.Filters.Filter()

						Dim iIndex As Integer
						Dim iLevel As Integer
						Dim bIsProduct As Boolean

						For iIndex = 0 To TableCatalogStructure.RowCount - 1
							iLevel = 0
							bIsProduct = CatalogElement.GetElementType(m_Engine.BusinessItem.Portal.GetItemGUIDbyID(CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_ItemType_Dimension_ID")))) = CatalogElement.Type.Product
							' Level is computed only for non-product nodes and only when a limit
							' is set. Product nodes keep level 0 and are always counted. Example:
							' with a limit of 2, a node whose GetLevel result is 1 counts and one
							' at 2 does not.
							If ShowCategoriesToLevel > 0 AndAlso Not bIsProduct Then iLevel = Common.HierarchicalFunctions.GetLevel(CStr(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_ParentPath")))
							If ShowCategoriesToLevel = 0 OrElse iLevel < ShowCategoriesToLevel Then
								retval += 1
							End If
						Next

						' The first filter is cleared and reapplied before the grouping filter is
						' added, so the grouping filter acts alone on the full table.
						TableCatalogStructure.Filters.Clear()
						TableCatalogStructure.Filters.Filter()
						TableCatalogStructure.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Grouping)), True, False)
						TableCatalogStructure.Filters.Filter()
						retval += TableCatalogStructure.RowCount
						' Products 
						Dim iProductPos As Integer = TableCatalogStructure.GetRowIndex(m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Product)), "CatalogStructure_ItemType_Dimension_ID")
						' When no product-type row is found, ExportProducts writes a single
						' placeholder type, counted here as 1. Otherwise the number of variant
						' rows joined to the catalog's products is added.
						If iProductPos < 0 OrElse iProductPos >= TableCatalogStructure.RowCount Then
							' Es gibt keine homogenen Produkte, es kann trotzdem mit Produkttypen mit Produktvarianten gearbeitet werden
							retval += 1
						Else

							' COALESCE joins a variant with a null product ID to the product whose
							' ID equals the variant's own ID.
							Dim fSql As String = "SELECT Count(ProductVariant_ID) FROM terpProductsVariants "
							fSql += "INNER JOIN terpProducts ON COALESCE(ProductVariant_Product_ID, ProductVariant_ID) = Product_ID "
							fSql += "INNER JOIN terpCatalogsStructures ON Product_ID = CatalogStructure_Item_ID "
							fSql += "WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID

							retval += CInt(m_Engine.BusinessItem.GetSQLValue(fSql))
						End If
						' Leaves the shared structure table unfiltered for the export methods that
						' follow.
						TableCatalogStructure.Filters.Clear()
						TableCatalogStructure.Filters.Filter()
						' Attributes
						retval += TableAttributes.RowCount
					End If

					' One step per translation row, matching the loop in ExportTranslations.
					If WebExportTranslations Then
						retval += TableTranslations.RowCount
					End If

				Case DialogBase.Range.FromCurrent

				Case DialogBase.Range.OnlyCurrent

			End Select
			Return retval
		End Function

		''' <summary>
		''' Runs the whole export: it sizes the progress bar, makes one pass per entry of the comma
		''' list WebLanguages, and finally handles pictures once.
		''' </summary>
		Protected Overrides Sub OnWebExport(ByVal Range As DialogBase.Range)

			' Splitting an empty WebLanguages gives one empty entry, which maps to Language.All,
			' so at least one pass always runs.
			Dim aWebLanguages() As String = Split(WebLanguages, ",")

			' The count is multiplied by the number of passes. Example: 150 counted items and
			' WebLanguages "01,02" give 300 steps, plus one per picture row when pictures are
			' exported.
			Dim Progress As Integer = GetExportCount(Range) * (aWebLanguages.GetUpperBound(0) + 1)
			If WebExportPictures Then Progress += TablePictures.RowCount

			m_Engine.ResetProgress(Progress)

			' Basisverzeichnis festhalten
			Dim sRoot As String = WebFilesPath

			Dim iIndex As Integer

			For iIndex = 0 To aWebLanguages.GetUpperBound(0)

				' Only the codes 01 to 05 are mapped. Any other code leaves CurrentLanguage as the
				' previous pass set it.
				If aWebLanguages(iIndex) = "" Then
					CurrentLanguage = DialogBase.Language.All
				Else
					Select Case aWebLanguages(iIndex)
						Case "01"
							CurrentLanguage = DialogBase.Language.English
						Case "02"
							CurrentLanguage = DialogBase.Language.German
						Case "03"
							CurrentLanguage = DialogBase.Language.French
						Case "05"
							CurrentLanguage = DialogBase.Language.Italian
						Case "04"
							CurrentLanguage = DialogBase.Language.Spanish
					End Select
				End If

				' Set before the exporters run, because all of them read it for column names and
				' the Language element.
				m_tmpLanguageCode = m_Engine.GetLanguageCode(CurrentLanguage)

				' All shares the English caption. The text is also stored as the default progress
				' line, which ExportTranslations extends with its own caption.
				Dim LanguageDescription As String = ""
				Select Case CurrentLanguage
					Case DialogBase.Language.All, DialogBase.Language.English
						LanguageDescription = m_Engine.BusinessItem.GetCaptionByKey("InEnglish")
					Case DialogBase.Language.German
						LanguageDescription = m_Engine.BusinessItem.GetCaptionByKey("InGerman")
					Case DialogBase.Language.French
						LanguageDescription = m_Engine.BusinessItem.GetCaptionByKey("InFrench")
					Case DialogBase.Language.Spanish
						LanguageDescription = m_Engine.BusinessItem.GetCaptionByKey("InSpanish")
					Case DialogBase.Language.Italian
						LanguageDescription = m_Engine.BusinessItem.GetCaptionByKey("InItalian")
				End Select
				m_Engine.Progress.Line1 = LanguageDescription
				m_Engine.ProgressDefaultLine1 = LanguageDescription

				' Das einzelverzeichnis auf root basieren, den Sprachcode wird beim schreiben hinzugefügt
				WebFilesPath = sRoot & "\" & m_Engine.GetLanguageCaption(CurrentLanguage)

				' Das Verzeichnis anlegen.
				Try
					' If the language folder cannot be created, this pass writes into the root
					' folder instead. WebFilesPath keeps the last pass's folder after the loop.
					BW2Global.FileTools.AssertPathExists(WebFilesPath, False)
				Catch oE As Exception
					WebFilesPath = sRoot
				End Try

				' Filename festlegen
				m_FileNameStructure = WebFilesPath & "\BW2ToBVCatalogMapping.xml"
				' Both file names are fixed. A pass therefore overwrites an earlier file in the
				' same folder, e.g. when two languages fall back to the root.
				m_FileNameTranslations = WebFilesPath & "\Translations.xml"

				' FromCurrent and OnlyCurrent only show a message: once per language here and once
				' more after the loop.
				Select Case Range
					Case DialogBase.Range.All
						If WebExportStructure Then
							ExportStructure()
						End If
						If WebExportTranslations Then
							ExportTranslations()
						End If

					Case DialogBase.Range.FromCurrent
						m_Engine.BusinessItem.MsgBox("Not yet implemented", "Prime", BW2Browser.Forms.MessageBoxStyle.Information, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")

					Case DialogBase.Range.OnlyCurrent
						m_Engine.BusinessItem.MsgBox("Not yet implemented", "Prime", BW2Browser.Forms.MessageBoxStyle.Information, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
				End Select

			Next

			' Pictures do not depend on the language, so they are exported once after all passes.
			Select Case Range
				Case DialogBase.Range.All
					If WebExportPictures Then
						ExportPictures()
					End If

				Case DialogBase.Range.FromCurrent
					m_Engine.BusinessItem.MsgBox("Not yet implemented", "Prime", BW2Browser.Forms.MessageBoxStyle.Information, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")


				Case DialogBase.Range.OnlyCurrent
					m_Engine.BusinessItem.MsgBox("Not yet implemented", "Prime", BW2Browser.Forms.MessageBoxStyle.Information, BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")

				Case Else
					' Do nothing
			End Select

		End Sub


		''' <summary>
		''' Writes the two image-path elements for one item, choosing among the tbDocs rows whose
		''' Item_ID equals ID. A picture whose name starts with "language", the current code in
		''' lower case and an underscore wins. Otherwise the first picture found is used. If there
		''' is none, only a trace line is logged and no element is written. Example: with code "02",
		''' the picture "language02_front" is preferred over "back".
		''' </summary>
		Private Sub WritePicture(ByVal XML As XmlTextWriter, ByVal IsCategory As Boolean, ByVal tbDocs As Table, ByVal ID As Long)
			Dim strItemGuid As String = ""

			Dim iItemRow As Integer = tbDocs.GetRowIndex(ID, "Item_ID")
			' The Item_GUID of the first row for the item becomes part of the file name, matching
			' the names ExportPictures creates.
			If iItemRow >= 0 AndAlso iItemRow < tbDocs.RowCount Then strItemGuid = CStr(tbDocs.GetValue(iItemRow, "Item_GUID"))

			' Both tables are keyed by row index. ht holds document names and ht2 the
			' Document_Type values, which are appended as the file suffix.
			Dim ht As New Hashtable
			Dim ht2 As New Hashtable

			Dim i As Integer
			For i = 0 To tbDocs.RowCount - 1
				If CLng(tbDocs.GetValue(i, "Item_ID")) = ID Then
					ht.Add(i, CStr(tbDocs.GetValue(i, "Document_Name")) & "")
					ht2.Add(i, CStr(tbDocs.GetValue(i, "Document_Type")) & "")
				End If
			Next

			If ht.Count > 0 Then
				Dim sImageFilename As String = ""
				Dim strDocumentName As String = ""
				Dim strCurrentLanguage As String = "language" & m_tmpLanguageCode.ToLower(CultureInfo.InvariantCulture) & "_"

				'Wähle die sprachen Spezifische Grafik aus
				Dim iEnum As IEnumerator = ht.Keys.GetEnumerator
				' Hashtable enumeration order is not the row order, so when several pictures
				' match, the table order does not decide which one is taken.
				Do While iEnum.MoveNext
					Dim strDoc As String = CStr(ht(iEnum.Current))
					Dim strDocType As String = CStr(ht2(iEnum.Current))
					If IsPicture(strDocType) AndAlso strDoc.StartsWith(strCurrentLanguage, StringComparison.InvariantCultureIgnoreCase) Then
						strDocumentName = strDoc
						sImageFilename = strDocType
						Exit Do
					End If
				Loop

				'Kein Sprach-Spezifischen Bild gefunden, dann wähle irgend ein Bild aus
				If strDocumentName = "" Then
					' Reset restarts the same key enumeration for the fallback search. Each
					' non-picture document passed over on the way is logged.
					iEnum.Reset()
					Do While iEnum.MoveNext
						Dim strDoc As String = CStr(ht(iEnum.Current))
						Dim strDocType As String = CStr(ht2(iEnum.Current))
						If IsPicture(strDocType) Then
							strDocumentName = strDoc
							sImageFilename = strDocType
							Exit Do
						Else
							If IsCategory Then
								m_Engine.BusinessItem.Portal.Trace.Log("CatalogElement ProductTypeID: " & ID & " word.document: " & strDoc & strDocType & " ignored. Allows .gif, .jpg or .jpeg pictures.", Me)
							Else
								m_Engine.BusinessItem.Portal.Trace.Log("ProductID: " & ID & " word.document: " & strDoc & strDocType & " ignored. Allows .gif, .jpg or .jpeg pictures.", Me)
							End If
						End If
					Loop
				End If

				If strDocumentName = "" Then
					If IsCategory Then
						m_Engine.BusinessItem.Portal.Trace.Log("Image for CatalogElement with ProductTypeID: " & ID & " not found.", Me)
					Else
						m_Engine.BusinessItem.Portal.Trace.Log("Image for ProductID: " & ID & " not found.", Me)
					End If
				Else
					If IsCategory Then
						' Example: name "front", GUID g and type ".jpg" give
						' images\Categories\front_g_small.jpg and
						' images\Categories\front_g_med.jpg.
						XML.WriteElementString("ImageURL", "images\Categories\" & strDocumentName & "_" & strItemGuid & "_small" & sImageFilename)
						XML.WriteElementString("BannerImageURL", "images\Categories\" & strDocumentName & "_" & strItemGuid & "_med" & sImageFilename)
					Else
						XML.WriteElementString("ImageFileSmall", "images\products\" & strDocumentName & "_" & strItemGuid & "_small" & sImageFilename)
						XML.WriteElementString("ImageFileMedium", "images\products\" & strDocumentName & "_" & strItemGuid & "_med" & sImageFilename)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Writes one Category element for each structure node that passes the filter and the level
		''' limit. Each element gets negated IDs, a name built by CategoryTextFormat, a description
		''' and picture for product nodes, and display settings. Descriptions, documents and, for
		''' UseDefault display, a second copy of the structure are loaded in one GetTables call
		''' before the loop.
		''' </summary>
		Public Overridable Sub ExportCategories(ByVal XML As XmlTextWriter)

			Dim iCategoryPosition As Integer = TableCatalogStructure.Columns.Column("CatalogStructure_ItemType_Dimension_ID").Index
			TableCatalogStructure.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.ProductVariant)), True, False)
			TableCatalogStructure.Filters.Filter()

			Dim iOffset As Integer = 1
			' iOffset is the last index of the query array. With 1, descriptions and documents are
			' loaded; with 2, the structure query that UseDefault display needs is added.
			If ShowProductVariantsAs = DisplayProductVariantAs.UseDefault Then iOffset = 2

			Dim aTable(iOffset) As String

			Try

				' Impose the Count
				If TableCatalogStructure.RowCount > 0 Then


					Dim sCategoryProgress As String = m_Engine.BusinessItem.GetCaptionByKey("ExportCatalogElements")

					Dim sSQL As String = ""

					' Create all Tables in a single query
					Dim iIndex As Integer

					Dim iItemID As Long
					Dim sItemID As String = ""

					' Builds the comma list of item IDs for the IN clause. It cannot be empty here
					' because the table has rows.
					For iIndex = 0 To TableCatalogStructure.RowCount - 1 ' Multiples
						iItemID = CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_Item_ID"))
						If sItemID = "" Then
							sItemID = CStr(iItemID)
						Else
							sItemID &= "," & iItemID
						End If
					Next

					aTable(0) = "SELECT Description_ID, Description_Description" & m_tmpLanguageCode & " AS CurrentCaption FROM terpDescriptions WHERE Description_ID IN (" & sItemID & ")"

					sSQL = "SELECT Item_ID, Item_GUID, Document_Name, Document_Type FROM terpDocuments "
					sSQL += "INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID "
					sSQL += "INNER JOIN terpProducts ON DocumentLink_Item_ID = Product_ID "
					sSQL += "INNER JOIN tbw2Items ON Item_ID = Product_ID"

					aTable(1) = sSQL

					If iOffset > 1 Then
						sSQL = "SELECT CatalogStructure_ID, CatalogStructure_Parent_CatalogStructure_ID, CatalogStructure_ItemType_Dimension_ID "
						sSQL += "FROM terpCatalogsStructures WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
						aTable(2) = sSQL
					End If

					' The tables come back in the order of the query array.
					Dim dt() As Table = m_Engine.BusinessItem.Portal.GetTables(aTable)

					Dim tbDescriptions As Table = dt(0)
					Dim tbDocs As Table = dt(1)
					Dim tbPVs As Table = Nothing
					If iOffset > 1 Then tbPVs = dt(2)

					XML.WriteStartElement("Categories")

					For iIndex = 0 To TableCatalogStructure.RowCount - 1

						Dim strParentHiarchyPath As String = CStr(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_ParentPath"))

						Dim iLevel As Integer = 0

						' Product nodes are exempt from the level limit and are re-parented below
						' when a limit is set.
						Dim bIsProduct As Boolean = CatalogElement.GetElementType(m_Engine.BusinessItem.Portal.GetItemGUIDbyID(CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_ItemType_Dimension_ID")))) = CatalogElement.Type.Product

						If ShowCategoriesToLevel > 0 AndAlso Not bIsProduct Then iLevel = Common.HierarchicalFunctions.GetLevel(strParentHiarchyPath)
						If ShowCategoriesToLevel = 0 OrElse iLevel < ShowCategoriesToLevel Then
							XML.WriteStartElement("Category")

							Dim iCategroyID As Long = CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_ID"))
							Dim iItemTypeID As Long = CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_Item_ID"))
							Dim iParentGroup As Long = CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_Parent_CatalogStructure_ID"))

							Dim iCaptionPosition As Integer = TableCatalogStructure.GetRowIndex(iCategroyID, "CatalogStructure_ID")
							Dim sName As String = m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(iCategroyID)
							' Falls back to the item's text when the cache returns nothing or just
							' echoes the ID. sName only feeds the progress display.
							If sName = "" OrElse sName = CStr(iCategroyID) Then sName = m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(iItemTypeID) ' Name fallback

							m_Engine.IncreaseProgress(sCategoryProgress, sName)

							If ShowCategoriesToLevel > 0 Then
								' Parent Category neu festlegen!
								If bIsProduct Then
									Dim astrHierarchy() As String = Split(strParentHiarchyPath, ";")
									' A product node is hung under its ancestor at the limit
									' depth: ParentPath is split on semicolons and entry
									' ShowCategoriesToLevel-1 is taken. Example: path "5;12;30"
									' with a limit of 2 gives parent 12.
									iParentGroup = CLng(astrHierarchy(ShowCategoriesToLevel - 1))
								End If
							End If

							' Namen des Buttons festlegen
							Dim sCatName As String = ""
							If bIsProduct Then
								sCatName = CStr(TableCatalogStructure.GetValue(iCaptionPosition, "ItemCaption" & m_tmpLanguageCode))
							Else
								Select Case CategoryTextFormat
									Case TextFormat.Short
										sCatName = CStr(TableCatalogStructure.GetValue(iCaptionPosition, "Dimension_Code"))

									Case TextFormat.Medium
										sCatName = CStr(TableCatalogStructure.GetValue(iCaptionPosition, "CECaption" & m_tmpLanguageCode))

									Case TextFormat.Long
										sCatName = CStr(TableCatalogStructure.GetValue(iCaptionPosition, "Dimension_Code")) & " " & CStr(TableCatalogStructure.GetValue(iCaptionPosition, "CECaption" & m_tmpLanguageCode))

									Case Else

								End Select
							End If

							' IDs are negated, so 42 is written as "-42". ParentID is left out for
							' top-level nodes (parent 0), which get ShowInTopMenu 1 instead.
							XML.WriteElementString("ID", CStr(iCategroyID * -1))
							If iParentGroup <> 0 Then
								XML.WriteElementString("ParentID", CStr(iParentGroup * -1))
							End If
							' The broken-bar character becomes a space. The cleaned name is reused
							' for the three meta fields.
							sCatName = Replace(sCatName, "¦", " ")
							XML.WriteElementString("Name", sCatName)

							' Beschreibung und Bilder lesen
							Dim iRowPosition As Integer
							Dim strDescription As String
							If bIsProduct Then
								iRowPosition = tbDescriptions.GetRowIndex(iItemTypeID, "Description_ID")
								If iRowPosition >= 0 AndAlso iRowPosition < tbDescriptions.RowCount Then
									strDescription = CStr(tbDescriptions.GetValue(iRowPosition, "CurrentCaption"))
									XML.WriteElementString("Description", GetFormattedDescription(strDescription))
								End If
							End If

							XML.WriteElementString("MetaTitle", sCatName)
							XML.WriteElementString("MetaKeywords", sCatName)
							XML.WriteElementString("MetaDescription", sCatName)

							' Bild auf Dokument suchen.
							If bIsProduct Then
								WritePicture(XML, True, tbDocs, iItemTypeID)
							End If

							XML.WriteElementString("ShowTitle", CStr(1))
							XML.WriteElementString("ShowDescription", CStr(1))

							' Gilt jetzt für alle, hat keine Auswirkung im BVC !
							Select Case ShowProductVariants
								' UseDefault is written as Selected. The price, manufacturer,
								' vendor and count companions are fixed zeros. FromProductType
								' also writes the node's negated item ID as TypeID.
								Case ShowProductVariant.UseDefault, ShowProductVariant.Selected
									XML.WriteElementString("SourceType", CStr(ShowProductVariant.Selected))
								Case ShowProductVariant.FromProductType
									XML.WriteElementString("SourceType", CStr(ShowProductVariant.FromProductType))
									XML.WriteElementString("TypeID", CStr(iItemTypeID * -1))
								Case ShowProductVariant.BetweenPriceRange
									XML.WriteElementString("SourceType", CStr(ShowProductVariant.BetweenPriceRange))
									XML.WriteElementString("PriceRangeLow", CStr(0))
									XML.WriteElementString("PriceRangeHigh", CStr(0))

								Case ShowProductVariant.FromManufacturer
									XML.WriteElementString("SourceType", CStr(ShowProductVariant.FromManufacturer))
									XML.WriteElementString("ManufacturerID", CStr(0))
								Case ShowProductVariant.FromVendor
									XML.WriteElementString("SourceType", CStr(ShowProductVariant.FromVendor))
									XML.WriteElementString("VendorID", CStr(0))
								Case ShowProductVariant.Latest
									XML.WriteElementString("SourceType", CStr(ShowProductVariant.Latest))
									XML.WriteElementString("LatestProductCount", CStr(0))
							End Select

							Select Case ShowProductVariantsAs
								Case DisplayProductVariantAs.UseDefault
									' Find out whether this is a Grouping without any products
									Dim bIsGroup As Boolean = False
									' Looks at the first node whose parent is this category. If
									' that child is a Grouping, the category is shown as a List
									' with ListSize 10; otherwise, including when it has no child,
									' it is shown as a 3x2 grid.
									iRowPosition = tbPVs.GetRowIndex(iCategroyID, "CatalogStructure_Parent_CatalogStructure_ID")
									If iRowPosition >= 0 AndAlso iRowPosition < tbPVs.RowCount Then
										bIsGroup = CatalogElement.GetElementType(m_Engine.BusinessItem.Portal.GetItemGUIDbyID(CLng(tbPVs.GetValue(iRowPosition, "CatalogStructure_ItemType_Dimension_ID")))) = CatalogElement.Type.Grouping
									End If

									If bIsGroup Then
										XML.WriteElementString("DisplayType", CStr(DisplayProductVariantAs.List))
										XML.WriteElementString("ListSize", CStr(10))
									Else
										XML.WriteElementString("DisplayType", CStr(DisplayProductVariantAs.Grid))
										XML.WriteElementString("GridColumns", CStr(3))
										XML.WriteElementString("GridRows", CStr(2))
									End If

								Case DisplayProductVariantAs.Grid
									XML.WriteElementString("DisplayType", CStr(DisplayProductVariantAs.Grid))
									XML.WriteElementString("GridColumns", CStr(3))
									XML.WriteElementString("GridRows", CStr(2))

								Case DisplayProductVariantAs.List
									XML.WriteElementString("DisplayType", CStr(DisplayProductVariantAs.List))
									XML.WriteElementString("ListSize", CStr(10))
								Case DisplayProductVariantAs.DetailedList
									XML.WriteElementString("DisplayType", CStr(DisplayProductVariantAs.DetailedList))
									XML.WriteElementString("DetailListSize", CStr(5))

								Case Else

							End Select
							XML.WriteElementString("CustomPageOn", CStr(0))

							If iParentGroup = 0 Then
								XML.WriteElementString("ShowInTopMenu", CStr(1))
							Else
								XML.WriteElementString("ShowInTopMenu", CStr(0))
							End If
							XML.WriteElementString("Hidden", CStr(0))

							XML.WriteEndElement()
						End If

						' Checked after each node, so a cancel ends the export with an exception
						' while the Finally still clears the filter.
						If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

					Next

					XML.WriteEndElement()

				End If

			Finally
				' Clearing and reapplying leaves TableCatalogStructure unfiltered for the next
				' exporter, also when an exception leaves this method.
				TableCatalogStructure.Filters.Clear()
				TableCatalogStructure.Filters.Filter()
			End Try

		End Sub

		''' <summary>
		''' Writes every row of TableAttributes as a ProductProperty with a negated ID, TypeCode
		''' Text and both display flags set to 1. No filter is applied.
		''' </summary>
		Public Overridable Sub ExportAttributes(ByVal XML As XmlTextWriter)
			XML.WriteStartElement("ProductProperties")

			Dim sAttributeProgress As String = m_Engine.BusinessItem.GetCaptionByKey("ExportAttributes")

			Dim dID As Long
			Dim sID As String
			Dim sName As String
			Dim sCaption As String

			Dim iIndex As Integer
			For iIndex = 0 To TableAttributes.RowCount - 1        ' Gilt für immer alles zu synchronisieren

				dID = CLng(TableAttributes.GetValue(iIndex, "Attribute_ID"))
				sName = CStr(TableAttributes.GetValue(iIndex, "Attribute_Name"))
				' Caption in the export language; broken-bar characters in it become HTML line
				' breaks, while names elsewhere get spaces. The progress text uses the caption in
				' the user's own language instead.
				sCaption = CStr(TableAttributes.GetValue(iIndex, "Caption_Caption" & m_tmpLanguageCode))

				' Neu: Replace ¦ durch <br>
				sCaption = Replace(sCaption, "¦", "<br>", 1, -1, CompareMethod.Text)

				' Progress
				m_Engine.IncreaseProgress(sAttributeProgress, CStr(TableAttributes.GetValue(iIndex, "Caption_Caption" & m_Engine.BusinessItem.Portal.User.CurrentLanguage)))

				' Elemente übertragen
				XML.WriteStartElement("ProductProperty")

				sID = CStr(dID * -1)

				XML.WriteElementString("ID", sID)
				XML.WriteElementString("PropertyName", sName)
				XML.WriteElementString("DisplayName", sCaption)
				XML.WriteElementString("DisplayOnSite", CStr(1))
				XML.WriteElementString("DisplayToDropShipper", CStr(1))
				XML.WriteElementString("TypeCode", CStr(PropertyType.Text))

				XML.WriteEndElement()

				If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

			Next

			XML.WriteEndElement()
		End Sub

		''' <summary>
		''' Writes one ProductType for each product node in the structure, listing its attributes as
		''' ProductTypeProperty entries. When there are no product nodes, a single placeholder type
		''' with m_DummyProductID is written, which variants without a product reference.
		''' </summary>
		Public Overridable Sub ExportProducts(ByVal XML As XmlTextWriter)

			Dim iCategoryPosition As Integer = TableCatalogStructure.Columns.Column("CatalogStructure_ItemType_Dimension_ID").Index
			TableCatalogStructure.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Product)), False, False)
			TableCatalogStructure.Filters.Filter()

			' Loads the attribute links of all the catalog's products at once. The loop narrows
			' this table per product with a filter instead of running a query for each product.
			Dim sSqlString As String = "SELECT Attribute_ID, Attribute_Name, ItemAttribute_Item_ID, ItemAttribute_SortOrder, Caption_Caption01, Caption_Caption02, Caption_Caption03, Caption_Caption04, Caption_Caption05 "
			sSqlString += "FROM terpCatalogsStructures INNER JOIN terpProducts ON Product_ID = CatalogStructure_Item_ID "
			sSqlString += "INNER JOIN terpItemsAttributes ON ItemAttribute_Item_ID = Product_ID "
			sSqlString += "INNER JOIN terpAttributes ON Attribute_ID = ItemAttribute_Attribute_ID "
			sSqlString += "LEFT OUTER JOIN terpCaptions ON Caption_ID = Attribute_ID "
			sSqlString += "WHERE ItemAttribute_Item_ID = Product_ID AND CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
			Dim tbPA As Table = m_Engine.BusinessItem.Portal.GetTable(sSqlString)
			Try
				XML.WriteStartElement("ProductTypes")

				' The placeholder branch counts one progress step, matching the 1 added in
				' GetExportCount.
				If TableCatalogStructure.RowCount <= 0 Then

					m_Engine.IncreaseProgress(m_Engine.BusinessItem.GetCaptionByKey("ExportProducts"), m_Engine.BusinessItem.GetCaptionByKey("DummyProductType"))

					XML.WriteStartElement("ProductType")
					XML.WriteElementString("ID", CStr(m_DummyProductID))
					XML.WriteElementString("ProductTypeName", "Empty")
					XML.WriteEndElement()

					If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

				Else

					Dim sProductTypeProgress As String = m_Engine.BusinessItem.GetCaptionByKey("ExportProducts")

					Dim iIndex As Integer
					For iIndex = 0 To TableCatalogStructure.RowCount - 1

						XML.WriteStartElement("ProductType")

						Dim iGroupID As Long = CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_ID"))

						Dim iRowPosition As Integer = TableCatalogStructure.GetRowIndex(iGroupID, "CatalogStructure_ID")

						Dim iProductID As Long = CLng(TableCatalogStructure.GetValue(iIndex, "CatalogStructure_Item_ID"))
						Dim sProductName As String = CStr(TableCatalogStructure.GetValue(iRowPosition, "ItemCaption" & m_tmpLanguageCode))
						' Product ID 17 becomes type ID "-17". Variants negate their product ID
						' the same way for ProductTypeID, which links them to this type.
						Dim sProductTypeID As String = CStr(iProductID * -1)

						' Name to Remove "Bad words"
						sProductName = Replace(sProductName, "¦", " ")

						m_Engine.IncreaseProgress(sProductTypeProgress, m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(iProductID))

						XML.WriteElementString("ID", sProductTypeID)
						XML.WriteElementString("ProductTypeName", sProductName)

						XML.WriteStartElement("ProductTypeProperties")

						' Cleared after the inner loop so that the next product filters the full
						' attribute table again.
						tbPA.Filters.Add(tbPA.Columns.Column("ItemAttribute_Item_ID").Index, FilterOperator.Equal, iProductID, False, False)
						tbPA.Filters.Filter()

						Dim iInnerIndex As Integer
						For iInnerIndex = 0 To tbPA.RowCount - 1
							XML.WriteStartElement("ProductTypeProperty")
							XML.WriteElementString("ProductTypeID", sProductTypeID)
							XML.WriteElementString("ProductPropertyID", CStr(CLng(tbPA.GetValue(iInnerIndex, "Attribute_ID")) * -1))
							' SortOrder passes through Double and CStr, so it is written in the
							' current culture's number format.
							XML.WriteElementString("SortOrder", CStr(CDbl(tbPA.GetValue(iInnerIndex, "ItemAttribute_SortOrder"))))
							XML.WriteEndElement()
						Next

						tbPA.Filters.Clear()
						tbPA.Filters.Filter()

						XML.WriteEndElement()

						XML.WriteEndElement()

						If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

					Next
				End If

				XML.WriteEndElement()

			Finally
				TableCatalogStructure.Filters.Clear()
				TableCatalogStructure.Filters.Filter()
			End Try

		End Sub

		''' <summary>
		''' Writes one Product element per variant. Normally the catalog's variant nodes are the
		''' source. When the catalog has none (bFromVariants), variants are found through the
		''' products in the structure, and each row carries its product's node. Documents, attribute
		''' values and variant data come from one GetTables call; descriptions come from a second
		''' query.
		''' </summary>
		Public Overridable Sub ExportProductVariants(ByVal XML As XmlTextWriter)

			Dim iCategoryPosition As Integer = TableCatalogStructure.Columns.Column("CatalogStructure_ItemType_Dimension_ID").Index
			TableCatalogStructure.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.ProductVariant)), False, False)
			TableCatalogStructure.Filters.Filter()
			Try
				' Load tables outside loop to conserve performance!
				Dim tbStructure As Table = TableCatalogStructure

				Dim bFromVariants As Boolean = tbStructure.RowCount <= 0

				Dim aTable(2) As String
				' Picture Table
				Dim sSql As String = ""

				' The document query decides whose pictures are available, products' or variants'.
				' The WritePicture call below picks the ID the same way.
				If SetProductVariantPictureFromProduct Then
					' Load pictures from Product directly, multiple pictures per product possible!
					sSql = "SELECT Item_ID, Item_GUID, Document_Name, Document_Type FROM terpDocuments "
					sSql += "INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID "
					sSql += "INNER JOIN terpProducts ON DocumentLink_Item_ID = Product_ID "
					sSql += "INNER JOIN tbw2Items ON Item_ID = Product_ID"

				Else
					' Load pictures from ProductVariants, multiple pictures per variant possible!
					sSql = "SELECT Item_ID, Item_GUID, Document_Name, Document_Type FROM terpDocuments "
					sSql += "INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID "
					sSql += "INNER JOIN terpProductsVariants ON DocumentLink_Item_ID = ProductVariant_ID "
					sSql += "INNER JOIN tbw2Items ON Item_ID = ProductVariant_ID"

				End If

				aTable(0) = sSql

				' Attributes
				sSql = "SELECT *, Caption_Caption" & m_tmpLanguageCode & " AS CurrentCaption "
				' CurrentCaption aliases the caption in the export language. The table has one row
				' per attribute value, and the loop below consumes it row by row.
				sSql += "FROM terpAttributes "
				sSql += "LEFT OUTER JOIN terpCaptions ON Caption_ID = Attribute_ID "
				sSql += "INNER JOIN terpAttributesValues ON AttributeValue_Attribute_ID = Attribute_ID "

				aTable(1) = sSql

				If bFromVariants Then

					' Uses the same caption aliases as GetCatalogStructure, so the loop reads
					' names the same way in both modes. Product_ID is renamed
					' ProductVariant_Product_ID, so a variant without its own product ID reports
					' the product it was joined to.
					sSql = "SELECT terpCatalogsStructures.*, ProductVariant_ID, ProductVariant_Code, ProductVariant_StatusToDate, ProductVariant_StatusFromDate, Product_ID AS ProductVariant_Product_ID"
					sSql += ", struct.Caption_Caption01 AS CECaption01, struct.Caption_Caption02 AS CECaption02, struct.Caption_Caption03 AS CECaption03, struct.Caption_Caption04 AS CECaption04, struct.Caption_Caption05 AS CECaption05 "
					sSql += ", item.Caption_Caption01 AS ItemCaption01, item.Caption_Caption02 AS ItemCaption02, item.Caption_Caption03 AS ItemCaption03, item.Caption_Caption04 AS ItemCaption04, item.Caption_Caption05 AS ItemCaption05 "
					sSql += ", Dimension_Code "
					sSql += "FROM terpProductsVariants "
					sSql += "INNER JOIN terpProducts ON COALESCE(ProductVariant_Product_ID, ProductVariant_ID) = Product_ID "
					sSql += "INNER JOIN terpCatalogsStructures ON Product_ID = CatalogStructure_Item_ID "
					sSql += "LEFT OUTER JOIN terpDimensions ON CatalogStructure_ID = Dimension_ID "
					sSql += "LEFT OUTER JOIN terpCaptions AS struct ON CatalogStructure_ID = struct.Caption_ID "
					sSql += "LEFT OUTER JOIN terpCaptions AS item ON Product_ID = item.Caption_ID "
					sSql += "WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
					sSql += " ORDER BY CatalogStructure_NodeOrder"

					aTable(2) = sSql

				Else

					' Variant details for the catalog's variant nodes; the loop looks rows up by
					' ProductVariant_ID.
					sSql = "SELECT ProductVariant_ID, ProductVariant_Code, ProductVariant_StatusToDate, ProductVariant_StatusFromDate, ProductVariant_Product_ID "
					sSql += "FROM terpProductsVariants "
					sSql += "INNER JOIN terpCatalogsStructures ON ProductVariant_ID = CatalogStructure_Item_ID "
					sSql += "WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
					aTable(2) = sSql

				End If

				Dim dt() As Table = m_Engine.BusinessItem.Portal.GetTables(aTable)

				Dim tbDocs As Table = dt(0)
				Dim tbAttrValues As Table = dt(1)
				Dim tbPV As Table = dt(2)

				If bFromVariants Then
					' In this mode the variant table itself becomes the structure, and level order
					' is computed for it as for the main structure table.
					tbStructure = tbPV
					TableUtilities.UpdateLevelOrder(tbStructure, "CatalogStructure_ID", "CatalogStructure_Parent_CatalogStructure_ID")
				End If

				If tbStructure.RowCount > 0 Then

					Dim i As Integer

					Dim sItemIDs As String = ""

					For i = 0 To tbStructure.RowCount - 1

						Dim iItemID As Long = 0
						iItemID = CLng(tbStructure.GetValue(i, "CatalogStructure_Item_ID"))

						If sItemIDs = "" Then
							sItemIDs = CStr(iItemID)
						Else
							sItemIDs &= "," & iItemID
						End If

					Next

					' Descriptions
					sSql = "SELECT Description_ID, Description_Description" & m_tmpLanguageCode & " AS CurrentCaption FROM terpDescriptions WHERE Description_ID IN (" & sItemIDs & ")"
					' Descriptions keyed by the item ID of each structure row, fetched only when
					' there is at least one row, so the IN list is never empty.
					Dim tbDescriptions As Table = m_Engine.BusinessItem.Portal.GetTable(sSql)

					XML.WriteStartElement("Products")

					For i = 0 To tbStructure.RowCount - 1

						XML.WriteStartElement("Product")

						Dim iItemID As Long = 0
						Dim iCategoryID As Long = 0

						' The category link targets the product's own node in variant mode and the
						' variant node's parent otherwise.
						If bFromVariants Then
							iItemID = CLng(tbStructure.GetValue(i, "ProductVariant_ID"))
							iCategoryID = CLng(tbStructure.GetValue(i, "CatalogStructure_ID"))
						Else
							iItemID = CLng(tbStructure.GetValue(i, "CatalogStructure_Item_ID"))
							iCategoryID = CLng(tbStructure.GetValue(i, "CatalogStructure_Parent_CatalogStructure_ID"))
						End If

						m_Engine.IncreaseProgress(m_Engine.BusinessItem.GetCaptionByKey("ExportProductVariants"), m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(iItemID))

						Dim iIDx As Integer = i
						' iIDx points to the tbPV row that holds the code, dates and product ID.
						' In variant mode this is the same row as i.
						If Not bFromVariants Then iIDx = tbPV.GetRowIndex(iItemID, "ProductVariant_ID")

						Dim sCategoryName As String = ""
						Select Case CategoryTextFormat
							Case TextFormat.Short
								sCategoryName = CStr(tbStructure.GetValue(i, "Dimension_Code"))
							Case TextFormat.Medium
								sCategoryName = CStr(tbStructure.GetValue(i, "CECaption" & m_tmpLanguageCode))
							Case TextFormat.Long
								sCategoryName = CStr(tbStructure.GetValue(i, "Dimension_Code")) & " " & CStr(tbStructure.GetValue(i, "CECaption" & m_tmpLanguageCode))
						End Select

						Dim sName As String = CStr(tbStructure.GetValue(i, "ItemCaption" & m_tmpLanguageCode))
						Dim sItemId As String = CStr(iItemID * -1)

						' The variant code, not the negated ID, is written as the product ID.
						' CategoryLink and property values use the negated ID.
						XML.WriteElementString("ID", CStr(tbPV.GetValue(iIDx, "ProductVariant_Code")))
						' Now.ToString formats the creation time in the current culture.
						XML.WriteElementString("CreationDate", Now.ToString)

						Select Case ShowProductVariants
							Case ShowProductVariant.UseDefault, ShowProductVariant.Selected
								' Category Links
								XML.WriteStartElement("CategoryLinks")

								XML.WriteStartElement("CategoryLink")
								XML.WriteElementString("ProductID", sItemId)
								XML.WriteElementString("CategoryID", CStr(iCategoryID * -1))
								XML.WriteElementString("CategoryName", sCategoryName)
								XML.WriteEndElement()

								XML.WriteEndElement()
						End Select

						Dim dToDate As Date = CDate(tbPV.GetValue(iIDx, "ProductVariant_StatusToDate"))
						Dim dFromDate As Date = CDate(tbPV.GetValue(iIDx, "ProductVariant_StatusFromDate"))
						' Status is 1 only when today lies inside the validity range; a date with
						' zero ticks counts as open. Example: a from-date in the past and an unset
						' to-date give 1, and a to-date before today gives 0.
						If dFromDate.Ticks = 0 OrElse dFromDate <= Date.Today Then
							If dToDate.Ticks = 0 OrElse dToDate >= Date.Today Then
								XML.WriteElementString("Status", CStr(1))
							Else
								XML.WriteElementString("Status", CStr(0))
							End If
						Else
							XML.WriteElementString("Status", CStr(0))
						End If

						Dim iProductID As Long = CLng(tbPV.GetValue(iIDx, "ProductVariant_Product_ID"))
						' Variants without a product reference the placeholder type written by
						' ExportProducts.
						If iProductID = 0 Then
							XML.WriteElementString("ProductTypeID", CStr(m_DummyProductID))
						Else
							XML.WriteElementString("ProductTypeID", CStr(iProductID * -1))
						End If
						sName = Replace(sName, "¦", " ")
						XML.WriteElementString("ProductName", sName)

						' Beschreibung und Bilder lesen
						Dim iRowPosition As Integer = tbDescriptions.GetRowIndex(iItemID, "Description_ID")
						If iRowPosition >= 0 AndAlso iRowPosition < tbDescriptions.RowCount Then
							Dim strDescription As String = CStr(tbDescriptions.GetValue(iRowPosition, "CurrentCaption"))
							XML.WriteElementString("LongDescription", GetFormattedDescription(strDescription))
						End If

						' Default Value 0
						XML.WriteElementString("SiteCost", CStr(0))
						' Prices, tax, shipping and inventory are fixed defaults. Only the ID,
						' names, status, type, description, pictures and properties come from the
						' catalog.
						XML.WriteElementString("ListPrice", CStr(0))
						XML.WriteElementString("SitePrice", CStr(0))

						XML.WriteElementString("TaxExempt", CStr(0))
						XML.WriteElementString("TaxClass", CStr(0))

						XML.WriteElementString("NonShipping", CStr(0))
						XML.WriteElementString("ShipSeparately", CStr(0))

						' Shipping -> No information in BW2 -> Default value
						XML.WriteElementString("DropShipMode", CStr(1))
						XML.WriteElementString("ShippingWeight", CStr(0))
						XML.WriteElementString("ShippingLength", CStr(0))
						XML.WriteElementString("ShippingWidth", CStr(0))
						XML.WriteElementString("ShippingHeight", CStr(0))

						' In variant mode, or when product pictures are requested, pictures are
						' looked up by product ID; otherwise by the variant's own ID.
						If bFromVariants OrElse SetProductVariantPictureFromProduct Then
							WritePicture(XML, False, tbDocs, iProductID)
						Else
							WritePicture(XML, False, tbDocs, iItemID)
						End If

						XML.WriteElementString("MinimumQty", CStr(1))
						XML.WriteElementString("VariantDisplayMode", CStr(3))
						XML.WriteElementString("InventoryAvailableQty", CStr(1))
						XML.WriteElementString("InventoryLowStockNotice", CStr(1))
						XML.WriteElementString("InventoryStatus", CStr(1))
						XML.WriteElementString("InventoryNotAvailableStatus", CStr(1))
						XML.WriteElementString("GiftWrapAllowed", CStr(0))

						' Properties
						XML.WriteStartElement("ProductPropertyValues")

						' Values are found by the variant's product ID. Each written row is
						' deleted and the lookup repeated, so the loop ends when no row is left
						' for that product, and a later variant of the same product finds none.
						Dim iCurrentRow As Integer = tbAttrValues.GetRowIndex(iProductID, "AttributeValue_Item_ID")
						Dim iPropertyID As Long
						Dim sValue As String
						While iCurrentRow >= 0 AndAlso iCurrentRow < tbAttrValues.RowCount

							XML.WriteStartElement("ProductPropertyValue")
							iPropertyID = CLng(tbAttrValues.GetValue(iCurrentRow, "Attribute_ID"))
							sValue = CStr(tbAttrValues.GetValue(iCurrentRow, "AttributeValue_Value"))
							' A nonzero Attribute_BO_ID marks the value as an item ID, which is
							' replaced by that item's text.
							If CLng(tbAttrValues.GetValue(iCurrentRow, "Attribute_BO_ID")) <> 0 Then
								sValue = m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(CLng(sValue))
							End If

							XML.WriteElementString("ProductID", sItemId)
							XML.WriteElementString("PropertyID", CStr(iPropertyID * -1))
							XML.WriteElementString("PropertyValue", sValue)

							XML.WriteEndElement()
							tbAttrValues.DeleteRow(iCurrentRow)
							iCurrentRow = tbAttrValues.GetRowIndex(iProductID, "AttributeValue_Item_ID")
						End While

						XML.WriteEndElement()

						XML.WriteEndElement()

						If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

					Next 'i

					XML.WriteEndElement()

				End If

			Finally
				TableCatalogStructure.Filters.Clear()
				TableCatalogStructure.Filters.Filter()
			End Try

		End Sub

		''' <summary>
		''' Writes the structure file for the current language: a BVC2004 root with the language
		''' code, followed by the four sections in fixed order. The Finally block closes the writer
		''' even on cancel or error, and removes temporary description files from the language
		''' folder.
		''' </summary>
		Public Sub ExportStructure()

			' A Nothing encoding makes XmlTextWriter write UTF-8. The file is created or
			' overwritten at the path OnWebExport set.
			Dim xw As XmlTextWriter = New XmlTextWriter(m_FileNameStructure, Nothing)

			Try

				xw.Formatting = Formatting.Indented

				xw.WriteStartDocument()
				xw.WriteStartElement("BVC2004")

				xw.WriteElementString("Language", m_tmpLanguageCode)

				ExportCategories(xw)
				ExportAttributes(xw)
				ExportProducts(xw)
				ExportProductVariants(xw)

				xw.WriteEndElement()

				xw.WriteEndDocument()

			Finally
				xw.Close()

				' Spezial
				FileFunctions.DeleteFile(WebFilesPath & "\tmpDescription.htm")
				FileFunctions.DeleteFile(WebFilesPath & "\tmpDescription.doc")
			End Try

		End Sub

		''' <summary>
		''' Copies each document in Table into ToFolder as
		''' "&lt;Document_Name&gt;_&lt;Item_GUID&gt;_med&lt;Document_Type&gt;". If asked, it also
		''' writes a "_small" thumbnail, matching the names WritePicture puts into the XML. Existing
		''' files in the folder whose name equals the document name are deleted first.
		''' </summary>
		Protected Sub ExportPictures(ByVal ToFolder As String, ByVal Table As Table, ByVal SaveThumbnail As Boolean, ByVal SaveAsMediumSize As Boolean)

			' ToFolder: Produkttypbilder und Variantenfolder unter product und Produktname!
			m_Engine.Progress.Line1 = m_Engine.BusinessItem.GetCaptionByKey("DownloadPictures")
			m_Engine.ProgressDefaultLine1 = m_Engine.Progress.Line1

			' Get Old Pictures in an array
			Dim aImageFiles() As String = Directory.GetFiles(ToFolder)
			' An upper bound of -1 means the folder held no files, so the deletion loop is
			' skipped.
			Dim iImageFilesUBound As Integer = aImageFiles.GetUpperBound(0)

			Dim ImageID As String
			Dim ImageFileName As String
			Dim ImgTyp As String
			Dim i As Integer

			For i = 0 To Table.RowCount - 1
				ImageID = CStr(Table.GetValue(i, "Item_GUID"))
				ImageFileName = CStr(Table.GetValue(i, "Document_Name"))
				ImgTyp = CStr(Table.GetValue(i, "Document_Type"))

				' The document is opened read-only and closed in the Finally below, even if
				' copying or resizing fails.
				Dim Doc As Documents.DocumentBase = DirectCast(m_Engine.BusinessItem.OpenItem(CLng(Table.GetValue(i, "Document_ID")), BusinessItem.OpenStyle.OpenReadOnly, Nothing), Documents.DocumentBase)

				' Delete Old File
				If iImageFilesUBound >= 0 Then
					Dim iIdx As Integer
					For iIdx = 0 To iImageFilesUBound
						If (New System.IO.FileInfo(aImageFiles(iIdx))).Name = ImageFileName Then FileFunctions.DeleteFile(aImageFiles(iIdx))
					Next
				End If

				If Not m_Engine.Progress Is Nothing Then m_Engine.IncreaseProgress(Doc.Name, "")
				Try
					' Get the file from the System Directory
					Dim tmpFile As String = Doc.GetDocumentCopy
					' File description
					Dim BigFile As String = ToFolder & "\" & ImageFileName & "_" & ImageID & "_med" & ImgTyp
					' Make the Pictures from the system directory to a smaller size
					FileFunctions.DeleteFile(BigFile)

					If SaveThumbnail OrElse SaveAsMediumSize Then

						' Get the Image
						Dim bmp As Bitmap = New Bitmap(tmpFile)

						If SaveThumbnail Then
							' Delete Old File
							Dim SmallFile As String = ToFolder & "\" & ImageFileName & "_" & ImageID & "_small" & ImgTyp
							Try : FileFunctions.DeleteFile(SmallFile) : Catch : End Try
							' Resizing to a fixed square stretches non-square images. JPEG is used
							' when the type contains ".jpg" in any case; any other type is saved
							' as GIF.
							Dim smallBitmap As New Bitmap(bmp, 110, 110)
							If InStr(ImgTyp, ".jpg", CompareMethod.Text) > 0 Then
								smallBitmap.Save(SmallFile, ImageFormat.Jpeg)
							Else
								smallBitmap.Save(SmallFile, ImageFormat.Gif)
							End If
							smallBitmap.Dispose()
						End If

						If SaveAsMediumSize Then
							' The medium copy is 310x310 and is saved under the _med name,
							' replacing the file deleted above.
							Dim mediumBitmap As New Bitmap(bmp, 310, 310)
							If InStr(ImgTyp, ".jpg", CompareMethod.Text) > 0 Then
								mediumBitmap.Save(BigFile, ImageFormat.Jpeg)
							Else
								mediumBitmap.Save(BigFile, ImageFormat.Gif)
							End If
							mediumBitmap.Dispose()
						End If

						' Dispose and delete the Bitmap from Memory
						bmp.Dispose()
						bmp = Nothing

					End If

					' Once a medium copy is written, the temporary copy is deleted. Otherwise the
					' unscaled original is moved to the _med name.
					If SaveAsMediumSize Then
						' The medium sized pictures are already created
						FileFunctions.DeleteFile(tmpFile)
					Else
						FileManager.ForceMove(tmpFile, BigFile)
					End If

					If Not m_Engine.Progress Is Nothing Then m_Engine.Progress.Line3 = BigFile
				Finally
					Doc.Close()
				End Try

				' Cancelling stops after the current picture, once its document has been closed.
				If Not m_Engine.Progress Is Nothing AndAlso m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

			Next

		End Sub

		''' <summary>
		''' Exports variant and product pictures into separate subfolders of WebPicturesPath, each
		''' with a thumbnail and a medium copy. It filters TablePictures by item type and clears the
		''' filter between and after the two runs.
		''' </summary>
		Public Overridable Sub ExportPictures()
			Dim PicFolderVar As String = WebPicturesPath & "\ProductVariants"
			Dim PicFolderPrd As String = WebPicturesPath & "\Products"

			BW2Global.FileTools.AssertPathExists(PicFolderVar, False)
			BW2Global.FileTools.AssertPathExists(PicFolderPrd, False)

			Dim iCategoryPosition As Integer = TablePictures.Columns.Column("CatalogStructure_ItemType_Dimension_ID").Index
			TablePictures.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.ProductVariant)), False, False)
			TablePictures.Filters.Filter()
			' Download Variant Pictures
			ExportPictures(PicFolderVar, TablePictures, True, True)

			TablePictures.Filters.Clear()
			TablePictures.Filters.Filter()
			TablePictures.Filters.Add(iCategoryPosition, FilterOperator.Equal, m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Product)), False, False)
			TablePictures.Filters.Filter()
			' Download Product Pictures
			ExportPictures(PicFolderPrd, TablePictures, True, True)
			TablePictures.Filters.Clear()
			TablePictures.Filters.Filter()
		End Sub

		''' <summary>
		''' Writes the translations file for the current language: one Translation per row, with
		''' Translation_Code as Key and the caption column of the export language. The progress line
		''' shows the language followed by the translations caption.
		''' </summary>
		Public Overridable Sub ExportTranslations()
			' Das file öffnen
			m_Engine.Progress.Line1 = m_Engine.ProgressDefaultLine1 & " (" & m_Engine.BusinessItem.GetCaptionByKey("ExportTranslations") & ")"

			' Das XML schreiben
			Dim xw As New XmlTextWriter(m_FileNameTranslations, Nothing)

			Try
				xw.Formatting = Formatting.Indented

				xw.WriteStartDocument()
				xw.WriteStartElement("Translations")

				' Sprache
				xw.WriteElementString("Language", m_tmpLanguageCode)

				' Alle Elemente verarbeiten
				Dim sKey As String
				Dim sCaption As String

				Dim i As Integer
				' Each row advances progress by one step, matching TableTranslations.RowCount in
				' GetExportCount.
				For i = 0 To TableTranslations.RowCount - 1

					sKey = CStr(TableTranslations.GetValue(i, "Translation_Code"))
					sCaption = CStr(TableTranslations.GetValue(i, "Translation_Caption" & m_tmpLanguageCode))

					m_Engine.IncreaseProgress(sKey, sCaption)

					xw.WriteStartElement("Translation")
					xw.WriteElementString("Key", sKey)
					xw.WriteElementString("Caption", sCaption)
					xw.WriteEndElement()

					If m_Engine.Progress.Cancelled Then Throw New BW2CancelledException("UserCancelled", Nothing)

				Next

				xw.WriteEndElement()
				xw.WriteEndDocument()

			Finally
				xw.Close()
			End Try
		End Sub

#End Region

	End Class

End Namespace
