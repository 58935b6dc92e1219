' Drives a payment proposal wizard. The user selects open documents in the TreeGridSearchResult
' grid and adds them to a pending set keyed by document ID (PaymentDocuments). The pending set is
' reviewed in the TGAmountOverview grid and then turned into payment orders. A single value date,
' held in the Runtime_DateValue property and kept inside a window from ten days back to sixty days
' ahead, drives the discount calculation in both grids. Discount inputs and results are cached per
' document in Discounts and marked stale through m_DocumentsToUpdateDiscount. PreviewDocuments
' rebuilds the overview from PaymentDocuments and hides those documents from the search grid, so
' nearly every change ends by calling it. m_Prefix is put in front of every document column and
' table name used here.
Imports System.Text
Imports OblaTec.BW2Browser, OblaTec.BW2Browser.BusinessObjects, OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms, OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.Common
Imports Nortavex.Diagnostics.Extensions
Imports OblaTec.BW2Browser.Portal
Imports Nortavex.Business.Finance

Namespace SalesPurchaseBase
    ''' <summary>
    ''' Bankeinzug
    ''' </summary>
    Public MustInherit Class PaymentProposalBase
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Only TransferDocuments writes to this source; it records a failed validation before the
        ''' exception is rethrown.
        ''' </summary>
        Private ts As New TraceSource("Business.Financials.Payments")
        ''' <summary>
        ''' Backing table for the overview grid. PreviewDocuments rebuilds it, and the overview's
        ''' RefreshingData event hands it to the grid in place of a database load.
        ''' </summary>
        Protected m_Totals As Table
        Protected m_DateNow As DateTime = Date.Today
        Protected m_Prefix As String
        Protected m_PaymentOrderGuid As String
        Protected m_PaymentOrderItemGuid As String
        Protected m_InvoiceBoId As Long
        ''' <summary>
        ''' Pending payment lines keyed by document ID. A key present here means the document is
        ''' listed in the overview and excluded from the search grid by the SQL restriction that
        ''' PreviewDocuments builds.
        ''' </summary>
        Protected m_PaymentDocuments As Dictionary(Of Long, PaymentOrderLineData)
        ''' <summary>
        ''' Cache keyed by document ID that holds discount inputs and the last calculated result. An
        ''' entry is rebuilt only when its ID is missing or flagged in m_DocumentsToUpdateDiscount,
        ''' and no code in this class removes entries.
        ''' </summary>
        Protected m_Discounts As Dictionary(Of Long, PaymentOrderLineDiscountData)
        ''' <summary>Documents which changed after its calculation in treegrid</summary>
        Protected m_DocumentsToUpdateDiscount As HashSet(Of Long)
        ''' <summary>
        ''' Filled by AddDocumentsToPaymentOrder and CreatePaymentDraft from
        ''' GetRelatedDocumentsAmount. It is copied into each PaymentOrderLineData when that line is
        ''' created.
        ''' </summary>
        Protected m_RelatedDocumentAmounts As Dictionary(Of Long, Decimal)
        ''' <summary>
        ''' IDs of drafts saved through CreatePaymentDraft. IDs still listed are deleted from the
        ''' database when the form closes or the line is removed. A successful transfer takes its
        ''' IDs off this list first, so those drafts survive.
        ''' </summary>
        Protected m_PaymentDrafts As List(Of Long)
        Protected m_PaymentDraftGuid As String
        ''' <summary>
        ''' Read once in OnLayoutComplete to decide whether CreatePayment goes on the overview
        ''' toolbar, so it must be set before layout completes.
        ''' </summary>
        Protected m_PaymentDraftEnabled As Boolean
        ''' <summary>
        ''' Together with m_InvoiceBoId, this gates the three SetAmount entries in the overview
        ''' popup menu. Those entries appear only for lines whose Boid equals m_InvoiceBoId.
        ''' </summary>
        Protected m_PartialPaymentEnabled As Boolean
        ''' <summary>
        ''' Written, along with m_EditStatusReleasedId, into a new draft's status properties just
        ''' before CreatePaymentDraft saves it.
        ''' </summary>
        Protected m_DocumentStatusReleasedId As Long
        Protected m_EditStatusReleasedId As Long


        Protected Property Totals As Table
            Get
                Return m_Totals
            End Get
            Set(value As Table)
                m_Totals = value
            End Set
        End Property

        Protected Property PaymentDocuments As Dictionary(Of Long, PaymentOrderLineData)
            Get
                Return m_PaymentDocuments
            End Get
            Set(value As Dictionary(Of Long, PaymentOrderLineData))
                m_PaymentDocuments = value
            End Set
        End Property

        Protected Property Discounts As Dictionary(Of Long, PaymentOrderLineDiscountData)
            Get
                Return m_Discounts
            End Get
            Set(value As Dictionary(Of Long, PaymentOrderLineDiscountData))
                m_Discounts = value
            End Set
        End Property

        ''' <summary>
        ''' Key - document id, value - related documents amount
        ''' </summary>
        Protected Property RelatedDocumentAmounts As Dictionary(Of Long, [Decimal])
            Get
                Return m_RelatedDocumentAmounts
            End Get
            Set(value As Dictionary(Of Long, [Decimal]))
                m_RelatedDocumentAmounts = value
            End Set
        End Property

        ''' <summary>
        ''' Registers menu items and the Runtime_DateValue property, which defaults to today, and
        ''' creates the empty collections. The collections must exist before any grid event fires,
        ''' because PreviewDocuments, CalculateDiscount and the event handlers read them without
        ''' null checks.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Me.Menus.Add("TransferDocuments", "AddCredDocuments", "AccountChart", "")
            Me.Menus.Add("AddToPaymentOrder", "AddToPaymentOrder", "AddItem", "")
            Me.Properties.Add("Runtime_DateValue", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties("Runtime_DateValue").Value = Date.Today
            Me.Menus.Add("DateValueLeft", "ValueDate", "backward", "")
            Me.Menus.Add("DateValueRight", "ValueDate", "forward", "")
            ' The date picker's caption is always formatted as dd.MM.yyyy, whatever the culture.
            ' Every place that changes the value date repeats the same three steps: set the
            ' property, copy it back into the picker, and reformat the caption.
            Dim d As Tools.MenuItem = Me.Menus.AddDatePicker("DateValueSelection", "", 80)
            d.SetToolTipTextKey("ValueDate")
            Dim dc As DatePickerMenuItem = DirectCast(Me.Menus("DateValueSelection"), DatePickerMenuItem)
            dc.SelectedDate = CDate(Me.Properties("Runtime_DateValue").Value)
            dc.CurrentCaption = Format(dc.SelectedDate, "dd.MM.yyyy")
            ' The picker's click is wired by hand to OnMenuItemClickInternal. OnDispose removes
            ' the same handler, so the two lines must change together.
            AddHandler Me.Menus("DateValueSelection").OnClick, AddressOf OnMenuItemClickInternal
            Me.Menus.Add("ChangeBankAccount", "ChangeBankAccount", "bank", "")
            Me.Menus.Add("RemoveFromPaymentOrder", "RemoveFromPaymentOrder", "delete", "")
            Me.Menus.Add("SetAmountManual", "SetAmountManual", "FinPayablesChangeAmount", "")
            Me.Menus.Add("SetAmountInvoice", "SetAmountInvoice", "FinPayablesResetAmount", "")
            Me.Menus.Add("SetAmountRelated", "SetAmountRelated", "FinPayablesAmountToBalance", "")
            Me.Menus.Add("CreatePayment", "CreatePayment", "finpayablespayment", "") 'idee85

            Me.PaymentDocuments = New Dictionary(Of Long, PaymentOrderLineData)
            Me.Discounts = New Dictionary(Of Long, PaymentOrderLineDiscountData)
            Me.RelatedDocumentAmounts = New Dictionary(Of Long, [Decimal])
            Me.m_PaymentDrafts = New List(Of Long)
            Me.m_DocumentsToUpdateDiscount = New HashSet(Of Long)
        End Sub 'OnCreate

        ''' <summary>
        ''' Places the menus on the two grid toolbars. A failure to find either grid is swallowed so
        ''' that the initial PreviewDocuments still runs; that call sets the search restriction and
        ''' loads the empty overview.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            Try
                Dim tgSR As TreeGrid = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid)
                Dim index1 As Integer = tgSR.ToolBar.AddCell(False)
                tgSR.ToolBar.Add(Me.Menus("AddToPaymentOrder"), True, index1)
                tgSR.ToolBar.AddSeparator(index1)
                tgSR.ToolBar.Add(Me.Menus("DateValueLeft"), False, index1)
                tgSR.ToolBar.Add(Me.Menus("DateValueSelection"), True, index1)
                tgSR.ToolBar.Add(Me.Menus("DateValueRight"), False, index1)

                Dim tgOV As TreeGrid = DirectCast(Host.Control("TGAmountOverview"), TreeGrid)
                Dim index2 As Integer = tgOV.ToolBar.AddCell(False)
                tgOV.ToolBar.Add(Me.Menus("TransferDocuments"), True, index2)
                tgOV.ToolBar.AddSeparator(index2)
                tgOV.ToolBar.Add(Me.Menus("RemoveFromPaymentOrder"), True, index2)
                If m_PaymentDraftEnabled Then
                    tgOV.ToolBar.Add(Me.Menus("CreatePayment"), True, index2)
                End If 'idee85
            Catch
            End Try
            PreviewDocuments()
            Host.SetSplitterMinHeight(300)
        End Sub 'OnLayoutComplete

        ''' <summary>
        ''' Clamps the value date to the window from today minus 10 days to today plus 60. For
        ''' example, with today on 1 March, a pick of 10 May (70 days ahead) becomes 30 April and a
        ''' balloon shows the valid range. The Host check skips this while the form has no host, and
        ''' any exception is swallowed.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            Try
                Select Case sender.Name
                    Case "Runtime_DateValue"
                        If Host IsNot Nothing Then
                            Dim d1 As Date = CDate(NewValue)
                            Dim lDateDiff As Long = DateDiff(DateInterval.Day, Date.Today, d1)
                            If lDateDiff > 60 Then
                                NewValue = Date.Today.AddDays(60)
                                Host.Control("TGAmountOverview").BalloonBox(GetCaptionByKey("ValidDateRange") & ": " & Date.Today.AddDays(-10).ToString("d") & " - " & Date.Today.AddDays(60).ToString("d"), GetCaptionByKey("InvalidDateValue"), "", Nothing, Nothing)
                            ElseIf lDateDiff < -10 Then
                                NewValue = Date.Today.AddDays(-10)
                                Host.Control("TGAmountOverview").BalloonBox(GetCaptionByKey("ValidDateRange") & ": " & Date.Today.AddDays(-10).ToString("d") & " - " & Date.Today.AddDays(60).ToString("d"), GetCaptionByKey("InvalidDateValue"), "", Nothing, Nothing)
                            Else
                                Forms.Control.HideBalloons(Host.Control("TGAmountOverview"))
                            End If
                            ' The difference is recomputed from the clamped value. Only the two
                            ' edge values can then match, and the matching arrow is disabled so
                            ' that stepping cannot leave the window.
                            d1 = CDate(NewValue)
                            lDateDiff = DateDiff(DateInterval.Day, Date.Today, d1)
                            Select Case lDateDiff
                                Case -10
                                    Me.Menus("DateValueLeft").Enabled = False
                                    Me.Menus("DateValueRight").Enabled = True
                                Case 60
                                    Me.Menus("DateValueLeft").Enabled = True
                                    Me.Menus("DateValueRight").Enabled = False
                                Case Else
                                    Me.Menus("DateValueLeft").Enabled = True
                                    Me.Menus("DateValueRight").Enabled = True
                            End Select
                        End If
                End Select
            Catch
            End Try
        End Sub 'OnPropertyValidate

        ''' <summary>
        ''' Recomputes the discount columns of the rows already loaded for the current value date,
        ''' without reloading from the database. initColumns is False because RefreshingData already
        ''' added the columns.
        ''' </summary>
        Private Sub RefreshTreeGridSearchResult()
            Dim tgSearchResult As TreeGrid = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid)
            CalculateDiscount(tgSearchResult.InnerTable, False)
            tgSearchResult.InvalidateDisplay()
        End Sub

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "DateValueSelection"
                    ' Assigning ManagedValue runs OnPropertyValidate, which may clamp the date.
                    ' The picker is therefore read back from the property instead of keeping the
                    ' user's choice.
                    Me.Properties("Runtime_DateValue").ManagedValue = DirectCast(Me.Menus(Key), DatePickerMenuItem).SelectedDate
                    Dim dc As DatePickerMenuItem = DirectCast(Me.Menus("DateValueSelection"), DatePickerMenuItem)
                    dc.SelectedDate = CDate(Me.Properties("Runtime_DateValue").Value)
                    dc.CurrentCaption = Format(dc.SelectedDate, "dd.MM.yyyy")
                    RefreshTreeGridSearchResult()
                Case "DateValueLeft"
                    ' Each arrow moves the date by one day. Validation stops it at the window
                    ' edges and disables the arrow there.
                    Me.Properties("Runtime_DateValue").ManagedValue = CDate(Properties("Runtime_DateValue").ManagedValue).AddDays(-1)
                    Dim dc As DatePickerMenuItem = DirectCast(Me.Menus("DateValueSelection"), DatePickerMenuItem)
                    dc.SelectedDate = CDate(Me.Properties("Runtime_DateValue").Value)
                    dc.CurrentCaption = Format(dc.SelectedDate, "dd.MM.yyyy")
                    RefreshTreeGridSearchResult()
                Case "DateValueRight"
                    Me.Properties("Runtime_DateValue").ManagedValue = CDate(Properties("Runtime_DateValue").ManagedValue).AddDays(1)
                    Dim dc As DatePickerMenuItem = DirectCast(Me.Menus("DateValueSelection"), DatePickerMenuItem)
                    dc.SelectedDate = CDate(Me.Properties("Runtime_DateValue").Value)
                    dc.CurrentCaption = Format(dc.SelectedDate, "dd.MM.yyyy")
                    RefreshTreeGridSearchResult()
                Case "TransferDocuments"
                    TransferDocuments()
                Case "ChangeBankAccount"
                    ChangeBankAccount()
                Case "AddToPaymentOrder"
                    AddDocumentsToPaymentOrder()
                Case "RemoveFromPaymentOrder"
                    RemoveDocumentsFromPaymentOrder()
                Case "CreatePayment"
                    CreatePaymentDraft()
                Case "SetAmountManual"
                    Dim tgOV As TreeGrid = DirectCast(Host.Control("TGAmountOverview"), TreeGrid)
                    Dim ids() As Long = tgOV.GetSelectedIDs()
                    Dim amountChanged As Boolean = False
                    For Each id As Long In ids
                        ' Prompts once per selected overview line. The minimum is zero, and only a
                        ' positive entry replaces the amount. The overview is rebuilt only if at
                        ' least one amount changed. Selected IDs are looked up in
                        ' PaymentDocuments, so they must come from the overview grid.
                        Dim newAmount As [Decimal] = BW2Browser.Application.InputDecimal(Me, "New amount for document " & Me.PaymentDocuments(id).Number, Me.PaymentDocuments(id).Amount, Decimal.Zero, Decimal.MaxValue, "Prime", "msgbox2", Nothing)
                        If newAmount > 0 Then
                            Me.PaymentDocuments(id).Amount = newAmount
                            amountChanged = True
                        End If
                    Next
                    If amountChanged Then
                        Me.PreviewDocuments()
                    End If
                Case "SetAmountInvoice"
                    Dim tgOV As TreeGrid = DirectCast(Host.Control("TGAmountOverview"), TreeGrid)
                    Dim ids() As Long = tgOV.GetSelectedIDs()
                    If ids.Length > 0 Then
                        For Each id As Long In ids
                            ' Resets each selected line to the invoice amount stored when the line
                            ' was built.
                            Me.PaymentDocuments(id).Amount = Me.PaymentDocuments(id).OriginalInvoiceAmount
                        Next
                        Me.PreviewDocuments()
                    End If
                Case "SetAmountRelated"
                    Dim tgOV As TreeGrid = DirectCast(Host.Control("TGAmountOverview"), TreeGrid)
                    Dim ids() As Long = tgOV.GetSelectedIDs()
                    If ids.Length > 0 Then
                        For Each id As Long In ids
                            ' Sets each selected line to its related-documents amount as stored.
                            ' The overview displays that value negated.
                            Me.PaymentDocuments(id).Amount = Me.PaymentDocuments(id).RelatedDocumentsAmount
                        Next
                        Me.PreviewDocuments()
                    End If
            End Select
        End Sub 'OnMenuItemClick

        ''' <summary>
        ''' Routes grid events from the two grids. The search grid gets discount columns and
        ''' auto-dating; the overview grid gets its data from Totals and its popup entries.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Select Case sender.Name
                Case "TreeGridSearchResult"
                    Select Case e.Name
                        Case "OnShowPopupMenu"
                            With DirectCast(e, TreeGrid.OnShowPopupMenu)
                                .MenuBar.AddSeparator()
                                .MenuBar.Add(Me.Menus("ChangeBankAccount"))
                            End With
                        ' After the search grid reloads, the overview is rebuilt. PreviewDocuments
                        ' reloads the search grid again only when its restriction text changes,
                        ' which keeps this from looping.
                        Case "AfterRefreshingData"
                            Me.PreviewDocuments()
                            e.Handled = True
                        Case "RefreshingData"
                            ' Adds the discount columns if they are missing and fills them before
                            ' the freshly loaded rows are shown.
                            Me.CalculateDiscount(DirectCast(e, TreeGrid.RefreshingData).Table, True)
                        Case "QueryMenuItemEnabled"
                            Dim tg As TreeGrid = DirectCast(sender, TreeGrid)
                            ' Picks a value date from the selection. It takes the earliest
                            ' discount deadline that is still today or later, or an earlier due
                            ' date. For example, with today on 5 March, a document dated 1 March
                            ' with 14 discount days gives 1 March + 13 = 14 March; a due date of
                            ' 31 March is later, so 14 March is chosen.
                            If tg.InnerTable.CurrentRowIndex >= 0 Then
                                Dim ids() As Long = tg.GetSelectedIDs()
                                Dim skontoDate As Date = Date.MaxValue
                                For row As Integer = 0 To tg.InnerTable.RowCount - 1
                                    If ids.Contains(CLng(tg.InnerTable.GetValue(row, Me.m_Prefix & "Document_ID"))) Then
                                        Dim dateDue As Date = CDate(tg.InnerTable.GetValue(row, Me.m_Prefix & "Document_DateDue"))
                                        Dim docDate As Date = CDate(tg.InnerTable.GetValue(row, Me.m_Prefix & "Document_Date"))
                                        Dim discountDays As Integer = CInt(tg.InnerTable.GetValue(row, "PaymentCondition_DiscountDays"))
                                        If discountDays > 0 Then
                                            ' The deadline here is the document date plus discount
                                            ' days minus one. CalculateDiscount builds its
                                            ' DiscountDate as the document date plus discount
                                            ' days.
                                            Dim tmpSkontoDate As Date = docDate.AddDays(discountDays - 1)
                                            If tmpSkontoDate >= Date.Today AndAlso tmpSkontoDate < skontoDate Then
                                                skontoDate = tmpSkontoDate
                                            End If
                                        End If
                                        ' The due date is compared even when it lies in the past.
                                        ' Such a result is then replaced by today.
                                        If dateDue < skontoDate Then
                                            skontoDate = dateDue
                                        End If
                                    End If
                                Next

                                ' If no selected row supplied a date, or the chosen date has
                                ' already passed, today is used.
                                If skontoDate = Date.MaxValue OrElse skontoDate < Date.Today Then
                                    skontoDate = Date.Today
                                End If
                                ' The property is written and the grid recalculated only when the
                                ' date actually changes, because this query event can fire
                                ' repeatedly.
                                If Not skontoDate = CDate(Me.Properties("Runtime_DateValue").ManagedValue) Then
                                    Me.Properties("Runtime_DateValue").ManagedValue = skontoDate
                                    Dim dc As DatePickerMenuItem = DirectCast(Me.Menus("DateValueSelection"), DatePickerMenuItem)
                                    dc.SelectedDate = CDate(Me.Properties("Runtime_DateValue").Value)
                                    dc.CurrentCaption = Format(dc.SelectedDate, "dd.MM.yyyy")
                                    RefreshTreeGridSearchResult()
                                End If
                            End If
                    End Select
                Case "TGAmountOverview"
                    Select Case e.Name
                        Case "OnShowPopupMenu"
                            Dim tgAm As TreeGrid = DirectCast(sender, TreeGrid)
                            With DirectCast(e, TreeGrid.OnShowPopupMenu)
                                If .RowIndex > -1 AndAlso .RowIndex < tgAm.InnerTable.RowCount Then
                                    Dim docId As Long = CLng(tgAm.InnerTable.GetValue(.RowIndex, Me.m_Prefix & "Document_ID"))
                                    ' Every overview row comes from PaymentDocuments, so the key
                                    ' exists. The amount entries are offered only for lines whose
                                    ' Boid equals m_InvoiceBoId, and only when partial payment is
                                    ' enabled.
                                    If Me.PaymentDocuments(docId).Boid = Me.m_InvoiceBoId AndAlso Me.m_PartialPaymentEnabled Then
                                        .MenuBar.AddSeparator()
                                        .MenuBar.Add(Me.Menus("SetAmountManual"))
                                        .MenuBar.Add(Me.Menus("SetAmountInvoice"))
                                        .MenuBar.Add(Me.Menus("SetAmountRelated"))
                                    End If
                                    .MenuBar.AddSeparator()
                                    .MenuBar.Add(Me.Menus("RemoveFromPaymentOrder"))
                                End If
                            End With
                        Case "RefreshingData"
                            ' The overview never queries the database. It shows whatever Totals
                            ' PreviewDocuments last built.
                            DirectCast(e, TreeGrid.RefreshingData).Table = Me.Totals
                            e.Handled = True
                    End Select
            End Select
        End Sub 'OnControlEvent

        ''' <summary>
        ''' Deletes every draft still listed. Drafts that a successful TransferDocuments used were
        ''' already taken off the list, so they are kept.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)
            For Each docId As Long In Me.m_PaymentDrafts
                Portal.CurrentInstance.DeleteItem(docId, Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(Me.m_PaymentDraftGuid), Nothing, Nothing)
            Next
        End Sub 'OnClose

        ''' <summary>
        ''' For each row, reuses the cached Discounts entry unless it is missing or flagged.
        ''' Otherwise it rebuilds the entry from the row's payment condition, document amount and
        ''' currency value. It then writes the amount with discount, the discount and the discount
        ''' date calculated for the current value date into three columns. initColumns is True only
        ''' on RefreshingData, when the columns may be missing.
        ''' </summary>
        Private Sub CalculateDiscount(ByVal dataTable As Table, ByVal initColumns As Boolean)
            With dataTable
                If initColumns Then
                    If Not .Columns.Exists(m_Prefix & "Document_AmountWithDiscount") Then
                        .Columns.Add(m_Prefix & "Document_AmountWithDiscount", DataTypeEnum.tDouble)
                    End If
                    If Not .Columns.Exists(m_Prefix & "Document_Discount") Then
                        .Columns.Add(m_Prefix & "Document_Discount", DataTypeEnum.tDouble)
                    End If
                    If Not .Columns.Exists(m_Prefix & "Document_SkontoDate") Then
                        .Columns.Add(m_Prefix & "Document_SkontoDate", DataTypeEnum.tDate)
                    End If
                End If

                Dim calculationDate As Date = CDate(Properties("Runtime_DateValue").ManagedValue)

                For row As Integer = 0 To .RowCount - 1
                    Dim docId As Long = CLng(.GetValue(row, m_Prefix & "Document_ID"))

                    'Recalculate in case documents recalculated
                    If Not Discounts.ContainsKey(docId) OrElse m_DocumentsToUpdateDiscount.Contains(docId) Then
                        Dim discountDays As Integer = CInt(.GetValue(row, "PaymentCondition_DiscountDays"))
                        Dim docDate As Date = CDate(.GetValue(row, m_Prefix & "Document_Date"))
                        ' Date.MinValue is the discount date passed on when discount days are zero
                        ' or less.
                        Dim discountDate As Date = Date.MinValue
                        If discountDays > 0 Then
                            ' Example: a document dated 1 March with 14 discount days gets 15
                            ' March as its DiscountDate.
                            discountDate = docDate.AddDays(discountDays)
                        End If

                        Dim docBOID As Long = CLng(.GetValue(row, Me.m_Prefix & "Document_BOID"))
                        Dim docAmountTotal As [Decimal] = CDec(.GetValue(row, Me.m_Prefix & "Document_AmountTotal"))
                        Dim discountPercent As [Decimal] = CDec(.GetValue(row, "PaymentCondition_DiscountPercent"))
                        Dim currMod As [Decimal] = CDec(.GetValue(row, "Currency_" & Me.m_Prefix & "Mod"))
                        Dim docDiscountData As PaymentOrderLineDiscountData = New PaymentOrderLineDiscountData(docId, docBOID, docAmountTotal, discountPercent, discountDate, currMod)
                        Me.Discounts(docId) = docDiscountData

                        'remove because already recalculated
                        If m_DocumentsToUpdateDiscount.Contains(docId) Then
                            ' The flag is cleared once the entry has been rebuilt, so later
                            ' refreshes reuse it until a server update or
                            ' AddDocumentsToPaymentOrder flags it again.
                            m_DocumentsToUpdateDiscount.Remove(docId)
                        End If
                    End If

                    Dim discountObj As PaymentProposalBase.PaymentOrderLineDiscountData = Me.Discounts(docId)
                    ' When the value date equals the entry's last calculation date, the stored
                    ' result is returned without calling PaymentUtils.
                    Dim amountWithDis As PaymentUtils.AmountWithDiscount = discountObj.CalculateDiscount(calculationDate)
                    .SetValue(row, m_Prefix & "Document_AmountWithDiscount", amountWithDis.Amount)
                    .SetValue(row, m_Prefix & "Document_Discount", amountWithDis.Discount)
                    .SetValue(row, m_Prefix & "Document_SkontoDate", amountWithDis.DiscountDate)
                Next
            End With
        End Sub

        ''' <summary>
        ''' Opens a new item of type m_PaymentDraftGuid in a dialog. If the item was created or has
        ''' an ID, it is reopened for writing when the dialog closed it and is recorded in
        ''' m_PaymentDrafts. It is then added as a pending line marked as a draft (last argument
        ''' True), set to the released statuses, saved and previewed. The draft flag lets the line
        ''' pass CheckPaymentDocumentsAreUpToDate without the discount comparison.
        ''' </summary>
        Protected Sub CreatePaymentDraft() 'idee85
            Dim bi As BusinessItem = CreateItem(m_PaymentDraftGuid, False)
            bi.ShowDialog()
            If bi.IsJustCreated OrElse bi.ID <> 0 Then
                If bi.IsClosed Then
                    bi = OpenItem(bi.ID, BusinessItem.OpenStyle.OpenForWrite, Nothing)
                End If
                Me.m_PaymentDrafts.Add(bi.ID)
                Dim processingDate As Date = GetProcessingDate()

                Dim docId As Long = CLng(bi.Properties(m_Prefix & "Document_ID").Value)
                Dim docBOID As Long = CLng(bi.Properties(m_Prefix & "Document_BOID").Value)
                Dim docCurncyId As Long = CLng(bi.Properties(m_Prefix & "Document_Currency_ID").Value)
                Dim docBankAccId As Long = CLng(bi.Properties(m_Prefix & "Document_BankAccount_ID").Value)
                Dim docAccountId As Long = CLng(bi.Properties(m_Prefix & "Document_Account_ID").Value)
                Dim docNumber As String = CStr(bi.Properties(m_Prefix & "Document_Number").Value)
                Dim docCompanyId As Long = CLng(bi.Properties(m_Prefix & "Document_Company_ID").Value)
                ' When no cached entry exists, the draft gets a discount entry with zero percent,
                ' Date.MinValue as discount date and a zero currency value. Its discount is then
                ' calculated from those inputs at the processing date.
                If Not Discounts.ContainsKey(docId) Then
                    Dim docDateDue As Date = Date.MinValue
                    Dim docAmountTotal As [Decimal] = CDec(bi.Properties(m_Prefix & "Document_AmountTotal").Value)
                    Dim discountPercent As [Decimal] = Nothing
                    Dim currMod As [Decimal] = Nothing
                    Dim docDiscountData As PaymentOrderLineDiscountData = New PaymentOrderLineDiscountData(docId, docBOID, docAmountTotal, discountPercent, docDateDue, currMod)
                    Me.Discounts(docId) = docDiscountData
                End If

                Dim docDiscountAmounts As PaymentUtils.AmountWithDiscount = Me.Discounts(docId).CalculateDiscount(processingDate)
                Dim docAmount As [Decimal] = docDiscountAmounts.Amount
                Dim docDiscount As [Decimal] = docDiscountAmounts.Discount
                Dim docWithoutDis As [Decimal] = docDiscountAmounts.Amount
                ' GetRelatedDocumentsAmount is supplied by the derived class and is queried again
                ' each time a line is created.
                Me.RelatedDocumentAmounts(docId) = GetRelatedDocumentsAmount(docId)
                Dim docRelatedDocumentsAmounts As Decimal = Me.RelatedDocumentAmounts(docId)
                Dim docLineData As New PaymentOrderLineData(docId, docBOID, docAmount, docDiscount, docCurncyId, docBankAccId, docAccountId, docNumber, processingDate, docWithoutDis, docRelatedDocumentsAmounts, docCompanyId, True)
                Me.PaymentDocuments(docId) = docLineData
                bi.Properties(Me.m_Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = Me.m_EditStatusReleasedId
                bi.Properties(Me.m_Prefix & "Document_Status_Dimension_ID").ManagedValue = Me.m_DocumentStatusReleasedId
                bi.SaveAndClose()
                Me.PreviewDocuments()
            End If
            ' Closes the item on every path, including a cancelled dialog, unless SaveAndClose
            ' already closed it.
            If bi IsNot Nothing AndAlso Not bi.IsClosed Then
                bi.Close()
            End If
        End Sub 'CreatePaymentDraft

        ''' <summary>
        ''' Collects the distinct company IDs and bank-account BOIDs of the selected search rows,
        ''' using Hashtable keys as sets. Exactly one company is required, so an empty selection is
        ''' also refused. A selection containing the BOID looked up from the fixed GUID is refused
        ''' as well. The user then browses for a replacement restricted to that company, and it is
        ''' written into every selected document.
        ''' </summary>
        Protected Sub ChangeBankAccount()
            Try
                Dim tgSearchResult As TreeGrid = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid)
                Dim tblSearchResult As Table = tgSearchResult.InnerTable
                Dim companyIdHash As New Hashtable
                Dim bankAccountBoidHash As New Hashtable
                Dim companyId As Long
                For row As Integer = 0 To tblSearchResult.RowCount - 1
                    If tblSearchResult.Rows(row).Selected Then
                        companyId = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_Company_ID")))
                        companyIdHash(companyId) = Nothing
                        bankAccountBoidHash(CLng(tblSearchResult.GetValue(row, "BankAccount_BOID"))) = Nothing
                    End If
                Next
                If companyIdHash.Count <> 1 Then
                    MsgBox("NotPossibleWithDifferentCompanies", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Return
                End If

                ' This is the same GUID lookup that PreviewDocuments uses to set IsCashAccount.
                If bankAccountBoidHash.ContainsKey(Portal.GetItemIDbyGUID("ca137548-5879-4f58-993a-1c7f40233115")) Then
                    MsgBox("NotPossibleWithCashAccounts", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Return
                End If

                Dim paymentDetail As Long = Browse("6f367abe-ac09-408e-acea-351e15e5bb7c", 0, "", "BankAccount_Company_ID=" & companyId)
                ' A Long compared with Nothing is compared with zero, so a cancelled browse that
                ' returns 0 ends here.
                If paymentDetail = Nothing Then
                    Exit Sub
                End If

                Dim subBoi() As Long = Nothing
                Dim docIds() As Long = tgSearchResult.GetSelectedIDs(subBoi)

                Dim lockedDocs As Boolean = False
                Try
                    Using script As DBScript = Portal.CreateDBScript
                        script.AddBeginTransaction()
                        ' Each document is only queued into the script by SaveAndCloseToDBScript,
                        ' and the queued saves go to the database together when Execute runs.
                        script.AddCommitAllTransactionsOnExecute()
                        Dim items() As BusinessItem = Portal.OpenItems(docIds, subBoi, BusinessItem.OpenStyle.OpenForWrite, Nothing, Nothing)
                        ' lockedDocs becomes True only after OpenItems succeeds. The catch block
                        ' uses it to tell a failure to open the documents for writing
                        ' (DocumentsLocked) from a failure while saving or executing.
                        lockedDocs = True
                        For Each bi As BusinessItem In items
                            bi.Properties(String.Concat(m_Prefix, "Document_BankAccount_ID")).ManagedValue = paymentDetail
                            bi.SaveAndCloseToDBScript(script, False)
                        Next
                        script.Execute()
                        MsgBox("SuccessfulChangeBankAccount", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    End Using 'DBScript script
                Catch ex As Exception
                    If lockedDocs Then
                        MsgBox("ErrorOnChangeBankAccount", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Else
                        MsgBox("DocumentsLocked", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    End If
                End Try

            Catch ex As Exception
                ' Errors outside the inner block, such as reading a column, are logged before the
                ' generic message is shown.
                Portal.Trace.Log(ex, Me)
                MsgBox("ErrorOnChangeBankAccount", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            End Try
        End Sub

        ''' <summary>
        ''' Checks the pending set against the database first. Any problem is logged, the search
        ''' grid is reloaded and the exception is rethrown, so no order is built. The lines are then
        ''' reduced to ID, amount and payment date and given to PaymentOrderBuilder. The builder
        ''' also receives the folder prompt as a callback, so the user is asked only when the
        ''' builder needs a path.
        ''' </summary>
        Protected Sub TransferDocuments()
            Dim poBuilder As PaymentOrderBuilder = New PaymentOrderBuilder(Me.m_Prefix, Me)
            Dim poDocuments As Dictionary(Of Long, PaymentOrderLineData) = PaymentDocuments
            Dim poLineData As List(Of PaymentOrderDocumentData)
            Try
                Dim checkResult As PaymentDocumentsCheckResult = CheckPaymentDocumentsAreUpToDate(PaymentDocuments, Discounts)
                If checkResult.UpdatePaymentDocument Then
                    ' When the check reports changes, the pending set is replaced by the subset
                    ' that passed.
                    PaymentDocuments = checkResult.PaymentDocuments
                End If
                If checkResult.Exception IsNot Nothing Then
                    Throw checkResult.Exception
                End If
            Catch ex As Exception
                ts.Error1(ex, "Error during data validation in payment proposal wizard")
                DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).RefreshData()
                Throw
            End Try

            poLineData = New List(Of PaymentOrderDocumentData)
            For Each docData As PaymentOrderLineData In poDocuments.Values
                Dim docLine As New PaymentOrderDocumentData(docData.Id, docData.Amount, docData.PaymentDate)
                poLineData.Add(docLine)
            Next

            If poBuilder.CreatePaymentOrders(poLineData.ToArray(), AddressOf Me.GetFileSaveFolderPath) Then
                ' Drafts that were paid are taken off m_PaymentDrafts so that OnClose does not
                ' delete them. The pending set is then emptied.
                For Each val As Long In poDocuments.Keys
                    If m_PaymentDrafts.Contains(val) Then
                        m_PaymentDrafts.Remove(val)
                    End If
                Next
                PaymentDocuments = New Dictionary(Of Long, PaymentOrderLineData)
                MsgBox("PaymentOrdersCreatedSuccessfully", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Else
                MsgBox("PaymentOrdersNotCreated", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
            End If
            ' Reloading fires AfterRefreshingData and so PreviewDocuments, which rebuilds the
            ' overview from the current pending set.
            DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).RefreshData()
        End Sub

        ''' <summary>
        ''' Returns processing date
        ''' </summary>
        Protected Function GetProcessingDate() As Date
            Try
                Dim processingDate As Date = CDate(Properties("Runtime_DateValue").Value)

                Dim lDateDiff As Long = DateDiff(DateInterval.Day, Date.Today, processingDate)
                If lDateDiff > 60 OrElse lDateDiff < -10 Then
                    Return Date.Today
                End If
                Return processingDate
            Catch ex As Exception
                Return Date.Today
            End Try
        End Function

        Private Function GetFileSaveFolderPath() As String
            Return GetFileSaveFolderPath(Me.UserSettings, Portal.Application.Interactive)
        End Function

        ''' <summary>
        ''' The folder stored under the DTAPath user setting is preselected in the folder dialog, or
        ''' used directly when the client is not interactive. A non-empty result is written back to
        ''' the setting. An empty result returns an empty string and is logged only for
        ''' non-interactive clients. The method is Shared so that callers without a form can pass
        ''' their own settings.
        ''' </summary>
        Public Shared Function GetFileSaveFolderPath(userSettings As IUserSetting, interactive As Boolean) As String
            Dim dtaPath As String = ""
            If userSettings.KeyExists("DTAPath") Then
                dtaPath = userSettings.GetString("DTAPath")
            End If
            Dim dtaPath2 As String = ""
            If interactive Then
                dtaPath2 = Tools.FileDialog.ChooseFolder(dtaPath, "Choose Folder", Environment.SpecialFolder.Desktop, True)
            Else
                dtaPath2 = dtaPath
            End If
            If dtaPath2 = "" Then
                If Not interactive Then
                    Portal.CurrentInstance.Trace.Log("Payment order requires path but it is not provided, while client is not interactive", Nothing)
                End If
                Return ""
            Else
                userSettings.SetValue("DTAPath", dtaPath2)
                userSettings.Write()
                Return dtaPath2
            End If
        End Function

        ''' <summary>
        ''' Works in two passes over the selected search rows. The first pass checks every date and
        ''' flags each document for discount recalculation, and CalculateDiscount then rebuilds
        ''' those entries. The second pass computes each line at the processing date and stores it,
        ''' replacing any existing line with the same ID.
        ''' </summary>
        Protected Sub AddDocumentsToPaymentOrder()
            Dim tblSearchResult As Table = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).InnerTable
            Dim processingDate As Date = GetProcessingDate()

            For row As Integer = 0 To tblSearchResult.RowCount - 1
                If tblSearchResult.Rows.Selected(row) Then
                    Dim docDate As Date = CDate(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_Date")))
                    ' Example: with a value date of 8 March, a document dated 10 March throws
                    ' here. The check runs before the adding loop, so none of the selection is
                    ' added.
                    If processingDate < docDate Then
                        'it is not allowed to create document with transaction date which is earlier than document date
                        Throw New LocalizableException("PaymentProposalValueDateError", "Transaction date should be no less than document date")
                    End If
                    Dim docId As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_ID")))
                    If Not m_DocumentsToUpdateDiscount.Contains(docId) Then
                        m_DocumentsToUpdateDiscount.Add(docId)
                    End If
                End If
            Next
            CalculateDiscount(tblSearchResult, False)

            For row As Integer = 0 To tblSearchResult.RowCount - 1
                If tblSearchResult.Rows.Selected(row) Then
                    Dim docId As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_ID")))
                    Dim docBOID As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_BOID")))
                    Dim docCurncyId As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_Currency_ID")))
                    Dim docBankAccId As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_BankAccount_ID")))
                    Dim docAccountId As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_Account_ID")))
                    Dim docNumber As String = CStr(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_Number")))
                    Dim docCompanyId As Long = CLng(tblSearchResult.GetValue(row, String.Concat(m_Prefix, "Document_Company_ID")))

                    ' The entry exists because the CalculateDiscount call just above rebuilt every
                    ' flagged row.
                    Dim docDiscountAmounts As PaymentUtils.AmountWithDiscount = Me.Discounts(docId).CalculateDiscount(processingDate)
                    Dim docAmount As [Decimal] = docDiscountAmounts.Amount
                    Dim docDiscount As [Decimal] = docDiscountAmounts.Discount
                    Dim docWithoutDis As [Decimal] = docDiscountAmounts.Amount

                    Me.RelatedDocumentAmounts(docId) = GetRelatedDocumentsAmount(docId)
                    Dim docRelatedDocumentsAmounts As Decimal = Me.RelatedDocumentAmounts(docId)

                    Dim docLineData As PaymentOrderLineData = _
                        New PaymentOrderLineData(docId, _
                                                 docBOID, _
                                                 docAmount, _
                                                 docDiscount, _
                                                 docCurncyId, _
                                                 docBankAccId, _
                                                 docAccountId, _
                                                 docNumber, _
                                                 processingDate, _
                                                 docWithoutDis, _
                                                docRelatedDocumentsAmounts, _
                                                 docCompanyId, _
                                                 False)
                    Me.PaymentDocuments(docId) = docLineData
                End If
            Next
            Me.PreviewDocuments()
        End Sub 'AddDocumentsToPaymentOrder

        ''' <summary>
        ''' The derived class returns the related-documents amount for one document. It is stored
        ''' per ID, offered as the SetAmountRelated target, and shown negated in the overview.
        ''' </summary>
        Protected MustOverride Function GetRelatedDocumentsAmount(ByVal documentId As Long) As [Decimal]

        ''' <summary>
        ''' Drops the selected overview rows from the pending set. A removed draft is also deleted
        ''' from the database at once. PreviewDocuments then widens the search restriction, so the
        ''' removed documents reappear in the search grid.
        ''' </summary>
        Protected Sub RemoveDocumentsFromPaymentOrder()
            Dim vntOnAmountOverview As TreeGrid = DirectCast(Host.Control("TGAmountOverview"), TreeGrid)
            Dim tbl As Table = vntOnAmountOverview.InnerTable
            For row As Integer = 0 To tbl.RowCount - 1
                If tbl.Rows.Selected(row) Then
                    Dim docId As Long = CLng(tbl.GetValue(row, String.Concat(m_Prefix, "Document_ID")))
                    PaymentDocuments.Remove(docId)
                    If m_PaymentDrafts.Contains(docId) Then
                        m_PaymentDrafts.Remove(docId)
                        Portal.CurrentInstance.DeleteItem(docId, Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(Me.m_PaymentDraftGuid), Nothing, Nothing)
                    End If
                End If
            Next
            Me.PreviewDocuments()
        End Sub 'RemoveDocumentsFromPaymentOrder

        ''' <summary>
        ''' Rebuilds Totals from scratch in dictionary order. Rows.Add preallocates one row per
        ''' pending line, and the rows are filled by index. The currency, document and account ID
        ''' columns are typed as strings. The overview is always refreshed, while the search grid
        ''' reloads only when its restriction changes.
        ''' </summary>
        Protected Sub PreviewDocuments()
            Me.Totals = New Table()
            Me.Totals.Columns.Add(String.Concat(m_Prefix, "Document_Currency_ID"), DataTypeEnum.tString)
            Me.Totals.Columns.Add(String.Concat(m_Prefix, "Document_ID"), DataTypeEnum.tString)
            Me.Totals.Columns.Add(String.Concat(m_Prefix, "Document_Account_ID"), DataTypeEnum.tString)
            Me.Totals.Columns.Add(String.Concat(m_Prefix, "Document_Number"))
            Me.Totals.Columns.Add("BankAccount")
            Me.Totals.Columns.Add("AmountTotal", DataTypeEnum.tDouble)
            Me.Totals.Columns.Add("IsCashAccount", DataTypeEnum.tBoolean)
            Me.Totals.Columns.Add("PaymentDate", DataTypeEnum.tDate)
            Me.Totals.Columns.Add("OriginalInvoiceAmount", DataTypeEnum.tDouble)
            Me.Totals.Columns.Add("RelatedDocumentsAmount", DataTypeEnum.tDouble)

            Dim cashAccountId As Long = Portal.GetItemIDbyGUID("ca137548-5879-4f58-993a-1c7f40233115")

            Dim searchedDocumentIDs As New List(Of Long)

            Me.Totals.Rows.Add(Me.PaymentDocuments.Count)
            Dim intIndex As Integer = 0
            For Each docData As KeyValuePair(Of Long, PaymentOrderLineData) In Me.PaymentDocuments
                searchedDocumentIDs.Add(docData.Value.Id)

                Totals.SetValue(intIndex, String.Concat(m_Prefix, "Document_Currency_ID"), docData.Value.CurrencyId)
                Totals.SetValue(intIndex, String.Concat(m_Prefix, "Document_ID"), docData.Value.Id)
                Totals.SetValue(intIndex, String.Concat(m_Prefix, "Document_Account_ID"), docData.Value.AccountId)
                Totals.SetValue(intIndex, String.Concat(m_Prefix, "Document_Number"), docData.Value.Number)
                ' A line is flagged as a cash account when the BOID of its bank account equals the
                ' BOID looked up from the fixed GUID.
                If Portal.GetItemBOID(docData.Value.BankAccountId) = cashAccountId Then
                    Totals.SetValue(intIndex, "IsCashAccount", True)
                Else
                    Totals.SetValue(intIndex, "IsCashAccount", False)
                End If
                ' A bank-account ID of zero is shown with the CashPayment caption instead of an
                ' item text.
                If docData.Value.BankAccountId = 0 Then
                    Totals.SetValue(intIndex, "BankAccount", GetCaptionByKey("CashPayment"))
                Else
                    Totals.SetValue(intIndex, "BankAccount", Portal.Cache.GetItemText(docData.Value.BankAccountId, "Medium"))
                End If
                Totals.SetValue(intIndex, "AmountTotal", docData.Value.Amount)
                Totals.SetValue(intIndex, "PaymentDate", docData.Value.PaymentDate)
                Totals.SetValue(intIndex, "OriginalInvoiceAmount", docData.Value.OriginalInvoiceAmount)
                ' The related amount is displayed with its sign inverted; the stored value is left
                ' unchanged.
                Totals.SetValue(intIndex, "RelatedDocumentsAmount", -docData.Value.RelatedDocumentsAmount)
                intIndex += 1
            Next

            Dim tgSearchResult As TreeGrid = DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid)
            ' Example: pending IDs 12 and 40 give the restriction NOT <prefix>Document_ID IN (12,
            ' 40). An empty set gives 1=1, which leaves the search grid unrestricted.
            Dim q As String = If(searchedDocumentIDs.Count > 0,
                                 "NOT " & Me.m_Prefix & "Document_ID IN (" & String.Join(", ", searchedDocumentIDs) & ")",
                                        "1=1")
            ' Comparing the text before reloading stops the cycle of AfterRefreshingData calling
            ' PreviewDocuments, which reloads the grid, which fires AfterRefreshingData again.
            If Not q.Equals(tgSearchResult.SQLRestriction) Then
                tgSearchResult.SQLRestriction = q
                tgSearchResult.RefreshData()
            End If
            DirectCast(Host.Control("TGAmountOverview"), TreeGrid).RefreshData()
        End Sub 'PreviewDocuments

        ''' <summary>
        ''' Removes the handler that OnCreate attached by hand to the date picker.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            RemoveHandler Menus("DateValueSelection").OnClick, AddressOf OnMenuItemClickInternal
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' When a document with a cached discount changes elsewhere, its discount is flagged for
        ''' recalculation and its pending line is dropped, so it must be added again with fresh
        ''' data. Drafts listed in m_PaymentDrafts are skipped.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
            MyBase.OnServerEventItemUpdated(ItemID, boi)
            If Discounts.ContainsKey(ItemID) AndAlso Not m_PaymentDrafts.Contains(ItemID) Then
                m_DocumentsToUpdateDiscount.Add(ItemID)
                If PaymentDocuments.ContainsKey(ItemID) Then
                    PaymentDocuments.Remove(ItemID)
                    PreviewDocuments()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reloads the pending documents from the database, restricted to released edit status.
        ''' Inner joins drop any document lacking a bank account, payment detail or currency, while
        ''' the payment condition is optional. A line is kept if it is a draft, or if its rebuilt
        ''' discount data is Equal and CheckCoreData accepts it. Otherwise its number is listed in
        ''' the returned exception together with the kept subset.
        ''' </summary>
        Public Function CheckPaymentDocumentsAreUpToDate(PaymentDocuments As Dictionary(Of Long, PaymentOrderLineData), Discounts As Dictionary(Of Long, PaymentOrderLineDiscountData)) As PaymentDocumentsCheckResult
            Try
                If PaymentDocuments.Count = 0 Then
                    ' An empty pending set is reported as an error result, not thrown.
                    Return New PaymentDocumentsCheckResult(New LocalizableException("NoneInvoicesSelected", "No invoice was selected for payment"))
                End If
                Dim invoicesRelatedQuery As String = "SELECT " & _
                    m_Prefix & "Document_Company_ID, " & _
                    m_Prefix & "Document_ID, " & _
                    m_Prefix & "Document_BOID, " & _
                    m_Prefix & "Document_Date, " & _
                    m_Prefix & "Document_AmountTotal, " & _
                    m_Prefix & "Document_Currency_ID, " & _
                    m_Prefix & "Document_BankAccount_ID, " & _
                    m_Prefix & "Document_Account_ID, " & _
                    "BankAccount_PaymentFile_Type_Dimension_ID, " & _
                    "BankAccount_Ebics_ExternalConnector_ID, " & _
                    "PaymentCondition_DiscountDays, " & _
                    "PaymentCondition_DiscountPercent, " & _
                    "Currency_" & m_Prefix & "Mod" & " " & _
                    "FROM terp" & m_Prefix & "Documents " & _
                     "INNER JOIN terpBankAccounts ON " & m_Prefix & "Document_BankAccount_ID=BankAccount_ID " & _
                     "INNER JOIN terpAccountsPaymentDetails ON " & m_Prefix & "Document_AccountPaymentDetail_ID=AccountPaymentDetail_ID " & _
                     "INNER JOIN terpCurrencies ON " & m_Prefix & "Document_Currency_ID=Currency_ID " & _
                     "LEFT JOIN terpPaymentConditions ON " & m_Prefix & "Document_PaymentCondition_ID=PaymentCondition_ID " & _
                    "WHERE " & m_Prefix & "Document_ID IN (" & OblaTec.BW2Browser.TextConverter.Join(PaymentDocuments.Keys.ToArray(), ",") & ")" & _
                    " AND " & m_Prefix & "Document_Edit_Status_Dimension_ID=" & DocumentEditStatus.ID.Released & _
                    " ORDER BY " & m_Prefix & "Document_BankAccount_ID, " & m_Prefix & "Document_Currency_ID"

                Dim droppedDocsTbl As Table = Portal.GetTable(invoicesRelatedQuery)

                Dim originalPaymentDocuments As New Dictionary(Of Long, PaymentOrderLineData)
                Dim originalPaymentDiscounts As New Dictionary(Of Long, PaymentOrderLineDiscountData)
                Dim unknownPaymentDocuments As New List(Of Long)
                Dim checkedPaymentDocuments As New Dictionary(Of Long, PaymentOrderLineData)

                ' Validate data
                For row As Integer = 0 To droppedDocsTbl.RowCount - 1
                    Dim docId As Long = CLng(droppedDocsTbl.GetValue(row, m_Prefix & "Document_ID"))
                    Dim discountDays As Integer = CInt(droppedDocsTbl.GetValue(row, "PaymentCondition_DiscountDays"))
                    Dim docDate As Date = CDate(droppedDocsTbl.GetValue(row, m_Prefix & "Document_Date"))
                    ' The discount date is built the same way as in CalculateDiscount, so Equals
                    ' compares like with like.
                    Dim discountDate As Date = Date.MinValue
                    If discountDays > 0 Then
                        discountDate = docDate.AddDays(discountDays)
                    End If

                    Dim docBOID As Long = CLng(droppedDocsTbl.GetValue(row, Me.m_Prefix & "Document_BOID"))
                    Dim docAmountTotal As [Decimal] = CDec(droppedDocsTbl.GetValue(row, Me.m_Prefix & "Document_AmountTotal"))
                    Dim discountPercent As [Decimal] = CDec(droppedDocsTbl.GetValue(row, "PaymentCondition_DiscountPercent"))
                    Dim currMod As [Decimal] = CDec(droppedDocsTbl.GetValue(row, "Currency_" & Me.m_Prefix & "Mod"))
                    Dim docDiscountData As PaymentOrderLineDiscountData = New PaymentOrderLineDiscountData(docId, docBOID, docAmountTotal, discountPercent, discountDate, currMod)
                    originalPaymentDiscounts.Add(docId, docDiscountData)

                    Dim docCurncyId As Long = CLng(droppedDocsTbl.GetValue(row, m_Prefix & "Document_Currency_ID"))
                    Dim docBankAccId As Long = CLng(droppedDocsTbl.GetValue(row, m_Prefix & "Document_BankAccount_ID"))
                    Dim docAccountId As Long = CLng(droppedDocsTbl.GetValue(row, m_Prefix & "Document_Account_ID"))
                    ' Only the ID, currency, bank account and account come from the database row;
                    ' the other arguments stay at defaults.
                    Dim docLineData As PaymentOrderLineData = New PaymentOrderLineData(docId, _
                                                                     0, _
                                                                     Nothing, _
                                                                     Nothing, _
                                                                     docCurncyId, _
                                                                     docBankAccId, _
                                                                     docAccountId, _
                                                                     "", _
                                                                     Nothing, _
                                                                     Nothing, _
                                                                     Nothing, _
                                                                     Nothing, _
                                                                     False)
                    originalPaymentDocuments.Add(docId, docLineData)
                Next

                For i As Integer = 0 To PaymentDocuments.Count - 1
                    Dim id As Long = PaymentDocuments.Keys(i)
                    If originalPaymentDocuments.ContainsKey(id) Then
                        ' Discounts(id) is read without a check, so every pending ID must have a
                        ' discount entry. Each path in this class that adds a pending line creates
                        ' that entry first.
                        If PaymentDocuments(id).IsPaymentDraft OrElse (originalPaymentDiscounts(id).Equals(Discounts(id)) AndAlso originalPaymentDocuments(id).CheckCoreData(PaymentDocuments(id))) Then
                            checkedPaymentDocuments.Add(id, PaymentDocuments(id))
                        Else
                            unknownPaymentDocuments.Add(id)
                        End If
                    Else
                        unknownPaymentDocuments.Add(id)
                    End If
                Next
                If PaymentDocuments.Count <> checkedPaymentDocuments.Count Then
                    Dim array As StringBuilder = New StringBuilder()

                    For Each id As Long In unknownPaymentDocuments
                        array.Append(PaymentDocuments(id).Number).Append(", ")
                    Next

                    ' Trims the trailing separator. Numbers A1 and B2 become "A1, B2".
                    If array.Length > 2 Then array.Remove(array.Length - 2, 2)

                    Dim ex As New LocalizableException("PaymentProposalWrongDocumentsSelected", "Some of the selected documents can not be included into the payment order. They have been modified after the wizard was started: [{documents}]")

                    ex.LocalizableMessage.SetString("documents", array.ToString)

                    Return New PaymentDocumentsCheckResult(ex, checkedPaymentDocuments)
                End If

                Return New PaymentDocumentsCheckResult()
            Catch ex As LocalizableException
                Portal.Trace.Log(ex, Me)
                If TypeOf ex Is LocalizableException Then
                    Return New PaymentDocumentsCheckResult(ex)
                End If
            End Try
        End Function


        ''' <summary>
        ''' Holds the discount inputs of one document (amount, percent, discount date and currency
        ''' value) plus a memo of the last calculation.
        ''' </summary>
        Public Class PaymentOrderLineDiscountData
            Public Id As Long
            Public Boid As Long
            Public DiscountCalculationDate As Date
            Public DiscountPercent As [Decimal]
            Public AmountWithoutDiscount As [Decimal]
            Public AmountWithDiscount As [Decimal]
            Public DiscountAmount As [Decimal]
            Public DiscountDate As Date
            Public DiscountDateDemonstrated As Date
            Public CurrMod As [Decimal]

            Public Sub New(ByVal Id As Long, ByVal Boid As Long, ByVal AmountWithoutDiscount As [Decimal], ByVal DiscountPercent As [Decimal], ByVal DiscountDate As Date, ByVal CurrMod As [Decimal])
                Me.Id = Id
                Me.Boid = Boid
                Me.AmountWithoutDiscount = AmountWithoutDiscount
                Me.DiscountPercent = DiscountPercent
                Me.DiscountDate = DiscountDate
                Me.CurrMod = CurrMod
            End Sub

            ''' <summary>
            ''' Compares only the inputs, not the memoized results, so entries calculated for
            ''' different dates still compare equal. This is an overload taking this type, so code
            ''' that calls Object.Equals does not use it.
            ''' </summary>
            Public Function Equals(ByVal a As PaymentOrderLineDiscountData) As Boolean
                Return Me.Id = a.Id AndAlso Me.Boid = a.Boid AndAlso Me.AmountWithoutDiscount = a.AmountWithoutDiscount AndAlso Me.DiscountPercent = a.DiscountPercent AndAlso Me.DiscountDate = a.DiscountDate AndAlso Me.CurrMod = a.CurrMod
            End Function

            ''' <summary>
            ''' Memoizes on the calculation date. DiscountCalculationDate starts at its default
            ''' value, so the first call computes. Example: a call for 14 March computes and stores
            ''' the result, a second call for 14 March returns the stored values, and a call for 15
            ''' March recomputes and replaces them.
            ''' </summary>
            Public Function CalculateDiscount(ByVal CalculationDate As Date) As PaymentUtils.AmountWithDiscount
                If CalculationDate = DiscountCalculationDate Then
                    Dim amountWithDis As New PaymentUtils.AmountWithDiscount
                    amountWithDis.Amount = Me.AmountWithDiscount
                    amountWithDis.Discount = Me.DiscountAmount
                    amountWithDis.DiscountDate = Me.DiscountDateDemonstrated
                    Return amountWithDis
                End If

                Dim amountWithDis2 As PaymentUtils.AmountWithDiscount = PaymentUtils.GetAmountWithDiscount(Me.Boid, Me.DiscountDate, Me.AmountWithoutDiscount, Me.DiscountPercent, Me.CurrMod, CalculationDate)

                Me.AmountWithDiscount = amountWithDis2.Amount
                Me.DiscountAmount = amountWithDis2.Discount
                Me.DiscountDateDemonstrated = amountWithDis2.DiscountDate
                Me.DiscountCalculationDate = CalculationDate

                Return amountWithDis2
            End Function

        End Class 'PaymentOrderLineDiscountData

    End Class 'PaymentProposalBase

End Namespace 'OblaTec.BusinessSuite.SalesPurchaseBase
