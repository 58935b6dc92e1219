' Converts one or more source sales or purchase documents into a single new target document,
' queuing every database change in one DBScript so it runs as one transaction.
' ConvertDocumentsToDbs opens each source read-only and creates and saves the target once, from
' the first source. For each source it then copies lines in two passes: a binary export/import
' through a memory stream for the BinaryCopyItemBOGuids types, and a per-line CopyDocumentItem for
' the CopyItemBOGuids types. Subclasses supply the prefix, the item types, the new status and the
' line copy. Events let callers adjust the target before and after each source's lines are copied.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business
Imports OblaTec.BW2Browser.Infos

Namespace SalesPurchaseBase.Documents

Public MustInherit Class Conversion
    ''' <summary>
    ''' Business object GUID of the source document type. It is only used to look up
    ''' SourceDocumentCode.
    ''' </summary>
    Protected ReadOnly sourceDocumentBoGuid As String

    ''' <summary>
    ''' Business object GUID of the document type to create. It is passed to CreateTargetDocument
    ''' and used for TargetDocumentCode.
    ''' </summary>
    Protected ReadOnly targetDocumentBoGuid As String

    Protected portal As Portal

    ''' <summary>
    ''' Maps source line IDs to the GUIDs of their imported target lines. CollectImportedItemGuids
    ''' fills it for the current source document, and it is cleared after each source, so subclasses
    ''' can only read it while that source's lines are being copied.
    ''' </summary>
    Protected sourceIdToTargetGuidMap As Dictionary(Of Long, String)

#Region "Custom Events"

    ''' <summary>
    ''' Raised once, right after the target is built from the first source document and before it is
    ''' queued for saving, so handlers can still change its header.
    ''' </summary>
    Public Event AfterCreateDocumentDelegate(ByVal tbi As DocumentBase, ByVal sbi As DocumentBase)
    Public Event AfterCreateItemDelegate(ByVal tbi As DocumentBase, ByVal sbi As DocumentBase, ByVal sourceLine As BusinessItem, ByVal targetLine As BusinessItem)
    ''' <summary>
    ''' Raised before each source document's lines are copied. It receives the same restriction
    ''' list, quantity corrections and script that the copy uses.
    ''' </summary>
    Public Event BeforeCopyItemsDelegate(ByVal tbi As DocumentBase, ByVal sbi As DocumentBase, ByVal lineRestrictions As List(Of Long), quantityCorrections As Dictionary(Of Long, Decimal), dbs As DBScript)
    Public Event AfterCopyItemsDelegate(ByVal tbi As DocumentBase, ByVal sbi As DocumentBase, ByVal lineRestrictions As List(Of Long), quantityCorrections As Dictionary(Of Long, Decimal), dbs As DBScript)
    Public Event ProgressChanged As EventHandler(Of Nortavex.ProgressEventArgs)

#End Region

    ''' <summary>
    ''' Only stores its arguments. The Application argument is not kept.
    ''' </summary>
    Public Sub New(
            Application As Application,
            Portal As Portal,
            aSourceDocumentBoGuid As String,
            aTargetDocumentBoGuid As String)

        Me.portal = Portal
        Me.sourceDocumentBoGuid = aSourceDocumentBoGuid
        Me.targetDocumentBoGuid = aTargetDocumentBoGuid
        Me.sourceIdToTargetGuidMap = New Dictionary(Of Long, String)
    End Sub

    ''' <summary>
    ''' Overridable hook around AfterCreateItemDelegate, so a subclass's CopyDocumentItem can report
    ''' each new target line.
    ''' </summary>
    Protected Overridable Sub OnItemCreated(
            ByVal tbi As DocumentBase,
            ByVal sbi As DocumentBase,
            ByVal sourceLine As BusinessItem,
            ByVal targetLine As BusinessItem)
        RaiseEvent AfterCreateItemDelegate(tbi, sbi, sourceLine, targetLine)
    End Sub

    Public ReadOnly Property TargetDocumentCode() As String
        Get
            Return SalesPurchaseDocuments.DocumentCode(Me.targetDocumentBoGuid)
        End Get
    End Property

    Public ReadOnly Property SourceDocumentCode() As String
        Get
            Return SalesPurchaseDocuments.DocumentCode(Me.sourceDocumentBoGuid)
        End Get
    End Property

