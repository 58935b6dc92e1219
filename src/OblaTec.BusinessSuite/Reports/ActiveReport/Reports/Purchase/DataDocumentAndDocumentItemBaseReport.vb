' Extends the purchase document binder with tax summaries, amount captions and WBS subtotals for
' documents that have item lines. AddRuntimeColumns runs after the data is fetched. It adds the
' runtime master columns and fills them through FillTaxesRuntimeProperties. It then numbers the
' detail items into a WBS hierarchy, sums the amount columns per WBS prefix, and writes those sums
' only onto subtotal item rows. It finally sorts by a sort key captured right after the WBS
' update. While scanning rows it also latches whether any item carries a discount, which the
' report reads through HasDiscount.
Imports System.Collections
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Data
Imports OblaTec.BW2Browser.DataSource
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Reports.ActiveReport.Reports.Purchase
Public Class DataDocumentAndDocumentItemBaseReport
    Inherits DataDocumentBaseReport

    ''' <summary>
    ''' Starts False and is only ever set to True by AddRuntimeColumns, once a row with a non-zero
    ''' discount percent is seen.
    ''' </summary>
    Private m_HasDiscount As Boolean = False

#Region "Protected Methods"
    Protected Overrides Sub OnAfterAddDataFields()
        MyBase.OnAfterAddDataFields()

        '... Runtime specific fields
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeAmountTotalsIncl", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeAmountTotalsExcl", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeAmountTotalDisplay", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeAmountCaption", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeTotalAmountCap", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesCodes", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesPercents", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesAmounts", "", Nothing)
        Me.AddDataField(DataBinder.SQLType.Master, "RuntimeTaxesCaptions", "", Nothing)
    End Sub

    Protected Overrides Sub OnAfterGetData()
        ' This override calls only AddRuntimeColumns and not MyBase.OnAfterGetData.
        AddRuntimeColumns()
    End Sub

    Protected Overrides Sub AddRuntimeColumns()
        MyBase.AddRuntimeColumns()

        '... Runtime specific fields
        If Not TableMaster.Columns.Exists("RuntimeAmountTotalsIncl") Then Me.TableMaster.Columns.Add("RuntimeAmountTotalsIncl", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeAmountTotalsExcl") Then Me.TableMaster.Columns.Add("RuntimeAmountTotalsExcl", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeAmountTotalDisplay") Then Me.TableMaster.Columns.Add("RuntimeAmountTotalDisplay", DataTypeEnum.tDecimal)
        If Not TableMaster.Columns.Exists("RuntimeAmountCaption") Then Me.TableMaster.Columns.Add("RuntimeAmountCaption", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeTotalAmountCap") Then Me.TableMaster.Columns.Add("RuntimeTotalAmountCap", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeTaxesCodes") Then Me.TableMaster.Columns.Add("RuntimeTaxesCodes", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeTaxesPercents") Then Me.TableMaster.Columns.Add("RuntimeTaxesPercents", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeTaxesAmounts") Then Me.TableMaster.Columns.Add("RuntimeTaxesAmounts", DataTypeEnum.tString)
        If Not TableMaster.Columns.Exists("RuntimeTaxesCaptions") Then Me.TableMaster.Columns.Add("RuntimeTaxesCaptions", DataTypeEnum.tString)

        ' Passing False leaves tax codes with a zero percent out of the listed lines, but their
        ' amounts still count toward the display total.
        FillTaxesRuntimeProperties(False)

        'Update level order and discover whether a given document (item) has some form of discount
        If TableDetail IsNot Nothing Then
            ' Levels are derived from the item id and parent id before the hierarchy tool is built
            ' over the same columns.
            TableUtilities.UpdateLevelOrder(TableDetail, "PurchaseDocumentItem_ID", "PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID")

            ' Both columns are added unconditionally here; the WBS update below and the sort-key
            ' loop fill them.
            TableDetail.Columns.Add("BW2WBSCode", DataTypeEnum.tString)
            TableDetail.Columns.Add("BW2WBSCode_SortKey", DataTypeEnum.tDecimal)

            If Not TableDetail.Columns.Exists("PurchaseDocumentItem_AmountTotal") Then
                'amount with tax
                TableDetail.Columns.Add("PurchaseDocumentItem_AmountTotal", DataTypeEnum.tDecimal)
                For iRow As Integer = 0 To TableDetail.RowCount - 1
                    ' The total is derived per row as net plus tax, for example 100 + 21 = 121.
                    TableDetail.SetValue(iRow, "PurchaseDocumentItem_AmountTotal", CDec(TableDetail.GetValue(iRow, "PurchaseDocumentItem_Amount")) + CDec(TableDetail.GetValue(iRow, "PurchaseDocumentItem_AmountTax")))
                Next
            End If

            ' The tool is built over the id, parent and node-order columns, with the BOID column
            ' set so that item types are known.
            Dim ht As New HierarchicalTableTool(Me.ReportEngine.Portal, TableDetail, "PurchaseDocumentItem_ID", "PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID", "PurchaseDocumentItem_NodeOrder")
            ht.BOIDColumn = "PurchaseDocumentItem_BOID"

            ' The subtotal loop below reads BW2WBSCode, so this call must run before it.
            DocumentBase.UpdateWBSCode(Me.ReportEngine.Portal, ht, 0, "", TableDetail, "Purchase")

            'Ensure mirror column 'BW2WBSCode_SortKey' is filled in; Use is made of numeric value of 'pk' column
            For iRow As Integer = 0 To TableDetail.RowCount - 1
                ' The key is the row's current position, so sorting by it later restores the order
                ' the rows have right after the WBS update.
                TableDetail.SetValue(iRow, "BW2WBSCode_SortKey", iRow)
            Next

            ' One "<name>Sum" column is created and filled for each of these four amounts.
            Dim aryToSumColum() As String = {"PurchaseDocumentItem_AmountDisplay", "PurchaseDocumentItem_AmountTax", "PurchaseDocumentItem_Amount", "PurchaseDocumentItem_AmountTotal"}
            For Each ColumName In aryToSumColum
                'Add simulated column with WBS Grouping
                TableDetail.Columns.Add(ColumName & "Sum", DataTypeEnum.tDecimal)
                'Get grouping sums
                Dim oHash As New System.Collections.Hashtable
                For iRow = 0 To TableDetail.RowCount - 1
                    Dim wbsPath As String = CStr(TableDetail.GetValue(iRow, "BW2WBSCode"))
                    ' Rows without a WBS code add nothing to any group.
                    If wbsPath <> "" Then
                        'Retrieve value
                        Dim valueToCompute As Decimal = 0
                        ' Rows not flagged InheritedIncludeInSum contribute 0 but still create
                        ' their group keys; CDec of a missing Hashtable entry (Nothing) yields 0.
                        If CBool(TableDetail.GetValue(iRow, "InheritedIncludeInSum")) Then valueToCompute = CDec(TableDetail.GetValue(iRow, ColumName))

                        Dim aWbsPath() As String = Split(wbsPath, ".")

                        For nLevel As Integer = 1 To aWbsPath.GetUpperBound(0)
                            aWbsPath(nLevel) = aWbsPath(nLevel - 1) & "." & aWbsPath(nLevel)
                            oHash(aWbsPath(nLevel)) = CDec(oHash(aWbsPath(nLevel))) + valueToCompute
                        Next
                        oHash(aWbsPath(0)) = CDec(oHash(aWbsPath(0))) + valueToCompute
                    End If
                Next
                'Update total column
                For iRow As Integer = 0 To TableDetail.RowCount - 1
                    Dim nBOIDRow As Long = CLng(TableDetail.GetValue(iRow, "PurchaseDocumentItem_BOID"))
                    Dim wbsPath As String = CStr(TableDetail.GetValue(iRow, "BW2WBSCode"))

                    If Not m_HasDiscount Then
                        ' The check repeats inside every amount column's pass, but once True it
                        ' stays True for the rest of the run.
                        m_HasDiscount = TableDetail.Columns.Exists("PurchaseDocumentItem_DiscountPercent") AndAlso (CDec(TableDetail.GetValue(iRow, "PurchaseDocumentItem_DiscountPercent")) <> 0D)
                    End If

                    'Set the total at the level of the group only (subtotal)
                    If nBOIDRow = Me.ReportEngine.Portal.GetItemIDbyGUID("7cf4fe98-6f4b-4e6a-876f-ea82ef421729") Then
                        ' The sum looked up by the row's own full code includes every row whose
                        ' code starts with that path; all other rows leave the Sum column unset.
                        TableDetail.SetValue(iRow, ColumName & "Sum", oHash(wbsPath))
                    End If
                Next
            Next

            'Sort By BW2WBSCode
            TableDetail.SortIndexes.Clear()
            TableDetail.SortIndexes.Add("BW2WBSCode_SortKey", False)
            TableDetail.SortIndexes.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Builds newline-separated tax lines for master row 0 from a grouped query over the document's
    ''' items. ShowZeroRates controls whether zero-percent codes appear. The result is written into
    ''' the Runtime* master columns, together with currency-qualified amount captions.
    ''' </summary>
    Protected Sub FillTaxesRuntimeProperties(ByVal ShowZeroRates As Boolean)
        Dim sLinesCode As String
        Dim sLinesPercent As String
        Dim sLinesAmountInTotal As String
        Dim sLinesAmount As String
        Dim sLinesAmountTax As String
        Dim sLinesAmountCaptions As String
        Dim sLinesAmountTaxes As String
        Dim oAmountWoTax As Decimal = 0
        Dim oTaxTable As Table

        ' Without a master row, no query runs and oTaxTable stays Nothing, so nothing is filled.
        If (Me.TableMaster.RowCount > 0) Then
            ' The query groups items by tax code for this document. It keeps only items that have
            ' a tax code and no base item, and drops groups whose display amount sums to zero. The
            ' caption column is chosen from Dimension_Name, after stripping every character that
            ' is not a letter, digit or underscore.
            Dim sQuery As String = _
            "SELECT " & _
            "MAX(Taxcode_Code) AS Taxcode_Code, " & _
            "MAX(Taxcode_Percent) AS TaxPercent, " & _
            "SUM(PurchaseDocumentItem_Amount) AS Amount, " & _
            "SUM(PurchaseDocumentItem_AmountDisplay) AS AmountDisplay, " & _
            "SUM(PurchaseDocumentItem_AmountBC) AS AmountBC, " & _
            "SUM(PurchaseDocumentItem_AmountTax) AS AmountTax, " & _
            "SUM(PurchaseDocumentItem_AmountTaxBC) AS AmountTaxBC, " &
            "MAX(Caption_Caption" & System.Text.RegularExpressions.Regex.Replace(Trim(CStr(Me.TableMaster.GetValue(0, "Dimension_Name"))), "[^A-Za-z0-9_]", "") & ") AS TaxCaption, " & _
            "MAX(CONVERT(int,Taxcode_IsInclusive)) AS TaxIsInclusive " & _
            "FROM terpPurchaseDocumentsItems " & _
            "LEFT JOIN terpTaxcodes ON PurchaseDocumentItem_Taxcode_ID=Taxcode_ID " & _
            "LEFT JOIN terpCaptions ON PurchaseDocumentItem_Taxcode_ID=Caption_ID " & _
            "WHERE PurchaseDocumentItem_Taxcode_ID IS NOT NULL " & _
            "AND PurchaseDocumentItem_BaseItem_PurchaseDocumentItem_ID IS NULL " & _
            "AND PurchaseDocumentItem_PurchaseDocument_ID=" & CLng(Me.TableMaster.GetValue(0, "PurchaseDocument_ID")) & " " & _
            "GROUP BY Taxcode_Code " & _
            "HAVING SUM(PurchaseDocumentItem_AmountDisplay)<>0 " & _
            "ORDER BY Taxcode_Code"

            oTaxTable = Me.ReportEngine.BusinessItem.Portal.GetTable(sQuery)
        End If
        ' Add tax rates
        If oTaxTable IsNot Nothing Then
            'get generic captions
            Dim sCaptionTax As String = Me.ReportEngine.GetCaptionByKey("R_SalesDocument_AmountTax") 'Tax
            Dim sCaptionInclusive As String = Me.ReportEngine.GetCaptionByKey("R_inclusive") 'incl
            Dim sCaptionExclusive As String = Me.ReportEngine.GetCaptionByKey("R_exclusive") 'excl

            sLinesAmountCaptions = ""
            sLinesAmountTaxes = ""

            Dim iActualIndex As Integer = 0
            For iRow As Integer = 0 To oTaxTable.RowCount - 1
                Dim oPercent As Decimal = CDec(oTaxTable.GetValue(iRow, "TaxPercent"))

                If ShowZeroRates OrElse oPercent <> 0D Then
                    ' A newline is added before each listed entry except the first, so three
                    ' listed rates give three lines per string with no trailing newline.
                    If iActualIndex > 0 Then
                        sLinesCode = sLinesCode & ControlChars.NewLine
                        sLinesPercent = sLinesPercent & ControlChars.NewLine
                        sLinesAmountInTotal = sLinesAmountInTotal & ControlChars.NewLine
                        sLinesAmount = sLinesAmount & ControlChars.NewLine
                        sLinesAmountTax = sLinesAmountTax & ControlChars.NewLine
                        sLinesAmountCaptions = sLinesAmountCaptions & ControlChars.NewLine
                        sLinesAmountTaxes = sLinesAmountTaxes & ControlChars.NewLine
                    End If

                    Dim sCaptionPercent As String = sCaptionTax & " "

                    sLinesCode = sLinesCode & CStr(oTaxTable.GetValue(iRow, "Taxcode_Code"))
                    Dim sPercent As String = Format(oPercent, "0.0")
                    sLinesPercent = sLinesPercent & sPercent
                    Dim sAmountInTotal As String = Format(CDec(oTaxTable.GetValue(iRow, "Amount")) + CDec(oTaxTable.GetValue(iRow, "AmountTax")), "#,##0.00")
                    sLinesAmountInTotal = sLinesAmountInTotal & sAmountInTotal
                    Dim sAmount As String = Format(CDec(oTaxTable.GetValue(iRow, "Amount")), "#,##0.00")
                    sLinesAmount = sLinesAmount & sAmount
                    ' This holds only the current row's tax amount; the accumulated list is
                    ' sLinesAmountTaxes.
                    sLinesAmountTax = Format(CDec(oTaxTable.GetValue(iRow, "AmountTax")), "#,##0.00")
                    Dim sCaption As String = CStr(oTaxTable.GetValue(iRow, "TaxCaption"))
                    Dim bTaxIsInclusive As Boolean = CBool(oTaxTable.GetValue(iRow, "TaxIsInclusive"))

                    sCaptionPercent = sCaptionPercent & sPercent & " % "

                    ' Example: percent 21, Amount 100, AmountTax 21. Inclusive gives the caption
                    ' "<tax> 21.0 % <incl> (121.00)" and the tax "(21.00)". Exclusive gives "<tax>
                    ' 21.0 % <excl> (100.00)" and the tax "21.00".
                    If bTaxIsInclusive Then
                        sLinesAmountCaptions = sLinesAmountCaptions & sCaptionPercent & sCaptionInclusive & " (" & sAmountInTotal & ")"
                        sLinesAmountTax = "(" & sLinesAmountTax & ")"
                        sLinesAmountTaxes = sLinesAmountTaxes & sLinesAmountTax
                    Else
                        sLinesAmountCaptions = sLinesAmountCaptions & sCaptionPercent & sCaptionExclusive & " (" & sAmount & ")"
                        sLinesAmountTaxes = sLinesAmountTaxes & sLinesAmountTax
                    End If

                    iActualIndex += 1
                End If

                ' This runs for every returned row, including zero-rate rows that were not listed,
                ' so the display total covers all tax codes.
                oAmountWoTax = oAmountWoTax + CDec(oTaxTable.GetValue(iRow, "AmountDisplay"))
            Next
        End If

        'fill in values
        If TableMaster.RowCount > 0 Then
            ' Strings never assigned stay Nothing, which VB concatenation and these setters
            ' receive as-is when no rate was listed.
            TableMaster.SetValue(0, "RuntimeTaxesCodes", sLinesCode)
            TableMaster.SetValue(0, "RuntimeTaxesPercents", sLinesPercent)
            TableMaster.SetValue(0, "RuntimeAmountTotalsIncl", sLinesAmountInTotal)
            TableMaster.SetValue(0, "RuntimeAmountTotalsExcl", sLinesAmount)
            TableMaster.SetValue(0, "RuntimeTaxesAmounts", sLinesAmountTaxes)
            TableMaster.SetValue(0, "RuntimeAmountTotalDisplay", Format(oAmountWoTax, "#,##0.00"))
            TableMaster.SetValue(0, "RuntimeTaxesCaptions", sLinesAmountCaptions)

            'Add headers with Currency reference to Total Amount and TotalAmountCap
            Dim sCurrencyCaption As String = Me.ReportEngine.GetItemTextShort(CLng(Me.TableMaster.GetValue(0, "PurchaseDocument_Currency_ID")))
            Dim sCaption As String = Me.ReportEngine.GetCaptionByKey("Amount")
            TableMaster.SetValue(0, "RuntimeAmountCaption", Trim(sCaption & " " & sCurrencyCaption))
            Dim sCaptionTotal As String = Me.ReportEngine.GetCaptionByKey("TotalAmountCap")
            TableMaster.SetValue(0, "RuntimeTotalAmountCap", Trim(sCaptionTotal & " " & sCurrencyCaption))
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Read during GroupHeader3 formatting in DocumentAndDocumentItemBaseReport to decide whether
    ''' the discount label shows.
    ''' </summary>
    Public ReadOnly Property HasDiscount As Boolean
        Get
            Return m_HasDiscount
        End Get
    End Property

End Class
End Namespace
