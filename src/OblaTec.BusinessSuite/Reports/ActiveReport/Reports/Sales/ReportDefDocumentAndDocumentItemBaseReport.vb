' Builds the data behind several sales document reports. The base data class adds runtime master
' columns that hold newline-joined tax lines and currency captions. When detail rows exist, it
' also derives per-item totals, WBS codes and hierarchical subtotals for group rows.
' AddRuntimeColumns must run after data is loaded, because it reads TableMaster and TableDetail,
' and FillTaxesRuntimeProperties writes only to master row 0. AdjustSubTotals appends subtotal
' copies with in-between sort keys, and the final sort on BW2WBSCode_SortKey moves them into
' place. The subclasses forward the engine or set a company text code, and the Abo data class also
' replaces period placeholders.
Imports System.Globalization
Imports System.Text.RegularExpressions

Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports
Imports OblaTec.BusinessSuite.Sales.Documents
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Sales

    ''' <summary>
    ''' Base class for invoice and deliverynote reports.
    ''' </summary>
    Public Class DataDocumentAndDocumentItemBaseReport
        Inherits DataDocumentBaseReport

        ''' <summary>
        ''' Set once any detail row has a non-zero discount percent and never reset, so it stays
        ''' True for the rest of the instance's life.
        ''' </summary>
        Private m_HasDiscount As Boolean = False

        ''' <summary>
        ''' Registers the runtime master fields for binding; the matching columns are created later
        ''' in AddRuntimeColumns, once the tables exist.
        ''' </summary>
        Protected Overrides Sub OnAfterAddDataFields()
            MyBase.OnAfterAddDataFields()
            AddDataField(DataBinder.SQLType.Master, "RuntimeAmountTotalsIncl")
            AddDataField(DataBinder.SQLType.Master, "RuntimeAmountTotalsExcl")
            AddDataField(DataBinder.SQLType.Master, "RuntimeAmountTotalDisplay")
            AddDataField(DataBinder.SQLType.Master, "RuntimeAmountCaption")
            AddDataField(DataBinder.SQLType.Master, "RuntimeTotalAmountCap")
            AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesCodes")
            AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesPercents")
            AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesAmounts")
            AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesCaptions")
        End Sub

        ''' <summary>
        ''' Runs AddRuntimeColumns once the data is loaded, because every runtime value is computed
        ''' from the fetched master and detail rows.
        ''' </summary>
        Protected Overrides Sub OnAfterGetData()


            'RuntimeTotalAmountCap   Summenzeile text ("Invoice Total")
            'RuntimeTaxesCodes   Codes
            'RuntimeTaxesPercents  Prozentzahlen
            'RuntimeTaxesAmounts   konkrete MWST Zahlen
            AddRuntimeColumns()

        End Sub


        ''' <summary>
        ''' Master columns are added only when absent, and they must exist before
        ''' FillTaxesRuntimeProperties writes into them.
        ''' </summary>
        Protected Overrides Sub AddRuntimeColumns()
            MyBase.AddRuntimeColumns()

            If Not TableMaster.Columns.Exists("RuntimeAmountTotalsIncl") Then
                TableMaster.Columns.Add("RuntimeAmountTotalsIncl", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeAmountTotalsExcl") Then
                TableMaster.Columns.Add("RuntimeAmountTotalsExcl", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeAmountTotalDisplay") Then
                TableMaster.Columns.Add("RuntimeAmountTotalDisplay", DataTypeEnum.tDecimal)
            End If
            If Not TableMaster.Columns.Exists("RuntimeAmountCaption") Then
                TableMaster.Columns.Add("RuntimeAmountCaption", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeTotalAmountCap") Then
                TableMaster.Columns.Add("RuntimeTotalAmountCap", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeTaxesCodes") Then
                TableMaster.Columns.Add("RuntimeTaxesCodes", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeTaxesPercents") Then
                TableMaster.Columns.Add("RuntimeTaxesPercents", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeTaxesAmounts") Then
                TableMaster.Columns.Add("RuntimeTaxesAmounts", DataTypeEnum.tString)
            End If
            If Not TableMaster.Columns.Exists("RuntimeTaxesCaptions") Then
                TableMaster.Columns.Add("RuntimeTaxesCaptions", DataTypeEnum.tString)
            End If

            ' Zero-rate tax codes are left out of the text lines here, but their display amounts
            ' still count toward RuntimeAmountTotalDisplay.
            FillTaxesRuntimeProperties(False)


            If Not TableDetail Is Nothing Then
                ' Prepares the parent/child ordering from the ID and parent ID columns before the
                ' hierarchy tools below read the table.
                TableUtilities.UpdateLevelOrder(TableDetail, "SalesDocumentItem_ID", "SalesDocumentItem_Parent_SalesDocumentItem_ID")

                ' Add WBS Code column
                TableDetail.Columns.Add("BW2WBSCode", DataTypeEnum.tString)
                ' Add WBS Sort key column
                TableDetail.Columns.Add("BW2WBSCode_SortKey", DataTypeEnum.tDecimal)

                ' Derived only when the query did not supply it, e.g. Amount 100 plus AmountTax
                ' 8.10 gives 108.10.
                If Not TableDetail.Columns.Exists("SalesDocumentItem_AmountTotal") Then
                    TableDetail.Columns.Add("SalesDocumentItem_AmountTotal", DataTypeEnum.tDecimal)
                    For lRowIndex = 0 To TableDetail.RowCount - 1
                        TableDetail.SetValue(lRowIndex, "SalesDocumentItem_AmountTotal", CType(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_Amount"), Decimal) + CType(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_AmountTax"), Decimal))
                    Next
                End If

                ' Rows excluded from the sum get 0, so summing this column over all rows yields
                ' only the included display amounts.
                If Not TableDetail.Columns.Exists("SalesDocumentItem_IncludeInSum_AmountDisplay") Then
                    TableDetail.Columns.Add("SalesDocumentItem_IncludeInSum_AmountDisplay", DataTypeEnum.tDecimal)
                    For lRowIndex = 0 To TableDetail.RowCount - 1
                        If CBool(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_IncludeInSum")) Then
                            TableDetail.SetValue(lRowIndex, "SalesDocumentItem_IncludeInSum_AmountDisplay", CDec(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_AmountDisplay")))
                        Else
                            TableDetail.SetValue(lRowIndex, "SalesDocumentItem_IncludeInSum_AmountDisplay", 0)
                        End If
                    Next
                End If

                ' Update wbs codes
                Dim htt As New HierarchicalTableTool(ReportEngine.Portal, TableDetail, "SalesDocumentItem_ID", "SalesDocumentItem_Parent_SalesDocumentItem_ID", "SalesDocumentItem_NodeOrder")
                htt.BOIDColumn = "SalesDocumentItem_BOID"
                ' Fills BW2WBSCode for the detail rows, which the subtotal loop below splits into
                ' dotted segments.
                BusinessSuite.SalesPurchaseBase.Documents.DocumentBase.UpdateWBSCode(ReportEngine.Portal, htt, 0, "", TableDetail, "Sales")

                ' Update wbs sort key
                For lRowIndex = 0 To TableDetail.RowCount - 1
                    ' Freezes the current row order as integer keys, so inserted subtotal rows can
                    ' later get fractional keys between existing rows.
                    TableDetail.SetValue(lRowIndex, "BW2WBSCode_SortKey", lRowIndex) ' Set sort key column to node order column
                Next

                ' Add subtotal info
                Dim SubTotalRowIndices As New List(Of String)
                ' Each of these four amount columns gets a companion "<name>Sum" column, which
                ' holds a value only on subtotal rows.
                Dim lProperties() As String = {"SalesDocumentItem_AmountDisplay", "SalesDocumentItem_AmountTax", "SalesDocumentItem_Amount", "SalesDocumentItem_AmountTotal"}
                For Each lProperty In lProperties
                    TableDetail.Columns.Add(lProperty & "Sum", DataTypeEnum.tDecimal)

                    ' Maps every WBS code prefix to the running total of all rows under it; a
                    ' missing key reads as Nothing, which CDec turns into 0.
                    Dim SummaryTotals As New Hashtable
                    For lRowIndex = 0 To TableDetail.RowCount - 1
                        Dim WBSCode As String = CStr(TableDetail.GetValue(lRowIndex, "BW2WBSCode"))
                        If WBSCode <> "" Then
                            Dim CurrentTotal As Decimal = 0
                            ' Rows not inheriting IncludeInSum add 0, but they still create their
                            ' prefix keys.
                            If CBool(TableDetail.GetValue(lRowIndex, "InheritedIncludeInSum")) Then
                                CurrentTotal = CDec(TableDetail.GetValue(lRowIndex, lProperty))
                            End If
                            ' Segments are rewritten into cumulative prefixes, e.g. "1.2.3"
                            ' becomes "1", "1.2", "1.2.3", and the amount is added to each. A
                            ' group row's total therefore includes its own amount and all rows
                            ' below it.
                            Dim WBSCodeSegments() As String = Split(WBSCode, ".")
                            For SegmentIndex = 1 To WBSCodeSegments.GetUpperBound(0)
                                WBSCodeSegments(SegmentIndex) = WBSCodeSegments(SegmentIndex - 1) & "." & WBSCodeSegments(SegmentIndex)
                                SummaryTotals(WBSCodeSegments(SegmentIndex)) = CDec(SummaryTotals(WBSCodeSegments(SegmentIndex))) + CurrentTotal
                            Next
                            SummaryTotals(WBSCodeSegments(0)) = CDec(SummaryTotals(WBSCodeSegments(0))) + CurrentTotal
                        End If
                    Next
                    For lRowIndex = 0 To TableDetail.RowCount - 1
                        Dim lItemBOID As Int64 = CType(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_BOID"), Int64)
                        Dim WBSCode As String = CStr(TableDetail.GetValue(lRowIndex, "BW2WBSCode"))
                        ' The discount check sits inside the per-property loop, so rows are
                        ' checked repeatedly, but once True the flag is no longer reevaluated.
                        If Not m_HasDiscount Then
                            m_HasDiscount = TableDetail.Columns.Exists("SalesDocumentItem_DiscountPercent") AndAlso CDec(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_DiscountPercent")) <> 0
                        End If
                        ' Only rows whose item BOID equals the ID the portal resolves for this
                        ' GUID are treated as subtotal rows. They receive the prefix total for
                        ' their own WBS code and are listed once each.
                        If lItemBOID = ReportEngine.Portal.GetItemIDbyGUID("cca7a878-b47d-4e41-a2e5-b859a1147deb") Then
                            TableDetail.SetValue(lRowIndex, lProperty & "Sum", CDec(SummaryTotals(WBSCode)))
                            If Not SubTotalRowIndices.Contains(WBSCode) Then
                                SubTotalRowIndices.Add(WBSCode)
                            End If
                        End If
                    Next
                Next

                ' The list holds WBS codes, not row indices; AdjustSubTotals looks each one up
                ' again in the table.
                AdjustSubTotals(SubTotalRowIndices, lProperties)

                ' Sorting by the sort key places the appended subtotal rows at their fractional
                ' positions among the original rows.
                TableDetail.SortIndexes.Clear()
                TableDetail.SortIndexes.Add("BW2WBSCode_SortKey", False)
                TableDetail.SortIndexes.Sort()

            End If
        End Sub

        ''' <summary>
        ''' Fills the tax runtime master fields.
        ''' </summary>
        ''' <param name="ShowZeroRates">True, if Taxcodes with 0% should be shown.</param>
        Protected Sub FillTaxesRuntimeProperties(ByVal ShowZeroRates As Boolean)
            ' These strings start as Nothing; each gets one line per shown tax code, joined by
            ' newlines. If the query returns no rows, the codes, percents and totals stay Nothing
            ' while captions and amounts become empty.
            Dim lRuntimeTaxesCodes, lRuntimeTaxesPercents, lRuntimeAmountTotalsIncl, lRuntimeAmountTotalsExcl, lTaxesAmounts, lRuntimeTaxesAmounts, lRuntimeTaxesCaptions As String
            Dim lRuntimeAmountTotalDisplay As Decimal = 0
            Dim lCaptionTable As Table = Nothing
            If TableMaster.RowCount > 0 Then
                Dim lLanguageSuffix As String = Trim(CType(TableMaster.GetValue(0, "Dimension_Name"), String))
                ' Strips every character except letters, digits and underscore, because the suffix
                ' is appended to the caption column name in the SQL text.
                lLanguageSuffix = Regex.Replace(lLanguageSuffix, "[^A-Za-z0-9_]", "")
                ' The query groups the current document's included items by tax code, drops groups
                ' whose display sum is zero and orders them by code. Each row carries that code's
                ' summed amounts, rate, caption and inclusive flag.
                Dim lSQLString As String = "SELECT MAX(Taxcode_Code) AS Taxcode_Code, MAX(Taxcode_Percent) AS TaxPercent, "
                lSQLString &= "SUM(SalesDocumentItem_Amount) AS Amount, SUM(SalesDocumentItem_AmountDisplay) AS AmountDisplay, "
                lSQLString &= "SUM(SalesDocumentItem_AmountBC) AS AmountBC, SUM(SalesDocumentItem_AmountTax) AS AmountTax, "
                lSQLString &= "SUM(SalesDocumentItem_AmountTaxBC) AS AmountTaxBC, MAX(Caption_Caption" & lLanguageSuffix & ") AS TaxCaption, "
                lSQLString &= "MAX(CONVERT(int,Taxcode_IsInclusive)) AS TaxIsInclusive FROM terpSalesDocumentsItems "
                lSQLString &= "LEFT JOIN terpTaxcodes ON SalesDocumentItem_Taxcode_ID=Taxcode_ID "
                lSQLString &= "LEFT JOIN terpCaptions ON SalesDocumentItem_Taxcode_ID=Caption_ID "
                lSQLString &= "WHERE SalesDocumentItem_Taxcode_ID IS NOT NULL AND "
                lSQLString &= "SalesDocumentItem_SalesDocument_ID=" & CType(TableMaster.GetValue(0, "SalesDocument_ID"), Int64)
                lSQLString &= " AND SalesDocumentItem_IncludeInSum = 1"
                lSQLString &= " GROUP BY Taxcode_Code HAVING SUM(SalesDocumentItem_AmountDisplay) <> 0 ORDER BY Taxcode_Code"
                lCaptionTable = ReportEngine.BusinessItem.Portal.GetTable(lSQLString)
            End If

            If Not lCaptionTable Is Nothing Then
                Dim lTaxCaption As String = ReportEngine.GetCaptionByKey("R_SalesDocument_AmountTax")
                Dim lInclusiveCaption As String = ReportEngine.GetCaptionByKey("R_inclusive")
                Dim lExclusiveCaption As String = ReportEngine.GetCaptionByKey("R_exclusive")
                lRuntimeTaxesCaptions = ""
                lRuntimeTaxesAmounts = ""
                Dim lCount As Int32 = 0
                For lRowIndex As Int32 = 0 To lCaptionTable.RowCount - 1
                    Dim lTaxPercent As Decimal = CType(lCaptionTable.GetValue(lRowIndex, "TaxPercent"), Decimal)
                    ' A rate of exactly 0 is skipped unless ShowZeroRates is set, and lCount
                    ' counts only shown rows, so separators go between shown lines only.
                    If ShowZeroRates OrElse lTaxPercent <> 0 Then
                        If lCount > 0 Then
                            lRuntimeTaxesCodes &= vbNewLine
                            lRuntimeTaxesPercents &= vbNewLine
                            lRuntimeAmountTotalsIncl &= vbNewLine
                            lRuntimeAmountTotalsExcl &= vbNewLine
                            lTaxesAmounts &= vbNewLine
                            lRuntimeTaxesCaptions &= vbNewLine
                            lRuntimeTaxesAmounts &= vbNewLine
                        End If
                        Dim lTaxCaptionString As String = lTaxCaption & " "
                        lRuntimeTaxesCodes &= CType(lCaptionTable.GetValue(lRowIndex, "Taxcode_Code"), String)
                        ' One decimal place, e.g. 8 prints as "8.0" and 7.7 as "7.7"; amounts use
                        ' "#,##0.00", so 1234.5 prints as "1,234.50" in an English culture.
                        Dim lTaxPercentText As String = Format(lTaxPercent, "0.0")
                        Dim lAmountTotalIncl As String = Format(CType(lCaptionTable.GetValue(lRowIndex, "Amount"), Decimal) + CType(lCaptionTable.GetValue(lRowIndex, "AmountTax"), Decimal), "#,##0.00")
                        Dim lAmountTotalExcl As String = Format(CType(lCaptionTable.GetValue(lRowIndex, "Amount"), Decimal), "#,##0.00")
                        lTaxesAmounts = Format(CType(lCaptionTable.GetValue(lRowIndex, "AmountTax"), Decimal), "#,##0.00")
                        Dim lTaxItemText As String = CType(lCaptionTable.GetValue(lRowIndex, "TaxCaption"), String)
                        Dim lTaxIsInlusive As Boolean = CType(lCaptionTable.GetValue(lRowIndex, "TaxIsInclusive"), Boolean)

                        lRuntimeTaxesPercents &= lTaxPercentText
                        lRuntimeAmountTotalsIncl &= lAmountTotalIncl
                        lRuntimeAmountTotalsExcl &= lAmountTotalExcl
                        lTaxCaptionString &= lTaxPercentText & " % "
                        ' The inclusive caption quotes the gross total and the tax amount is put
                        ' in parentheses, e.g. "(8.10)". The exclusive caption quotes the net
                        ' total and leaves the amount bare.
                        If lTaxIsInlusive Then
                            lRuntimeTaxesCaptions &= lTaxCaptionString & lInclusiveCaption & " (" & lAmountTotalIncl & ")"
                            lTaxesAmounts = "(" & lTaxesAmounts & ")"
                            lRuntimeTaxesAmounts &= lTaxesAmounts
                        Else
                            lRuntimeTaxesCaptions &= lTaxCaptionString & lExclusiveCaption & " (" & lAmountTotalExcl & ")"
                            lRuntimeTaxesAmounts &= lTaxesAmounts
                        End If

                        lCount += 1
                    End If
                    ' Accumulated for every query row, including zero-rate rows that were not
                    ' shown.
                    lRuntimeAmountTotalDisplay = lRuntimeAmountTotalDisplay + CType(lCaptionTable.GetValue(lRowIndex, "AmountDisplay"), Decimal)
                Next
            End If

            If TableMaster.RowCount > 0 Then
                TableMaster.SetValue(0, "RuntimeTaxesCodes", lRuntimeTaxesCodes)
                TableMaster.SetValue(0, "RuntimeTaxesPercents", lRuntimeTaxesPercents)
                TableMaster.SetValue(0, "RuntimeAmountTotalsIncl", lRuntimeAmountTotalsIncl)
                TableMaster.SetValue(0, "RuntimeAmountTotalsExcl", lRuntimeAmountTotalsExcl)
                TableMaster.SetValue(0, "RuntimeTaxesAmounts", lRuntimeTaxesAmounts)
                ' Stored as formatted text with two decimals and group separators.
                TableMaster.SetValue(0, "RuntimeAmountTotalDisplay", Format(lRuntimeAmountTotalDisplay, "#,##0.00"))

                TableMaster.SetValue(0, "RuntimeTaxesCaptions", lRuntimeTaxesCaptions)

                ' Both captions end with the currency's short text. Trim removes the space left
                ' when either caption part is empty.
                Dim lCurrencyCaption As String = ReportEngine.GetItemTextShort(CType(TableMaster.GetValue(0, "SalesDocument_Currency_ID"), Int64))
                Dim lAmountOrig As String = ReportEngine.GetCaptionByKey("Amount")
                TableMaster.SetValue(0, "RuntimeAmountCaption", Trim(lAmountOrig & " " & lCurrencyCaption))

                Dim lTotalOrig As String = ReportEngine.GetCaptionByKey("TotalAmountCap")
                TableMaster.SetValue(0, "RuntimeTotalAmountCap", Trim(lTotalOrig & " " & lCurrencyCaption))
            End If

        End Sub

        ''' <summary>
        ''' Meaningful only after AddRuntimeColumns has run with detail rows; before that it reads
        ''' False.
        ''' </summary>
        Public ReadOnly Property HasDiscount As Boolean
            Get
                Return m_HasDiscount
            End Get
        End Property

        ''' <summary>
        ''' Adjust sub totals. Add subtotal row below the group item row.
        ''' </summary>
        ''' <param name="liSubTotals">The list of WBS codes with subtotals.</param>
        ''' <param name="props">The properties with subtotals.</param>
        Private Sub AdjustSubTotals(liSubTotals As List(Of String), props As String())
            ' Nothing is inserted when there are no subtotal rows or when totals should appear
            ' only on the summary row itself.
            If liSubTotals.Count > 0 AndAlso SummaryTotalLocation <> SummaryTotalLocation.SummaryOnly Then

                ' Insert rows
                Dim lNextAvailableBOID As Int64 = 100
                ' This tool orders by BW2WBSCode_SortKey, the keys assigned before this call,
                ' rather than the node order column.
                Dim lHtt As New HierarchicalTableTool(ReportEngine.Portal, TableDetail, "SalesDocumentItem_ID", "SalesDocumentItem_Parent_SalesDocumentItem_ID", "BW2WBSCode_SortKey")
                For Each lWBSCode As String In liSubTotals
                    Dim lRowIndex As Int32 = TableDetail.GetRowIndex(lWBSCode, "BW2WBSCode")

                    ' Get the item ID
                    Dim lItemID As Int64 = CLng(TableDetail.GetValue(lRowIndex, "SalesDocumentItem_ID"))

                    ' Add new row at the end
                    TableDetail.Rows.Add(1)

                    ' Copy the item properties from the original item to the new one
                    For lColumnIndex As Int32 = 0 To TableDetail.Columns.Count - 1

                        Dim lPropertyName As String = TableDetail.Columns.Column(lColumnIndex).Name
                        If lPropertyName <> "BW2WBSCode" AndAlso lPropertyName <> "BW2WBSCode_SortKey" Then
                            ' Set unique ID for SUBTOTAL property.
                            If lPropertyName = "SalesDocumentItem_ID" Then
                                TableDetail.SetValue(TableDetail.RowCount - 1, lColumnIndex, lNextAvailableBOID)
                                lNextAvailableBOID += 1
                            ElseIf lPropertyName = "SalesDocumentItem_Parent_SalesDocumentItem_ID" Then
                                TableDetail.SetValue(TableDetail.RowCount - 1, lColumnIndex, lItemID)
                            Else
                                TableDetail.SetValue(TableDetail.RowCount - 1, lColumnIndex, TableDetail.GetValue(lRowIndex, lColumnIndex))
                            End If
                        End If

                    Next

                    ' With totals below, the group row loses its sums and the copy loses its name,
                    ' so the figures appear only on the row below.
                    If SummaryTotalLocation = SummaryTotalLocation.SummaryWithTotalBelow Then
                        For Each lProperty In props
                            TableDetail.SetValue(lRowIndex, lProperty & "Sum", Nothing)
                        Next
                        TableDetail.SetValue(TableDetail.RowCount - 1, "SalesDocumentItem_Name", Nothing)
                    End If

                    ' Adjust sort index
                    Dim lNodeSortKey As Decimal = CType(TableDetail.GetValue(lRowIndex, "BW2WBSCode_SortKey"), Decimal) + 1
                    Dim lLastChildID As Int64 = lHtt.GetLastChildID(lItemID)
                    Dim lNextSiblingID As Int64 = GetNextSiblingID(lHtt, lItemID)
                    If lNextSiblingID = 0 Then
                        ' If no next sibling exists place it after the last child
                        If lLastChildID <> 0 Then
                            lNodeSortKey = CType(lHtt.LookupValue(lLastChildID, "BW2WBSCode_SortKey"), Decimal) + 1
                        End If
                    Else
                        If lLastChildID = 0 Then
                            ' If no descendant exists find next sibling and position inbetween.
                            lNodeSortKey = (lNodeSortKey - 1 + CType(lHtt.LookupValue(lNextSiblingID, "BW2WBSCode_SortKey"), Decimal)) / 2
                        Else
                            ' If descendant and next sibling exists, find the middle of both
                            lNodeSortKey = (CType(lHtt.LookupValue(lLastChildID, "BW2WBSCode_SortKey"), Decimal) + CType(lHtt.LookupValue(lNextSiblingID, "BW2WBSCode_SortKey"), Decimal)) / 2
                        End If
                    End If
                    TableDetail.SetValue(TableDetail.RowCount - 1, "BW2WBSCode_SortKey", lNodeSortKey)

                    ' In this mode only the appended copy remains, because the original group row
                    ' is removed.
                    If SummaryTotalLocation = SummaryTotalLocation.TotalBelowOnly Then
                        TableDetail.DeleteRow(lRowIndex)
                    End If

                Next

            End If
        End Sub

        ''' <summary>
        ''' Scans rows after ID's row for the first one with the same parent and returns its ID. It
        ''' returns 0 when ID is not found or no later row shares the parent, so the result depends
        ''' on the table's current row order.
        ''' </summary>
        Private Function GetNextSiblingID(htt As HierarchicalTableTool, ID As Int64) As Int64
            Dim lTable As Table = htt.Table
            Dim lRowIndex As Int32 = lTable.GetRowIndex(ID, "SalesDocumentItem_ID")
            If lRowIndex >= 0 Then
                Dim lParentID As Int64 = CLng(lTable.GetValue(lRowIndex, "SalesDocumentItem_Parent_SalesDocumentItem_ID"))
                For lRowIndex2 As Int32 = lRowIndex + 1 To lTable.RowCount - 1
                    If CLng(lTable.GetValue(lRowIndex2, "SalesDocumentItem_Parent_SalesDocumentItem_ID")) = lParentID Then
                        Return CLng(lTable.GetValue(lRowIndex2, "SalesDocumentItem_ID"))
                    End If
                Next
            End If
            Return 0
        End Function
    End Class


    ''' <summary>
    ''' Uses the invoice layout unchanged and only passes the engine to it.
    ''' </summary>
    Public Class AboReport
        Inherits InvoiceReport

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class

    Public Class DataAboReport
        Inherits DataInvoiceReport

        ''' <summary>
        ''' Runs the invoice data steps first, then fills period placeholders from the master row.
        ''' </summary>
        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()

            If TableMaster IsNot Nothing AndAlso TableMaster.RowCount > 0 Then
                Dim aboPeriod = TableMaster.GetValueAsInt64(0, "SalesDocument_Abo_Period_Dimension_ID")
                ' The period dimension's short text is parsed as a month count. The last date is
                ' the start plus that many months minus one day, so a start on the first of a
                ' month with 3 gives the last day of the third month.
                Dim lanuageNumber As Integer = CInt(ReportEngine.GetItemTextShort(aboPeriod))
                Dim startDate = CDate(TableMaster.GetValue(0, "SalesDocument_Abo_DatePeriodStart"))
                Dim lastDate = startDate.AddMonths(lanuageNumber).AddDays(-1)
                Dim PeriodCaption = ReportEngine.GetItemTextMedium(aboPeriod)
                Dim culture As CultureInfo = ReportEngine.Portal.User.GetLanguageCulture(ReportEngine.LanguageNumber)
                ' The same dates, period caption and user-language culture are applied to the
                ' master, detail and report tables.
                Dim service As New ReplaceAbonnementPlaceholderService(startDate, lastDate, PeriodCaption, culture)

                service.ReplaceAboPeriod(TableMaster)
                service.ReplaceAboPeriod(TableDetail)
                service.ReplaceAboPeriod(TableReport)
            End If
        End Sub

        Public Overrides ReadOnly Property CompanyTextCode As String
            Get
                Return "Contract"
            End Get
        End Property

    End Class



    Public Class CreditNoteReport
        Inherits DocumentAndDocumentItemBaseReport

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class


    Public Class DataCreditNoteReport
        Inherits DataDocumentAndDocumentItemBaseReport

        ''' <summary>
        ''' Selects the company text block used by the credit note report; the delivery note class
        ''' does the same with its own code.
        ''' </summary>
        Public Overrides ReadOnly Property CompanyTextCode As String
            Get
                Return "SalesCreditNote"
            End Get
        End Property

    End Class

    Public Class DeliveryNoteReport
        Inherits DocumentAndDocumentItemBaseReport

        Public Sub New(R As ReportEngine)
            MyBase.New(R)
        End Sub


    End Class


    Public Class DataDeliveryNoteReport
        Inherits DataDocumentAndDocumentItemBaseReport

        Public Overrides ReadOnly Property CompanyTextCode As String
            Get
                Return "DeliveryNote"
            End Get
        End Property
    End Class
End Namespace