#Region "Overridables"

    Protected Overridable ReadOnly Property PreserveAllPrices() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overridable ReadOnly Property PreserveExplicitPrices() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Function GetDocumentItemSelectionSql(sbi As BusinessItem, lineIds As Long()) As String
        ' Selects items of the given source document that are joined to tbw2Items through their
        ' BOID. With Prefix "Sales" and ID 7 this gives "SalesDocumentItem_BOID=Item_BOID AND
        ' SalesDocumentItem_SalesDocument_ID = 7".
        Dim sql = String.Format("{0}DocumentItem_BOID=Item_BOID AND {0}DocumentItem_{0}Document_ID = {1}", Prefix, sbi.ID)

        ' A Nothing or empty array adds no ID filter, so every line of the document is selected.
        If lineIds IsNot Nothing AndAlso lineIds.Length > 0 Then
            sql &= " AND " & String.Format("{0}DocumentItem_ID IN ({1})", Prefix, TextConverter.Join(lineIds, ","))
        End If

        Return sql
    End Function

    ''' <summary>
    ''' Despite the loop variable's name, values flow from sbi into tbi: each managed header
    ''' property of tbi whose name starts with Prefix &amp; "Document_" and that has a data type
    ''' takes the value of sbi's property of the same name.
    ''' </summary>
    Protected Overridable Sub CopyDocumentManagementProperties(
            ByVal tbi As BusinessItem,
            ByVal sbi As BusinessItem)

        For Each sourceProperty In tbi.Properties.GetProperties

            If sourceProperty.IsManaged _
                AndAlso sourceProperty.Name.StartsWith(Prefix & "Document_") _
                AndAlso sourceProperty.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tNone Then

                'Nummer nicht übertragen !
                If sourceProperty.Name = Prefix & "Document_Number" AndAlso sourceProperty.ContentType = PropertyInfo.ContentType.ctManagedValue Then
                    ' Skipping the number when it is a managed value lets the target keep the
                    ' number it was created with instead of duplicating the source number.
                    Continue For
                End If

                sourceProperty.ManagedValue = sbi.Properties(sourceProperty.Name).Value
            End If
        Next
    End Sub

    Protected MustOverride ReadOnly Property BinaryCopyItemBOGuids() As String()
    Protected MustOverride ReadOnly Property CopyItemBOGuids() As String()
    Protected MustOverride ReadOnly Property Prefix() As String
    Protected MustOverride ReadOnly Property NewDocumentEditStatus() As Long

    Protected MustOverride Sub CopyDocumentItem(ByVal sbi As DocumentBase, ByVal tbi As DocumentBase,
                                                ByVal sourceLine As BusinessItem, ByVal quantityCorrections As Dictionary(Of Long, Decimal), ByVal dbs As DBScript)

#End Region

    Public Overridable Function ConvertDocuments(originalDocumentIds As IEnumerable(Of Long),
                                                 lineRestrictions As List(Of Long), quantityCorrections As Dictionary(Of Long, Decimal)) As String
        Dim targetGuid As String = Nothing
        ' Nothing reaches the database until Execute. Everything that ConvertDocumentsToDbs queues
        ' runs inside the transaction begun here and is committed on execute, so a failure in any
        ' source document leaves nothing written.
        Using dbs = Portal.CreateDBScript()

            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            ' Large line selections (over 100 IDs) make the script run on the server and add 30000
            ' to its timeout.
            If (lineRestrictions IsNot Nothing) AndAlso (lineRestrictions.Count > 100) Then
                dbs.ExecuteOnServer = True
                dbs.Timeout += 30000
            End If

            targetGuid = Me.ConvertDocumentsToDbs(originalDocumentIds, lineRestrictions, quantityCorrections, dbs)
            dbs.Execute()

        End Using
        Return targetGuid
    End Function

    Public Overridable Function ConvertDocumentsToDbs(ByVal originalDocumentIds As IEnumerable(Of Long),
                                                      ByVal lineRestrictions As List(Of Long),
                                                      quantityCorrections As Dictionary(Of Long, Decimal),
                                                      ByVal dbs As DBScript) As String
        Dim targetDocument As DocumentBase = Nothing
        Dim counter As Integer
        ' Every source document is merged into the same target. Only the first one decides the
        ' target's header.
        For Each originalDocumentId In originalDocumentIds

            Dim sbi As DocumentBase = CType(Me.portal.OpenItem(originalDocumentId, BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly), DocumentBase)
            Dim documentNumber = 0
            ' documentNumber is read first so the log message in the Catch can name the document
            ' even if a later step fails.
            Try
                documentNumber = sbi.Properties(sbi.Prefix & "Document_Number").ValueAsInt32

                'First time: Create TBI object and save
                If targetDocument Is Nothing Then
                    targetDocument = Me.CreateTargetDocument(sbi, Me.targetDocumentBoGuid)
                    RaiseEvent AfterCreateDocumentDelegate(targetDocument, sbi)
                    SaveTargetBusinessObjectToDBScript(targetDocument, dbs)
                End If

                RaiseEvent BeforeCopyItemsDelegate(targetDocument, sbi, lineRestrictions, quantityCorrections, dbs)
                Me.CopyDocumentItems(sbi, targetDocument, quantityCorrections, lineRestrictions, dbs)
                RaiseEvent AfterCopyItemsDelegate(targetDocument, sbi, lineRestrictions, quantityCorrections, dbs)

                If sbi.NeedsSave Then
                    sbi.SaveAndCloseToDBScript(dbs, False)
                End If
                ' Source line IDs are only meaningful per source document, so the map is reset
                ' before the next one.
                sourceIdToTargetGuidMap.Clear()
            Catch ex As Exception
                ' The error is logged with the document number and ID, then rethrown so
                ' ConvertDocuments never executes the script.
                Portal.Trace.Log(ex, String.Format("Conversion failed for document {0} / {1}: {2}", documentNumber, originalDocumentId, ex.Message), Me)
                Throw
            Finally
                If sbi IsNot Nothing AndAlso Not sbi.IsClosed Then
                    sbi.Close()
                End If
            End Try

            counter += 1
            ' The total comes from counting originalDocumentIds again on each pass, so the
            ' sequence must give the same items every time it is enumerated.
            OnProgressChanged(Me, New Nortavex.ProgressEventArgs(counter, originalDocumentIds.Count, String.Empty))
        Next

        Dim targetDocumentId As String = Nothing
        ' An ID of 0 means the target only exists in the queued script. Its ID is then resolved
        ' inside SQL from its GUID. Otherwise the known ID is wrapped as a subquery so
        ' RefreshAmounts gets the same kind of SQL expression either way.
        If targetDocument.ID = 0L Then
            targetDocumentId = ResolveID.GetResolverString(dbs, targetDocument.GUID)
        Else
            targetDocumentId = String.Format("(SELECT {0})", targetDocument.ID)
        End If

        ' Amounts are recalculated in SQL after all lines from all sources have been queued.
        DocumentBase.RefreshAmounts(dbs, Me.Prefix, targetDocumentId)

        CloseTargetBusinessObjectToDBScript(targetDocument, dbs)

        Return targetDocument.GUID
    End Function

    Protected Overridable Sub CloseTargetBusinessObjectToDBScript(
            ByVal tbi As DocumentBase,
            ByVal dbs As DBScript)

        tbi.CloseToDBScript(dbs)
    End Sub

    Protected Overridable Sub SaveTargetBusinessObjectToDBScript(
            ByVal tbi As DocumentBase,
            ByVal dbs As DBScript)

        tbi.SaveToDBScript(dbs, False)
    End Sub

    Protected Overridable Function CreateTargetDocument(
            ByVal sbi As DocumentBase,
            ByVal targetDocumentBOGuid As String) As DocumentBase

        Dim tbi = CType(Me.portal.CreateItem(targetDocumentBOGuid, Nothing, True), DocumentBase)

        Dim originalCreateStatus As Long = CLng(tbi.Properties(Prefix & "Document_Edit_Status_Dimension_ID").Value)
        tbi.CopyFrom(sbi)
        Me.CopyDocumentManagementProperties(tbi, sbi)
        tbi.Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = originalCreateStatus
        ' The document status dimension always starts at the subclass's NewDocumentEditStatus,
        ' whatever the source's status was.
        tbi.Properties(Prefix & "Document_Status_Dimension_ID").ManagedValue = NewDocumentEditStatus
        If Prefix = "Sales" Then
            ' Initialer Wert ist Ja, diese Info würde sich aber nur auf das Ausgangsdokument beziehen, ist aber im Folgedokument falsch
            tbi.Properties(Prefix & "Document_InvoiceDelivered").ManagedValue = False
        End If

        Return tbi
    End Function

    ''' <summary>
    ''' Binary copy runs first. The ID translations it records (sourceIdToTargetGuidMap) are then
    ''' available while CopyDocumentItem handles the remaining line types.
    ''' </summary>
    Protected Overridable Sub CopyDocumentItems(
            sbi As DocumentBase, tbi As DocumentBase,
            quantityCorrections As Dictionary(Of Long, Decimal), lineRestrictions As List(Of Long), dbs As DBScript)
        Me.BinaryCopyDocumentItems(sbi, tbi, lineRestrictions, dbs)

        Dim sb As New System.Text.StringBuilder
        ' Lists the source document's lines, limited to the restricted IDs when there are any, and
        ' to lines whose BOID matches one of the CopyItemBOGuids. Each GUID is turned into an item
        ' ID through GetItemIDbyGUID and joined with commas.
        sb.AppendFormat("SELECT {0}DocumentItem_ID, {0}DocumentItem_BOID FROM terp{0}DocumentsItems WHERE {0}DocumentItem_{0}Document_ID = {1}", Prefix, sbi.ID)
        If lineRestrictions IsNot Nothing AndAlso lineRestrictions.Count > 0 Then
            sb.Append(" AND ").Append(Prefix).Append("DocumentItem_ID IN (").Append(TextConverter.Join(lineRestrictions.ToArray, ",")).Append(")")
        End If
        sb.Append(" AND ").Append(Prefix).Append("DocumentItem_BOID IN (")
        sb.Append(Join(Array.ConvertAll(Of String, String)(CopyItemBOGuids, (Function(x) portal.GetItemIDbyGUID(x).ToString)), ","))
        sb.Append(")")
        Dim t = portal.GetTableNoCacheUpdate(sb.ToString)

        For i = 0 To t.RowCount - 1
            Dim sbiDocumentItem As BusinessItem = Nothing
            Try
                ' Each line is opened through the source document and closed in Finally, even when
                ' CopyDocumentItem throws.
                sbiDocumentItem = sbi.OpenItem(CLng(t.GetValue(i, 0)))
                Me.CopyDocumentItem(sbi, tbi, sbiDocumentItem, quantityCorrections, dbs)
            Finally
                If sbiDocumentItem IsNot Nothing Then
                    sbiDocumentItem.Close()
                End If
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Returns a copy, so an override may filter the list without changing the caller's
    ''' lineRestrictions. Nothing means no restriction.
    ''' </summary>
    Protected Overridable Function GetDocumentItemsForBinaryCopy(
            lineRestrictions As List(Of Long)) As List(Of Long)
        If lineRestrictions Is Nothing Then
            Return Nothing
        Else
            Return New List(Of Long)(lineRestrictions)
        End If
    End Function

    Private Sub BinaryCopyDocumentItems(
            sbi As DocumentBase, tbi As DocumentBase, lineRestrictions As List(Of Long), dbs As DBScript)
        'Alle(n) Items gemäss Filter lesen
        Dim itemIds As List(Of Long) = GetDocumentItemsForBinaryCopy(lineRestrictions)
        ' Nothing copies every line. An empty list means no line is selected, so the binary pass
        ' is skipped entirely.
        If itemIds Is Nothing OrElse itemIds.Any Then
            'Datei im MemoryStream aufbauen
            Dim fs As New System.IO.MemoryStream
            Dim br As New System.IO.BinaryWriter(fs)
            ' The translator maps the source document ID to the target GUID, so exported lines are
            ' re-parented to the target on import.
            Dim ti As Portal.ItemTranslatorInfo = Me.GetItemTranslatorInfo(sbi, tbi, itemIds)

            Dim boi As BusinessObjectInfo
            Dim countItemBOs As Integer = 0

            Try
                ' The handler is attached only for this export and removed in Finally, so a failed
                ' export cannot leave this conversion subscribed to the translator.
                AddHandler ti.BeforeExport, AddressOf Me.BeforeDocumentItemExport
                For i = 0 To BinaryCopyItemBOGuids.GetUpperBound(0)
                    Dim itemBoGuid As String = BinaryCopyItemBOGuids(i)
                    If Not String.IsNullOrEmpty(itemBoGuid) Then
                        boi = portal.ConfigurationInfo.BusinessObjectInfos(itemBoGuid)
                        ' Each block in the stream is the business object GUID followed by that
                        ' type's exported rows. The read loop below relies on this layout and on
                        ' countItemBOs, which counts only the non-empty GUIDs written.
                        br.Write(boi.GUID)
                        Dim restrictions As Long() = Nothing
                        If itemIds IsNot Nothing Then
                            restrictions = itemIds.ToArray
                        End If
                        portal.ExportAllItems(boi, br, GetDocumentItemSelectionSql(sbi, restrictions), "", ti)
                        countItemBOs += 1
                    End If
                Next
            Finally
                RemoveHandler ti.BeforeExport, AddressOf Me.BeforeDocumentItemExport
            End Try

            fs.Seek(0, System.IO.SeekOrigin.Begin)
            Dim rd As New System.IO.BinaryReader(fs)

            'Datei wieder einlesen
            For i = 0 To (countItemBOs - 1)
                Dim itemBoGuid As String = rd.ReadString
                boi = portal.ConfigurationInfo.BusinessObjectInfos(itemBoGuid)
                portal.ImportTable(rd, dbs, False, boi, True, BusinessObjectInfo.ExportDataStyle.ImportWithoutOverride, ti)
            Next


            ' References that could not be resolved during import are collected by the script
            ' under "ImportResolveLater" and resolved here, after all blocks are imported.
            Dim resolveLater As ArrayList = CType(dbs.Item("ImportResolveLater"), System.Collections.ArrayList)
            If resolveLater IsNot Nothing Then
                ResolveStruct.Resolve(portal, dbs, resolveLater)
            End If

            'Memory Stream bereinigen
            rd.Close()
            br.Close()

            ' The translator's ReplaceIDByGuid now holds the source ID to new GUID pairs, and both
            ' the map and the hook read it.
            CollectImportedItemGuids(ti)
            OnAfterDocumentItemImport(tbi, sbi, ti, dbs)
        End If
    End Sub

    Protected Overridable Function GetItemTranslatorInfo(ByVal sbi As DocumentBase, ByVal tbi As DocumentBase, ByVal lineRestrictions As List(Of Long)) As Portal.ItemTranslatorInfo
        Dim ti = New Portal.ItemTranslatorInfo
        ti.AddTranslateIDToGuid(sbi.ID, tbi.GUID)
        ti.ExportAsNewItems = True

        Return ti
    End Function

    Private Sub BeforeDocumentItemExport(ByVal t As BW2Browser.Tools.Table, ByVal iti As Portal.ItemTranslatorInfo)
        Me.OnBeforeDocumentItemExport(t, iti)
    End Sub

    Protected Overridable Sub OnBeforeDocumentItemExport(ByVal t As BW2Browser.Tools.Table, ByVal iti As Portal.ItemTranslatorInfo)
    End Sub

    ''' <summary>
    ''' For each imported line, queues an update that stores the source line ID on the new target
    ''' line, found by its GUID in tbw2Items. With Prefix "Sales" the column is
    ''' "SalesDocumentItem_Source" &amp; docCode &amp; "_SalesDocumentItem_ID", where docCode is the
    ''' source document type's code.
    ''' </summary>
    Protected Overridable Sub OnAfterDocumentItemImport(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem, ByVal iti As Portal.ItemTranslatorInfo, ByVal dbs As DBScript)
        Dim docCode = SalesPurchaseDocuments.DocumentCode(sbi.BusinessObject.ID)
        Dim sourceDocumentColumnName As String = Prefix & "DocumentItem_Source" & docCode & "_" & Prefix & "DocumentItem_ID"
        For Each kvp As DictionaryEntry In iti.ReplaceIDByGuid
            Dim x As Long = CLng(kvp.Key)
            Dim g As String = CStr(kvp.Value)
            If x <> sbi.ID Then
                dbs.AddSQL("UPDATE terp" & Prefix & "DocumentsItems SET " & sourceDocumentColumnName & "=" & x & " WHERE " & Prefix & "DocumentItem_ID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & g.Replace("'", "''") & "')")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws if the same source ID appears twice. The Clear after each source
    ''' document keeps IDs from different documents apart.
    ''' </summary>
    Private Sub CollectImportedItemGuids(ByVal iti As Portal.ItemTranslatorInfo)
        For Each kvp As DictionaryEntry In iti.ReplaceIDByGuid
            Dim x As Long = CLng(kvp.Key)
            Dim g As String = CStr(kvp.Value)
            Me.sourceIdToTargetGuidMap.Add(x, g)
        Next
    End Sub

#Region "Custom Event"

    Protected Overridable Sub OnProgressChanged(sender As Object, args As Nortavex.ProgressEventArgs)
        RaiseEvent ProgressChanged(sender, args)
    End Sub

#End Region

#Region "Kopier-Funktionen"

    ''' <summary>
    ''' Wird nach Kopie von Daten nur im Zielobjekt, jedoch für alle Kombinationen von Ziel- und Quelldokumenten ausgeführt
    ''' Inhalt kann natürlich vom Quelldokument abhängen
    ''' </summary>
    ''' <param name="tbi"></param>
    ''' <param name="sbi"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub AfterDocumentCopy_TargetAll(ByVal tbi As BusinessItem, ByVal sbi As BusinessItem)
        tbi.Properties(Prefix & "Document_AddressDocumentTo").ManagedValue = sbi.Properties(Prefix & "Document_AddressDocumentTo").Value
        tbi.Properties(Prefix & "Document_AddressDocumentCopyTo").ManagedValue = sbi.Properties(Prefix & "Document_AddressDocumentCopyTo").Value
        tbi.Properties(Prefix & "Document_AddressInvoiceTo").ManagedValue = sbi.Properties(Prefix & "Document_AddressInvoiceTo").Value
        tbi.Properties(Prefix & "Document_AddressDeliveryNoteTo").ManagedValue = sbi.Properties(Prefix & "Document_AddressDeliveryNoteTo").Value
        tbi.Properties(Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Editing
        tbi.Properties(Prefix & "Document_DebtorRelationGuid").ManagedValue = Guid.NewGuid().ToString
        tbi.Properties(Prefix & "Document_FinancialTransfer_ID").ManagedValue = Nothing
        tbi.Properties(Prefix & "Document_Delete_FinancialTransfer_ID").ManagedValue = Nothing

        Dim currencyCalculator As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
        ' The rates are recalculated for the target's own date and company. The CC rate comes from
        ' the CC currency, and the input rate is the cross rate from the input currency to the CC
        ' currency.
        Dim documentDate As Date = CDate(tbi.Properties(Prefix & "Document_Date").Value)
        'Keine betragsabhängige Berechnung
        Dim company As Long = CLng(tbi.Properties(Prefix & "Document_Company_ID").Value)
        Dim currencyCC As Long = CLng(tbi.Properties(Prefix & "Document_CC_Currency_ID").Value)
        Dim currencyInput As Long = CLng(tbi.Properties(Prefix & "Document_Currency_ID").Value)

        tbi.Properties(Prefix & "Document_CC_CurrencyRate").ManagedValue = currencyCalculator.GetExchangeRate(currencyCC, company, documentDate)
        tbi.Properties(Prefix & "Document_Input_CurrencyRate").ManagedValue = currencyCalculator.GetCrossRate(currencyInput, currencyCC, company, documentDate)
    End Sub

#End Region

End Class

End Namespace
