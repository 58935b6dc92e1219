' Imports a sheet in which consecutive rows share one contract header and each row may add one
' position to that contract. Rows are walked in key order: when no contract is current, one is
' found, created or opened according to ImportOption, and it stays current for the following rows.
' It is closed when a row carries a different SalesDocument_Number, or when the rows run out.
' OnImport fills m_ContractPositionProperties before the base import runs, and
' CheckCreateContractPosition uses it later. Variant codes are resolved to IDs through a
' per-product cache that is loaded by SQL.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace ImportExport
    Public Class ExcelImportContractAndPositions
        Inherits ExcelImportContract

        ''' <summary>
        ''' Position properties read from the configuration in OnImport; if the map is empty, the
        ''' import is aborted before any row is read.
        ''' </summary>
        Protected m_ContractPositionProperties As New Hashtable
        ''' <summary>
        ''' Business-object GUID of the position type; used both for the required-column check and
        ''' to read the position properties.
        ''' </summary>
        Protected m_ContractPositionGUID As String = "2302b62e-6a2e-4d5c-b2de-599054c823e8"
        ''' <summary>
        ''' Contract currently receiving positions, or Nothing between contracts; ImportItems,
        ''' OnBeforeImportItem and CloseContract all read and reset it.
        ''' </summary>
        Protected m_Contract As BusinessItem
        ''' <summary>
        ''' Cache from product ID to an array of ProductVariantItem; a product with no variants is
        ''' not stored, so it is queried again on every lookup.
        ''' </summary>
        Protected m_MapProductsWithVariants As New Hashtable

        Public Sub New(ByVal BItem As BusinessItem, ByVal boGuid As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, boGuid, AdditionalProperties)
            Me.ImportName = "ImportContractAndPositions"
        End Sub

        ''' <summary>
        ''' Adds the position type's required-column check on top of the contract's own check.
        ''' </summary>
        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)
            Me.CheckRequiredColumnsAvailable(m_ContractPositionGUID, Message)
        End Sub

        ''' <summary>
        ''' Setting Cancel for the contract link keeps that column out of the required check, since
        ''' CheckCreateContractPosition fills it from the current contract.
        ''' </summary>
        Protected Overrides Sub OnCheckRequiredColumnsAvailable(ByVal propName As String, ByRef Cancel As Boolean)
            MyBase.OnCheckRequiredColumnsAvailable(propName, Cancel)
            If propName = "SalesDocumentItem_SalesDocument_ID" Then
                Cancel = True
            End If
        End Sub

        ''' <summary>
        ''' Must run before MyBase.OnImport, because the base import drives ImportItems, which needs
        ''' the position properties.
        ''' </summary>
        Protected Overrides Sub OnImport(ByVal dbScript As DBScript)
            m_ContractPositionProperties = Me.GetProperties(m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos(m_ContractPositionGUID))

            If m_ContractPositionProperties.Count <= 0 Then
                Throw New Exception(Me.BusinessItem.GetCaptionByKey("ExcelErrorNoContractPositionColumns"))
            End If
            MyBase.OnImport(dbScript)
        End Sub

        ''' <summary>
        ''' An empty number keeps the row on the current contract, so follow-up rows may leave it
        ''' blank; e.g. numbers A, "", B put the first two rows on A, and the third closes A and
        ''' starts B.
        ''' </summary>
        Protected Overrides Sub OnBeforeImportItem(ByVal dbScript As DBScript, ByRef cancel As Boolean)
            MyBase.OnBeforeImportItem(dbScript, cancel)
            Dim rowContractNumber As String = Me.GetValue(m_ExcelDataRowIndex, "SalesDocument_Number")
            If m_Contract IsNot Nothing AndAlso rowContractNumber <> String.Empty AndAlso rowContractNumber <> m_Contract.Properties("SalesDocument_Number").Value.ToString() Then
                Me.CloseContract(dbScript)
            End If
        End Sub

        ''' <summary>
        ''' Per row: OnBeforeImportItem may close the current contract; if none is open, the header
        ''' is resolved, its values are set from the row and it is saved; then the row's position is
        ''' added. If a row ends with no contract, for instance because it was counted as ignored,
        ''' it throws NoContractKey and the whole import stops.
        ''' </summary>
        Protected Overrides Sub ImportItems(ByVal dbScript As DBScript, ByVal rows As SortedList)
            Dim contractPosition As BusinessItem
            Dim i, progV As Integer
            Dim itemValues As String
            Dim cancel As Boolean
            Dim ekey As Integer
            Dim itemID As Long
            For i = 0 To rows.Count - 1
                ' Keys are sheet row indexes and values are the raw row strings later handed to
                ' SetValues.
                ekey = CInt(rows.GetKey(i))
                itemValues = CType(rows.GetByIndex(i), String)

                m_ExcelDataRowIndex = ekey
                cancel = False
                Me.OnBeforeImportItem(dbScript, cancel)
                ' Header values are taken only from the first row of each contract; later rows of
                ' the same contract only contribute positions.
                If cancel = False AndAlso m_Contract Is Nothing Then
                    Try
                        itemID = CLng(Me.FindExistingItemID())
                        ' CreateAlways creates a new contract even when an existing ID was found.
                        If itemID = 0 OrElse Me.ImportOption = ImportOptionEnum.CreateAlways Then
                            If Me.ImportOption <> ImportOptionEnum.OverrideOnlyExistingData Then
                                m_Contract = m_BItem.CreateItem(m_BOGUID, True)
                            End If
                            m_CreatedItems += 1
                        ElseIf Me.ImportOption = ImportOptionEnum.OverrideExistingData OrElse Me.ImportOption = ImportOptionEnum.OverrideOnlyExistingData Then
                            m_Contract = m_BItem.OpenItem(itemID, BusinessItem.OpenStyle.OpenForWrite, Nothing)
                            m_UpdatedItems += 1
                        Else
                            m_IgnoredItems += 1
                        End If
                        If Not m_Contract Is Nothing Then
                            Me.OnImportItem(dbScript, m_Contract)

                            Me.SetValues(m_Contract, Me.m_Properties, itemValues)
                            Me.SetAdditionalValues(m_Contract)

                            ' The header is written to the script once, before its positions, and
                            ' remains in m_Contract until CloseContract.
                            m_Contract.SaveToDBScript(dbScript, True)
                            MyBase.OnAfterSaveItem(dbScript, m_Contract)
                        End If
                    Catch ex As System.Exception
                        Throw New Exception(ex.Message)
                    End Try
                End If

                If Not m_Contract Is Nothing Then
                    ' A row with neither a product nor a variant cell yields Nothing, so
                    ' header-only rows add no position.
                    contractPosition = Me.CheckCreateContractPosition(m_Contract)
                    If Not (contractPosition Is Nothing) Then
                        contractPosition.SaveAndCloseToDBScript(dbScript, False)
                    End If
                Else
                    Throw New Exception(m_BItem.GetCaptionByKey("NoContractKey"))
                End If

                m_ExcelDataRowIndex += 1
                ' Progress is mapped onto 20..100; with 4 rows, after the second row it is
                ' (2/4)*80+20 = 60.
                progV = CInt(((i + 1) / rows.Count) * 80) + 20
                Me.BusinessItem.UpdateProgressBar(progV, Me.ImportName)
            Next
            ' Closes the last contract, since no following row triggers the number-change check
            ' for it.
            Me.CloseContract(dbScript)
        End Sub

        ''' <summary>
        ''' The Finally block releases and clears m_Contract even if writing the close fails, so it
        ''' is never left half-open for the next row.
        ''' </summary>
        Protected Sub CloseContract(ByRef dbScript As DBScript)
            If Not (m_Contract Is Nothing) Then
                Try
                    m_Contract.CloseToDBScript(dbScript)
                Catch ex As System.Exception
                    Throw New Exception(ex.Message)
                Finally
                    m_Contract.Close()
                    m_Contract = Nothing
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing unless the row has a product or variant cell. Otherwise it creates the
        ''' position from the contract, which must be a DocumentBase or the cast fails, links it
        ''' through a ResolveID of the contract's UniqueId, and marks it as requiring activation.
        ''' </summary>
        Protected Overridable Function CheckCreateContractPosition(ByRef contract As BusinessItem) As BusinessItem
            Dim contractPosition As BusinessItem = Nothing

            If Trim(Me.GetValue(m_ExcelDataRowIndex, "SalesDocumentItem_ProductVariant_ID") & "") <> "" _
            OrElse Trim(Me.GetValue(m_ExcelDataRowIndex, "SalesDocumentItem_Product_ID") & "") <> "" Then

                contractPosition = CType(contract, OblaTec.BusinessSuite.Sales.Documents.DocumentBase).CreateDocumentItem()
                contractPosition.Properties("SalesDocumentItem_SalesDocument_ID").ManagedValue = New ResolveID(contract.UniqueId)
                contractPosition.Properties("SalesDocumentItem_ImportRequiresActivation").ManagedValue = True

                ' Position columns receive an empty value string, whereas the header receives the
                ' row string.
                Me.SetValues(contractPosition, Me.m_ContractPositionProperties, "")

                Dim productId As Long = CLng(contractPosition.Properties("SalesDocumentItem_Product_ID").Value)
                Dim productVariantId As Long = CLng(contractPosition.Properties("SalesDocumentItem_ProductVariant_ID").Value)

                ' Produktvariante suchen
                If productVariantId = 0 AndAlso Trim(Me.GetValue(m_ExcelDataRowIndex, "SalesDocumentItem_ProductVariant_ID") & "") <> "" Then
                    Dim variantCode As String = Me.GetValue(m_ExcelDataRowIndex, "SalesDocumentItem_ProductVariant_ID") & ""
                    If Me.FindProductVariant(variantCode, productId, productVariantId) Then
                        contractPosition.Properties("SalesDocumentItem_ProductVariant_ID").ManagedValue = productVariantId
                    Else
                        ' An unknown code aborts the import; the code is inserted into the
                        ' caption's [{ProductVariant_Code}] placeholder.
                        Throw New Exception(Replace(m_BItem.GetCaptionByKey("ProductVariantNotExisting"), "[{ProductVariant_Code}]", variantCode, 1, -1, CompareMethod.Text))
                    End If
                End If

            End If
            Return contractPosition
        End Function

        ''' <summary>
        ''' Loads all variants of productId into the cache once per product. It then returns True
        ''' and sets variantId on the first trimmed, case-insensitive code match; productId itself
        ''' is not changed.
        ''' </summary>
        Protected Function FindProductVariant(ByVal variantCode As String, ByRef productId As Long, ByRef variantId As Long) As Boolean
            If Not m_MapProductsWithVariants.ContainsKey(productId) Then
                Dim SQLSelect As String = "SELECT Product_Code , ProductVariant_Code, ProductVariant_ID "
                SQLSelect &= " FROM terpProducts INNER JOIN terpProductsVariants ON ProductVariant_Product_ID = Product_ID "
                SQLSelect &= " WHERE Product_ID = " & productId
                SQLSelect &= " ORDER BY Product_Code, ProductVariant_Code"

                Dim tableProductsVariants As Table = m_BItem.Portal.GetTable(SQLSelect)
                ' Upper bound RowCount-1 gives an empty array when there are no rows; that empty
                ' array is then left out of the cache.
                Dim productVariantsList(tableProductsVariants.RowCount - 1) As ProductVariantItem
                For i As Integer = 0 To tableProductsVariants.RowCount - 1
                    productVariantsList(i) = New ProductVariantItem(Trim(CType(tableProductsVariants.GetValue(i, 0), String)), Trim(CType(tableProductsVariants.GetValue(i, 1), String)), CLng(tableProductsVariants.GetValue(i, 2)))
                Next
                If tableProductsVariants.RowCount > 0 Then
                    m_MapProductsWithVariants.Add(productId, productVariantsList)
                End If
            End If

            variantCode = Trim(variantCode)
            If m_MapProductsWithVariants.ContainsKey(productId) Then
                Dim productVariantsList() As ProductVariantItem = CType(m_MapProductsWithVariants(productId), ProductVariantItem())
                For Each pvi As ProductVariantItem In productVariantsList
                    If String.Compare(pvi.variantCode, variantCode, True) = 0 Then
                        variantId = pvi.variantId
                        Return True
                    End If
                Next
            End If
            Return False
        End Function
    End Class
End Namespace
