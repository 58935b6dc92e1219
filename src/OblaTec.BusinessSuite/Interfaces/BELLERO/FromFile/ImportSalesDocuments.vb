' Imports sales documents from a text file in which each data row carries document-level columns
' plus one position's "SalesDocumentItem_" columns, and consecutive rows with the same key column
' form one document. OnImportData splits the header into document and position column maps and
' loads lookup tables through GetHelperData. It then walks the rows: when the key changes it saves
' the previous document, and CreateUpdateItem opens or creates the document once per key and adds
' one position per row. SaveItem writes the document and its buffered positions into m_dbs, maps
' new documents, attaches a linked file and commits. Subclasses set the topic and business-object
' GUID, and may add lookups and intercept properties.
Imports System.Text
Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports Nortavex
Imports Nortavex.ObjectModel
Imports Nortavex.Business
Imports Nortavex.Business.CRM
Imports Nortavex.Business.Accounting.DocumentPreparation
Imports OblaTec.BusinessSuite.Interfaces.BELLERO
Imports OblaTec.BW2Browser.Forms

Namespace Interfaces.BELLERO.FromFile
	''' <summary>
	''' Row-to-row state lives in m_CurrentSalesDocBItem, m_CurrentSalesDocBItemID, m_Positions and
	''' m_PreviousKey; every save or error path resets the first three, so the next key starts with
	''' no open document.
	''' </summary>
	Public MustInherit Class ImportSalesDocumentsBase
		Inherits ImportBase
		Public Sub New(ByVal BItem As BusinessItem)
			MyBase.New(BItem)
		End Sub
		Protected m_tbAccounts As Table = Nothing
		Protected m_tbProducts As Table = Nothing
		Protected m_tbPersonnels As Table = Nothing
		Protected m_tbSalesDocs As Table = Nothing
		''' <summary>
		''' Prefixed with "FILEIMPORT." to form the mapping namespace shared by MapToItemID,
		''' MapToItemBOID and AddMapping.
		''' </summary>
		Protected m_MappingObjectName As String = "SALESDOCUMENT"
		Protected Overrides Function InterfaceName() As String
			Return "SalesDocuments_" & m_Topic
		End Function
		Protected Overrides Function LogFileName() As String
			' The timestamp has minute resolution, so two runs for the same topic in the same
			' minute produce the same log name.
			Return "ImportData_SalesDocuments_" & m_Topic & "_" & Format(DateTime.Now, "ddMMyyyy_HHmm") & ".log"
		End Function
		Protected Overrides Function ShowWizard() As MessageBoxButton
			Return MessageBoxButton.OK
		End Function
		''' <summary>
		''' Header name to column index for document-level columns; m_ColumnsPositions holds the
		''' same for columns starting with "SalesDocumentItem_". For example, a header whose columns
		''' 0 and 1 are the key and "SalesDocumentItem_Quantity" fills one entry in each map.
		''' </summary>
		Protected m_Columns As New Hashtable
		Protected m_ColumnsPositions As New Hashtable
		''' <summary>
		''' Required header column; its value groups rows into documents and is written to the
		''' property of the same name on new documents.
		''' </summary>
		Private m_KeyName As String = "SalesDocument_InterfaceKey1"
		Protected m_BOGUID As String = "", m_Topic As String = ""
        ''' <summary>
        ''' Set by GetHelperData when no company site is found; OnImportData then stops before
        ''' reading any data row.
        ''' </summary>
        Private m_CompanySiteID As Long = 0, m_CompanyID As Long = 0, m_NoCompanyInfoAvailable As Boolean = False

        Protected Overrides Sub OnImportData()
			Dim bRecordsUpdated As Boolean = False

			Dim sr As StreamReader = Nothing
			Try
				sr = New StreamReader(FilePath, System.Text.Encoding.GetEncoding("ISO-8859-1"))
				m_Columns.Clear()
				m_ColumnsPositions.Clear()
				' The first line is the header; a repeated header name keeps the index of its last
				' occurrence.
				Dim vals As String() = GetValues(sr.ReadLine())
				For i As Integer = 0 To vals.GetUpperBound(0)
					If vals(i).StartsWith("SalesDocumentItem_") Then
						m_ColumnsPositions(vals(i)) = i
					Else
						m_Columns(vals(i)) = i
					End If
				Next
				' Returning here leaves bRecordsUpdated False, so the Finally block does not
				' rename the file.
				If Not m_Columns.ContainsKey(m_KeyName) Then
					m_LogText.Append("Error - KeyColumn '" & m_KeyName & "' not found.").Append(" - At " & m_LogAtRow).Append(vbNewLine)
					Return
				End If

                ' When the total column exists, positions get explicit pricing and UpdateItem
                ' writes the total as their price.
                m_HasTotalPrizeColumn = m_Columns.ContainsKey(m_TotalPrizeColumnName)

                ' The lookup tables are snapshots taken once, before any row is saved, so
                ' documents created during this run are found again only through the mapping.
                GetHelperData()
                If (m_NoCompanyInfoAvailable) Then
                    m_LogText.Append("No records updated/created.").Append(vbNewLine)
                    Return
				End If

                ' All non-empty rows are buffered first so the loop below can tell which row is
                ' the last one and save it.
                Dim Lines As New ArrayList
                Dim i2 As Int32 = 0
                Dim Line As String = sr.ReadLine
                ' Reading stops at end of file; empty lines are skipped.
                Do While Not Line Is Nothing
                    i2 += 1 : m_LogAtRow = i2
                    If Line <> "" Then Lines.Add(Line)
                    Line = sr.ReadLine
                Loop
                Dim PreviousKeyError As String = ""
                Dim vals_prev As String() = Nothing
                For Index = 0 To Lines.Count - 1
                    Dim LineText As String = Lines(Index)

                    ' Set for any data row, even one that fails, so a file with data rows is
                    ' always renamed afterwards.
                    bRecordsUpdated = True
                    m_LogAtRow = (Index + 1)

                    vals = GetValues(LineText)
                    Dim Key As String = Trim(vals(m_Columns(m_KeyName)))
                    Try
                        ' Rows whose key matches the last failed key are skipped. With keys A, A,
                        ' B and a failure on the first A row, the second A row is ignored and B is
                        ' imported normally.
                        If PreviousKeyError <> Key Then
                            ' A key change means the previous document has all its positions; it
                            ' is saved with the previous row's values, from which SaveItem reads
                            ' the document link column.
                            If m_PreviousKey <> "" AndAlso m_PreviousKey <> Key Then
                                ' Cleared so that only a failure inside this SaveItem marks the
                                ' previous key.
                                PreviousKeyError = ""
                                SaveItem(m_PreviousKey, vals_prev, PreviousKeyError)
                            End If
                            ' SyncObject and AsThreadSafe are inherited; the lock covers the
                            ' document lookup, creation and position creation.
                            If AsThreadSafe Then
                                SyncLock SyncObject
                                    CreateUpdateItem(Key, vals, LineText)
                                End SyncLock
                            Else
                                CreateUpdateItem(Key, vals, LineText)
                            End If
                            ' The last row triggers no later key change, so its document is saved
                            ' here. For keys A, A, B, row 3 first saves A, then creates B and
                            ' saves it.
                            If Index = Lines.Count - 1 Then
                                SaveItem(Key, vals, PreviousKeyError)
                            End If
                            m_PreviousKey = Key
                            vals_prev = vals
                        End If

                    Catch ex As Exception
                        ' Any positions already buffered for this key are discarded and
                        ' m_PreviousKey is cleared, so the partial document is never saved.
                        PreviousKeyError = Key
                        DisposeAndInitDBS()
                        m_LogText.Append("Error " & ex.Message).Append(" - At " & m_LogAtRow).Append(vbNewLine)
                        m_PreviousKey = ""
                        m_Positions.Clear()
                        m_CurrentSalesDocBItemID = 0L
                        If m_CurrentSalesDocBItem IsNot Nothing Then
                            m_CurrentSalesDocBItem.Close()
                            m_CurrentSalesDocBItem = Nothing
                        End If
                    End Try
                Next

            Catch ex As Exception
                ' Errors outside the per-row handler, such as reading the file or loading helper
                ' data, end the whole import and are logged with a stack trace.
                DisposeAndInitDBS()
                m_LogText.Append("Error " & ex.Message & vbNewLine & ex.StackTrace).Append(" - At " & m_LogAtRow).Append(vbNewLine)
            Finally
                ' Releases any document still open when the loop ends early, so its write lock and
                ' buffered positions do not outlive the import.
                Try
                    If m_Positions IsNot Nothing Then
                        m_Positions.Clear()
                    End If
                    m_CurrentSalesDocBItemID = 0L
                    If m_CurrentSalesDocBItem IsNot Nothing Then
                        m_CurrentSalesDocBItem.Close()
                        m_CurrentSalesDocBItem = Nothing
                    End If
                Catch ex As Exception
                    m_LogText.Append("Error " & ex.Message & vbNewLine & ex.StackTrace).Append(" - At " & m_LogAtRow).Append(vbNewLine)
                End Try
                If m_BItem.Visible Then
                    m_BItem.ProgressBarVisible = False
                End If

                If sr IsNot Nothing Then sr.Close()
                ' The file gets an "_ld" suffix with a timestamp; files without data rows keep
                ' their name.
                If bRecordsUpdated Then RenameFile(FilePath, "_ld" & Format(DateTime.Now, "ddMMyyy_HHmm"))
            End Try

        End Sub

        ''' <summary>
        ''' Loads every lookup table in one call; the tables are read by CreateUpdateItem,
        ''' UpdateItem and the company defaults for new documents.
        ''' </summary>
        Protected Overridable Sub GetHelperData()
            Dim SQLstatements(4) As String
            SQLstatements(0) = "SELECT Account_ID, Account_BOID, Account_InterfaceKey1 FROM terpAccounts "

            ' The left join keeps products that have no variants as one row with empty variant
            ' columns, while a product with n variants appears n times.
            SQLstatements(1) = "SELECT Product_ID, Product_Code, ProductVariant_ID, ProductVariant_Code " &
                "FROM terpProducts LEFT OUTER JOIN terpProductsVariants ON terpProducts.Product_ID = terpProductsVariants.ProductVariant_Product_ID "

            SQLstatements(2) = "SELECT Personnel_ID, Personnel_ShortName FROM terpPersonnels "
            SQLstatements(3) = "SELECT SalesDocument_ID, SalesDocument_BOID, SalesDocument_InterfaceKey1 FROM terpSalesDocuments "

            ' Only the first company by code whose site has the given type dimension is used for
            ' every new document.
            SQLstatements(4) = "SELECT TOP 1 Company_ID, CompanySite_ID " &
                "FROM terpCompaniesSites INNER JOIN terpCompanies ON CompanySite_Company_ID=Company_ID " &
                "WHERE CompanySite_Type_Dimension_ID=" & Portal.GetItemIDbyGUID("1a96cba9-d338-4bcb-ae1d-bff10eb470f2") & " ORDER BY Company_Code"

            Dim Tables As Table() = Portal.GetTablesNoCacheUpdate(SQLstatements)
            m_tbAccounts = Tables(0)
            m_tbProducts = Tables(1)
            m_tbPersonnels = Tables(2)
            m_tbSalesDocs = Tables(3)

            Dim tbCompanySite As Table = Tables(4)

            If (tbCompanySite IsNot Nothing) AndAlso (tbCompanySite.RowCount > 0) Then
                m_CompanySiteID = tbCompanySite.GetValue(0, "CompanySite_ID")
                m_CompanyID = tbCompanySite.GetValue(0, "Company_ID")
            Else
                ' Import cannot continue without company data, because
                ' FillStandardSalesDocumentProperties needs both IDs.
                m_NoCompanyInfoAvailable = True
                m_LogText.Append("No company info available. Please define a company and a companysite").Append(vbNewLine)
            End If

        End Sub
        ''' <summary>
        ''' Positions created for the current document but not yet saved; SaveItem writes them after
        ''' the document itself.
        ''' </summary>
        Protected m_Positions As ArrayList = New ArrayList()
        Private m_PreviousKey As String = ""
        Private m_CurrentSalesDocBItem As BusinessItem = Nothing
        ''' <summary>
        ''' Holds a Long ID for existing documents or a ResolveID for a new one, so positions can
        ''' point to a parent that is not yet saved.
        ''' </summary>
        Private m_CurrentSalesDocBItemID As Object = Nothing
        ''' <summary>
        ''' Edit status of an existing document before it was switched to Editing; SaveItem writes
        ''' it back.
        ''' </summary>
        Private m_RememberedEditStatusID As Long = 0
        Private m_TotalPrizeColumnName As String = "SalesDocument_AmountTotal"
        Private m_HasTotalPrizeColumn As Boolean = False

        ''' <summary>
        ''' Only the first row of a key opens or creates the document, and every row adds one
        ''' position. The mapping is checked first and then the sales document snapshot; a new item
        ''' is created only when both miss.
        ''' </summary>
        Private Sub CreateUpdateItem(ByVal Key As String, ByVal vals As String(), ByVal line As String)
            If m_CurrentSalesDocBItem Is Nothing Then
                Dim Index As Integer = m_tbSalesDocs.GetRowIndex(Key, m_KeyName)
                Dim ID As Long = MapToItemID("FILEIMPORT." & m_MappingObjectName, Key)
                Dim BItem As BusinessItem = Nothing
                If ID = 0 AndAlso Index < 0 Then
                    BItem = m_BItem.CreateItem(m_BOGUID, False)
                    BItem.Properties(m_KeyName).ManagedValue = Key
                    FillStandardSalesDocumentProperties(BItem)
                Else
                    Dim BOID As Long = 0
                    If ID <> 0 Then
                        BOID = MapToItemBOID("FILEIMPORT." & m_MappingObjectName, Key)
                    Else
                        ID = m_tbSalesDocs.GetValue(Index, "SalesDocument_ID")
                        BOID = m_tbSalesDocs.GetValue(Index, "SalesDocument_BOID")
                    End If
                    ' Existing documents are set to Editing and cleared of their old positions, so
                    ' the file's rows replace them rather than add to them.
                    BItem = m_BItem.OpenItem(ID, BOID, BusinessItem.OpenStyle.OpenForWrite)

                    m_RememberedEditStatusID = BItem.Properties("SalesDocument_Edit_Status_Dimension_ID").Value
                    BItem.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing

                    BItem.ReadOnly = False
                    DeletePositions(BItem)
                End If
                ' Document-level columns are applied from the first row of each key only; their
                ' values on later rows of the same key are ignored.
                UpdateItem(m_Columns, vals, BItem, line)
                m_CurrentSalesDocBItem = BItem
                m_CurrentSalesDocBItemID = m_CurrentSalesDocBItem.ID
                ' A new document has ID 0 until saved, so its unique id is wrapped in a ResolveID
                ' for the positions.
                If m_CurrentSalesDocBItem.ID = 0 Then
                    m_CurrentSalesDocBItemID = New ResolveID(m_CurrentSalesDocBItem.UniqueId)
                End If
            End If
            CreatePosition(vals, line, m_CurrentSalesDocBItem, m_CurrentSalesDocBItemID)
        End Sub
        ''' <summary>
        ''' Hook called before each column is applied; setting Cancel to True skips the default
        ''' handling for that column.
        ''' </summary>
        Protected Overridable Sub OnBeforeSetProperty(ByVal BItem As BusinessItem, ByVal PropName As String, ByVal Value As String, ByRef Cancel As Boolean)

        End Sub
        ''' <summary>
        ''' Shared by the document (with m_Columns) and by positions (with m_ColumnsPositions).
        ''' Columns without a matching property are logged; ID-typed properties get the row text
        ''' translated into an item ID through a helper table chosen by column name.
        ''' </summary>
        Protected Overridable Sub UpdateItem(ByVal Cols As Hashtable, ByVal vals As String(), ByVal bi As BusinessItem, ByVal line As String)
            For Each key As String In Cols.Keys
                Dim Index As Integer = Cols(key)
                ' The key is set only on creation, and the total column is handled after the loop.
                If key <> m_KeyName AndAlso key <> m_TotalPrizeColumnName Then
                    Dim Cancel As Boolean = False
                    OnBeforeSetProperty(bi, key, Trim(vals(Index)), Cancel)
                    If Not Cancel Then
                        'Spezialbehandlungen
                        If bi.Properties.Exists(key) Then
                            Select Case bi.Properties(key).DataType
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                    Dim Value As String = Trim(vals(Index))
                                    Dim ID As Long = 0
                                    ' Any column ending in "_Account_ID" is matched against the
                                    ' account interface key.
                                    If key.EndsWith("_Account_ID") Then
                                        ID = GetItemIDByCode(Value, m_tbAccounts, "Account_ID", "Account_InterfaceKey1", key)
                                    ElseIf key.EndsWith("SalesDocument_Personnel_ID") Then
                                        ID = GetItemIDByCode(Value, m_tbPersonnels, "Personnel_ID", "Personnel_ShortName", key)
                                    ElseIf key = "SalesDocumentItem_Product_ID" Then
                                        ID = GetItemIDByCode(Value, m_tbProducts, "Product_ID", "Product_Code", key)
                                    ElseIf key = "SalesDocumentItem_ProductVariant_ID" Then
                                        ID = GetItemIDByCode(Value, m_tbProducts, "ProductVariant_ID", "ProductVariant_Code", key)
                                    Else
                                        ' The ID stays 0 here, so the property is set to 0 as well
                                        ' as logged.
                                        m_LogText.Append("Convert for '" & key & "' not implemented").Append(" - At " & m_LogAtRow).Append(vbNewLine)
                                    End If
                                    SetProperty(bi.Properties(key), ID)
                                    ' A product code that resolves to an ID which also exists as a
                                    ' variant ID fills the variant property too.
                                    If ID <> 0 AndAlso key = "SalesDocumentItem_Product_ID" AndAlso CLng(bi.GetSQLValue("SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_ID=" & ID)) = ID Then
                                        SetProperty(bi.Properties("SalesDocumentItem_ProductVariant_ID"), ID)
                                    End If
                                Case Else
                                    SetProperty(bi.Properties(key), Trim(vals(Index)))
                            End Select
                        Else
                            ' The link column is not a property; SaveItem uses it to attach a
                            ' file.
                            If key <> "SalesDocument_Document_Link" Then
                                m_LogText.Append("Property '" & key & "' not existing").Append(" - At " & m_LogAtRow).Append(vbNewLine)
                            End If
                        End If
                    End If
                End If
            Next

            ' Only positions have a quantity property. A quantity of 0 becomes 1; for example,
            ' quantity 3 gives price dimension 3 and the price is the total column's text.
            If m_HasTotalPrizeColumn AndAlso bi.Properties.Exists("SalesDocumentItem_Quantity") Then
                Dim Quantity As Decimal = bi.Properties("SalesDocumentItem_Quantity").Value
                If Quantity = 0 Then
                    Quantity = 1
                    bi.Properties("SalesDocumentItem_Quantity").ManagedValue = 1
                End If

                SetProperty(bi.Properties("SalesDocumentItem_PrizeDimension"), Quantity)
                ' The total column is looked up in m_Columns because its name lacks the position
                ' prefix.
                SetProperty(bi.Properties("SalesDocumentItem_Prize"), Trim(vals(m_Columns(m_TotalPrizeColumnName))))
            End If
        End Sub
        ''' <summary>
        ''' New documents are released and put in process, while existing ones get their earlier
        ''' edit status back. The document is scripted before its positions and then committed with
        ''' CommitIntermediate. On failure the key is returned through ErrorForKey; in every case
        ''' the current document state is cleared.
        ''' </summary>
        Private Sub SaveItem(ByVal Key As String, ByVal vals As String(), ByRef ErrorForKey As String)
            Try

                If (m_CurrentSalesDocBItem.ID = 0) Then
                    m_CurrentSalesDocBItem.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Released
                    m_CurrentSalesDocBItem.Properties("SalesDocument_Status_Dimension_ID").ManagedValue = Sales.Documents.DocumentBase.DocumentStatus.ID.InProcess
                Else
                    m_CurrentSalesDocBItem.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = m_RememberedEditStatusID
                End If
                m_CurrentSalesDocBItem.SaveAndCloseToDBScript(m_dbs, False)

                For Index = 0 To m_Positions.Count - 1
                    CType(m_Positions(Index), BusinessItem).SaveAndCloseToDBScript(m_dbs, False)
                Next
                ' Recording the mapping lets later imports find this document by key through
                ' MapToItemID.
                If m_CurrentSalesDocBItem.ID = 0 Then
                    AddMapping("FILEIMPORT." & m_MappingObjectName, Key, m_CurrentSalesDocBItem.GUID, m_BOGUID)
                End If

                If m_Columns.ContainsKey("SalesDocument_Document_Link") Then
                    Dim Index As Integer = m_Columns("SalesDocument_Document_Link")
                    ' vals is the last row passed for this key, so the link comes from the row
                    ' that triggered the save.
                    CreateUpdateDocument(Trim(vals(Index)), m_CurrentSalesDocBItem.UniqueId)
                End If

                CommitIntermediate()
            Catch ex As Exception
                ErrorForKey = Key
                DisposeAndInitDBS()
                m_LogText.Append("Error " & ex.Message).Append(" - At " & m_LogAtRow).Append(vbNewLine)
            Finally
                m_Positions.Clear()
                m_CurrentSalesDocBItemID = 0L
                If m_CurrentSalesDocBItem IsNot Nothing Then
                    m_CurrentSalesDocBItem.Close()
                    m_CurrentSalesDocBItem = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Defaults for new documents only: company and site from GetHelperData, today's date,
        ''' currency rate 1, other flags and counters 0, and texts empty.
        ''' </summary>
        Private Sub FillStandardSalesDocumentProperties(ByVal BItem As BusinessItem)
            BItem.Properties("SalesDocument_Company_ID").Value = m_CompanyID
            BItem.Properties("SalesDocument_CompanySite_ID").Value = m_CompanySiteID
            BItem.Properties("SalesDocument_AddressDocumentCopyTo").Value = ""
            BItem.Properties("SalesDocument_AddressInvoiceTo").Value = ""
            BItem.Properties("SalesDocument_AddressDeliveryNoteTo").Value = ""
            BItem.Properties("SalesDocument_FinancialDocumentTransferred").Value = 0
            BItem.Properties("SalesDocument_Date").Value = DateTime.Today
            BItem.Properties("SalesDocument_Paid").Value = 0
            BItem.Properties("SalesDocument_YourReference").Value = ""
            BItem.Properties("SalesDocument_Remarks").Value = ""
            BItem.Properties("SalesDocument_CurrencyRate").Value = 1
            BItem.Properties("SalesDocument_Discount").Value = 0
            BItem.Properties("SalesDocument_Abo_ActualInvoices").Value = 0
            BItem.Properties("SalesDocument_Abo_FilterSQL").Value = ""
            BItem.Properties("SalesDocument_Abo_AutomaticRenewal").Value = 0
            BItem.Properties("SalesDocument_DebtorRelationGuid").Value = ""
            BItem.Properties("SalesDocument_ReminderCount").Value = 0
            BItem.Properties("SalesDocument_AmountRoundingCorrection").Value = 0
            BItem.Properties("SalesDocument_DeleteReason").Value = ""

        End Sub
        ''' <summary>
        ''' New documents have no stored positions. Existing ones are deleted without checks inside
        ''' m_dbs, so the deletion is committed together with the new positions.
        ''' </summary>
        Private Sub DeletePositions(ByVal bi As BusinessItem)
            If bi.ID = 0 Then Return
            Dim tb As Table = bi.Portal.GetTable("SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID=" & bi.ID)
            Dim di As DeleteInfo = Portal.CreateDeleteInfo(Nothing)
            For Index = 0 To tb.RowCount - 1
                di.DeleteItemUnchecked(tb.GetValue(Index, "SalesDocumentItem_ID"), tb.GetValue(Index, "SalesDocumentItem_BOID"))
            Next
            bi.Portal.PerformDeleteInfo(di, m_dbs)
        End Sub

        ''' <summary>
        ''' The position is linked to its parent by ID or ResolveID, marked for explicit pricing
        ''' when a total column exists, filled from the position columns, and buffered until
        ''' SaveItem.
        ''' </summary>
        Protected Overridable Sub CreatePosition(ByVal vals As String(), ByVal line As String, ByVal bi As BusinessItem, ByVal SalesDocumentID As Object)
            Dim bi_item As BusinessItem = CType(CObj(bi), Sales.Documents.DocumentBase).CreateDocumentItem()
            bi_item.Properties("SalesDocumentItem_SalesDocument_ID").ManagedValue = SalesDocumentID

            ' Wenn die Position einen Totalpreis hat müssen zwei Felder gesetzt werden. Die Menge und der totale Gesamtpreis.
            If m_HasTotalPrizeColumn Then
                bi_item.Properties("SalesDocumentItem_ExplicitPrizing").ManagedValue = 1
            End If

            UpdateItem(m_ColumnsPositions, vals, bi_item, line)
            m_Positions.Add(bi_item)
        End Sub

        ''' <summary>
        ''' For a saved item, existing links are removed first: plain document links lose only the
        ''' link, while other link types also delete the document. It runs with an empty path too,
        ''' so an empty link column removes an existing document's attachments without adding one.
        ''' </summary>
        Protected Overridable Sub CreateUpdateDocument(ByVal FilePath As String, ByVal ItemID As ItemUniqueId)
            If ItemID.Id <> 0 Then
                Dim tbLink As Table = Portal.GetTable("SELECT DocumentLink_ID, DocumentLink_BOID, Document_ID, Document_BOID FROM terpDocuments INNER JOIN terpDocumentsLinks ON DocumentLink_Document_ID=Document_ID WHERE DocumentLink_Item_ID=" & ItemID.Id)
				If tbLink IsNot Nothing AndAlso tbLink.RowCount > 0 Then
					For i As Int32 = 0 To tbLink.RowCount - 1
						Dim DocumentLink_ID As Long = tbLink.GetValue(i, "DocumentLink_ID")
						Dim DocumentLink_BOID As Long = tbLink.GetValue(i, "DocumentLink_BOID")
						If DocumentLink_BOID = Portal.GetItemIDbyGUID(Constants.DocumentManagement.Objects.DocumentLink.Guid) Then
							m_dbs.AddDeleteItemUnchecked(DocumentLink_ID, DocumentLink_BOID)
						Else
							Dim di As DeleteInfo = Portal.CreateDeleteInfo(Nothing)
							di.DeleteItemUnchecked(DocumentLink_ID, DocumentLink_BOID)
							di.DeleteItem(tbLink.GetValue(i, "Document_ID"), tbLink.GetValue(i, "Document_BOID"))
							Portal.PerformDeleteInfo(di, m_dbs)
						End If
					Next
				End If
			End If
			' A path that does not exist is logged and skipped without failing the document.
			If FilePath <> "" Then
                ' Attachment to CRM.Documents
                FilePath = FilePath.Trim()
                If File.Exists(FilePath) Then
                    Dim fi As FileInfo = New FileInfo(FilePath)
                    Dim oParams As Nortavex.Business.CRM.Documents.CreateAttachmentParameters = New Nortavex.Business.CRM.Documents.CreateAttachmentParameters(ItemID, fi.FullName)
                    Dim DocumentService As Nortavex.Business.CRM.Documents.IDocumentService = Nothing
                    DocumentService = ContainerFactory.GetItem(Of Nortavex.Business.CRM.Documents.IDocumentService)(Nothing)
                    DocumentService.CreateAttachment(m_dbs, oParams)
                Else
                    m_LogText.Append("File not found: " & FilePath).Append(" - At " & m_LogAtRow).Append(vbNewLine)
                End If
			End If
		End Sub
	End Class
    ''' <summary>
    ''' Offers variant: loads an extra dimension table and resolves the summary dimension column
    ''' through it by dimension code.
    ''' </summary>
    Public Class ImportSalesDocOffers
        Inherits ImportSalesDocumentsBase

        Public Sub New(ByVal BItem As BusinessItem)
            MyBase.New(BItem)
            m_Topic = "Offers"
            m_BOGUID = "eb55afa4-b8e9-4e7f-904a-01f8ed52baed"
        End Sub

        Private m_CYRIVO_Table_CloseReasons As Table = Nothing

        Protected Overrides Sub GetHelperData()
            MyBase.GetHelperData()
            Dim SQL As String = "SELECT Dimension_ID, Dimension_BOID, Dimension_Code FROM terpDimensions WHERE Dimension_BOID=" & Portal.GetItemIDbyGUID("41fe81ff-a0c9-4f9b-a761-cf5be38256cb")
            m_CYRIVO_Table_CloseReasons = Portal.GetTable(SQL)
        End Sub
        ''' <summary>
        ''' Cancel is always set for this column, so the default handling never runs for it, even
        ''' when the property is missing.
        ''' </summary>
        Protected Overrides Sub OnBeforeSetProperty(ByVal BItem As BusinessItem, ByVal PropName As String, ByVal Value As String, ByRef Cancel As Boolean)
            MyBase.OnBeforeSetProperty(BItem, PropName, Value, Cancel)
            If PropName = "SalesDocument_Summary_Dimension_ID" Then
                Cancel = True

                If BItem.Properties.Exists(PropName) Then
                    Dim bip As BusinessProperty = BItem.Properties(PropName)
                    Dim ID As Long = GetItemIDByCode(Value, m_CYRIVO_Table_CloseReasons, "Dimension_ID", "Dimension_Code", PropName)
                    SetProperty(BItem.Properties(PropName), ID)
                End If
            End If

        End Sub

    End Class
    ''' <summary>
    ''' Orders variant: sets only the topic and business-object GUID and keeps the base behaviour.
    ''' </summary>
    Public Class ImportSalesDocOrders
        Inherits ImportSalesDocumentsBase
        Public Sub New(ByVal BItem As BusinessItem)
            MyBase.New(BItem)
            m_Topic = "Orders"
            m_BOGUID = "1acef6e3-dc4c-4fc3-8789-a2896089b74d"
        End Sub
    End Class

End Namespace
