' Dialog that shows exchange rates for a set of currencies at one company and date, lets the user
' override single rates, and returns the final rates. The caller sets CompanyId, ExchangeRateDate,
' DialogText and IsCompanyCrossRate and fills CurrencyIds before layout. OnLayout limits the grid
' to those ids. Each grid refresh recomputes every row from the currency calculator and overlays
' the stored corrections. Cell edits go through a runtime property and land in the corrections
' dictionary. OK copies every grid row into CurrencyRates and closes the dialog.
Option Explicit On
Option Strict On

Imports System.Collections.Generic

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms

Imports Nortavex.Business

Namespace Financials
    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Dialog to review and manually change the exchange rates.
    ''' </summary>
    ''' -------------------------------------------------------------------------------------------------
    Public Class ExchangeRatesCorrectionDialog : Inherits BusinessSuiteBase

#Region "private member variables"
        ''' <summary>
        ''' Stays Nothing until OK is clicked, then holds one rate per grid row.
        ''' </summary>
        Private m_CurrencyRates As Dictionary(Of Long, Decimal)
        ''' <summary>
        ''' User overrides keyed by currency id. They survive grid refreshes and date or company
        ''' changes, and only btnClear empties them.
        ''' </summary>
        Private m_CurrencyRateCorrections As Dictionary(Of Long, Decimal)
        ''' <summary>
        ''' Ids the caller wants shown. If the set is empty, the grid is not restricted at all.
        ''' </summary>
        Private m_CurrencyIds As HashSet(Of Long)

        ''' <summary>
        ''' When set, each row shows the cross rate to the company's own currency instead of the
        ''' plain exchange rate.
        ''' </summary>
        Private m_IsCompanyCrossRate As Boolean
#End Region

#Region "private instant values"
        ''' <summary>
        ''' Reads the shared factory instance on every access.
        ''' </summary>
        Private ReadOnly Property CurrencyCalculator() As ICurrencyCalculator
            Get
                Return CurrencyCalculatorFactory.Instance
            End Get
        End Property
#End Region

#Region "public properties"

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets the company id for the exchange rates.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public Property CompanyId() As Long
            Get
                ' Reads the runtime property created in OnCreate, so it is usable only after
                ' OnCreate has run.
                Return CType(Properties("Runtime_Company_ID").Value, Long)
            End Get
            Set(ByVal value As Long)
                Properties("Runtime_Company_ID").Value = value
            End Set
        End Property

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets the date for the exchange rates.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public Property ExchangeRateDate() As Date
            Get
                Return CType(Properties("Runtime_Date").Value, Date)
            End Get
            Set(ByVal value As Date)
                Properties("Runtime_Date").Value = value
            End Set
        End Property

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Defines whether the company's cross rates should be shown.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public Property IsCompanyCrossRate As Boolean
            Get
                Return m_IsCompanyCrossRate
            End Get
            Set(ByVal value As Boolean)
                m_IsCompanyCrossRate = value
            End Set
        End Property

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets the dialog text that explaines the purpose of the dialog.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public Property DialogText() As String
            Get
                Return CType(Properties("Runtime_Caption").Value, String)
            End Get
            Set(ByVal value As String)
                Properties("Runtime_Caption").Value = value
            End Set
        End Property
        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the correction for the exchange rates by Currency Id.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public ReadOnly Property CurrencyRateCorrections() As IDictionary(Of Long, Decimal)
            Get
                ' Returns the internal dictionary itself, so callers see edits made while the
                ' dialog is open.
                Return m_CurrencyRateCorrections
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the exchange rates by CurrencyId.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public ReadOnly Property CurrencyRates() As IDictionary(Of Long, Decimal)
            Get
                ' Nothing until OK has been clicked.
                Return m_CurrencyRates
            End Get
        End Property
        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the currency ids that were shown within the dialog.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------
        Public ReadOnly Property CurrencyIds() As HashSet(Of Long)
            Get
                ' Returns the live set, so the caller adds ids to it directly before layout.
                Return m_CurrencyIds
            End Get
        End Property
#End Region

#Region "protected methods and functions"


        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Created here so callers can use CurrencyIds and CurrencyRateCorrections right after
            ' creation. m_CurrencyRates is left unset until OK.
            m_CurrencyRateCorrections = New Dictionary(Of Long, Decimal)
            m_CurrencyIds = New HashSet(Of Long)
            ' Company lookup is limited to companies allowed for the Financials role.
            With Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
                .BrowseGUID = "73282322-ad0b-4ad0-a08c-4af49deee133"   '' Company Advanced Query
                .UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Financials)}]"
            End With
            ' The date defaults to today.
            Properties.Add("Runtime_Date", BusinessProperty.BusinessPropertyDataTypeEnum.tDate).Value = Date.Today
            ' These two properties hold the row being edited, because the grid edits a business
            ' property and not the table cell.
            Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            Properties.Add("Runtime_Currency_ExchangeRate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
            ' Default caption key, replaced through DialogText.
            Properties.Add("Runtime_Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString).Value = "*_CurrencyRate"
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnLayout()
            If CurrencyIds.Count > 0 Then
                Dim treeGridCurrencyRates As OblaTec.BW2Browser.Controls.TreeGrid = (CType(Host.Control("TGCurrencyRates"), OblaTec.BW2Browser.Controls.TreeGrid))
                ' For example, ids {3, 7} give "Currency_ID IN (3,7)".
                treeGridCurrencyRates.SQLRestriction = "Currency_ID IN (" & String.Join(",", m_CurrencyIds) & ")"
                treeGridCurrencyRates.SortEnabled = True
            End If
            ' DialogText is used as a caption key, not as literal text.
            CType(Host.Control("lblDialogText"), OblaTec.BW2Browser.Controls.Label).CaptionKey = Me.DialogText
            MyBase.OnLayout()
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            ' Changing the date or company recomputes all rates by refreshing the grid, which
            ' raises RefreshingData.
            If sender.Name = "Runtime_Date" OrElse
                sender.Name = "Runtime_Company_ID" Then
                ' Host is checked because the caller may set these properties before the dialog is
                ' shown.
                If Host IsNot Nothing Then
                    CType(Host.Control("TGCurrencyRates"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
                End If
            End If
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <inheritDoc/>
        ''' -------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TGCurrencyRates" Then
                If e.Name = "RefreshingData" Then                   ' transfer the currency rates to the currency rates.
                    Dim table As Tools.Table = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable
                    For rowIndex As Integer = 0 To table.RowCount - 1
                        Dim currencyId As Long = CLng(table.GetValue(rowIndex, "Currency_ID"))
                        ' Without a company (CompanyId = 0), every row keeps the rate 1.
                        Dim currencyRate As Decimal = 1D
                        If Me.CompanyId <> 0 Then
                            If Me.m_IsCompanyCrossRate Then
                                ' This is the cross rate from the row's currency to the company
                                ' currency on the chosen date.
                                currencyRate = Me.CurrencyCalculator.GetCrossRate(currencyId, Me.CurrencyCalculator.GetCompanyCurrency(Me.CompanyId).Id, Me.CompanyId, Me.ExchangeRateDate)
                            Else
                                currencyRate = Me.CurrencyCalculator.GetExchangeRate(currencyId, Me.CompanyId, Me.ExchangeRateDate)
                            End If
                        End If
                        ' A stored correction replaces the computed rate, and the row is flagged
                        ' as a manual rate.
                        If m_CurrencyRateCorrections.ContainsKey(currencyId) Then
                            currencyRate = m_CurrencyRateCorrections(currencyId)
                            table.SetValue(rowIndex, "ManualExchangeRate", 1)
                        End If
                        table.SetValue(rowIndex, "ExchangeRate", currencyRate)
                    Next

                ElseIf e.Name = "BeforeEditCell" Then
                    Dim beforeEditCell As OblaTec.BW2Browser.Controls.TreeGrid.BeforeEditCell = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.BeforeEditCell)
                    ' The row's current rate is copied into the edit property. OriginalValue and
                    ' Value get the same number so HasChanged later reflects only the user's
                    ' input.
                    Dim currencyRate As Decimal = CDec(CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable.GetValue(beforeEditCell.RowIndex, "ExchangeRate"))
                    Properties("Runtime_Currency_ID").Value = CLng(CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable.GetValue(beforeEditCell.RowIndex, "Currency_ID"))
                    Properties("Runtime_Currency_ExchangeRate").OriginalValue = currencyRate
                    Properties("Runtime_Currency_ExchangeRate").Value = currencyRate
                    ' Handing over EditProperty makes the grid edit Runtime_Currency_ExchangeRate
                    ' in place of the cell.
                    beforeEditCell.EditProperty = Properties("Runtime_Currency_ExchangeRate")
                    beforeEditCell.Handled = True

                ElseIf e.Name = "BeforeStopEdit" Then
                    Dim beforeStopEdit As OblaTec.BW2Browser.Controls.TreeGrid.BeforeStopEdit = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.BeforeStopEdit)
                    ' An unchanged value stores no correction and triggers no refresh.
                    If Properties("Runtime_Currency_ExchangeRate").HasChanged Then
                        Dim currencyId As Long = CLng(Properties("Runtime_Currency_ID").Value)
                        If m_IsCompanyCrossRate Then
                            ' An edit to the company currency's own row is not stored, so the next
                            ' refresh puts back the computed rate. In the other mode the same
                            ' applies to the calculator's base currency.
                            If Me.CurrencyCalculator.GetCompanyCurrency(Me.CompanyId).Id <> currencyId Then
                                Dim correctedExchangeRate As Decimal = CDec(Properties("Runtime_Currency_ExchangeRate").Value)
                                m_CurrencyRateCorrections(currencyId) = correctedExchangeRate
                            End If
                        Else
                            If Me.CurrencyCalculator.BaseCurrency.Id <> currencyId Then
                                Dim correctedExchangeRate As Decimal = CDec(Properties("Runtime_Currency_ExchangeRate").Value)
                                m_CurrencyRateCorrections(currencyId) = correctedExchangeRate
                            End If
                        End If
                        ' The refresh runs RefreshingData again, which writes the stored
                        ' correction into the row.
                        CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
                    End If
                    ' The edit property is released whether or not the value changed.
                    beforeStopEdit.EditProperty = Nothing
                    beforeStopEdit.Handled = True
                End If
            ElseIf sender.Name = "btnClear" Then
                If e.Name = "Click" Then
                    ' All overrides are dropped, and the refresh restores the computed rates.
                    m_CurrencyRateCorrections.Clear()
                    CType(Host.Control("TGCurrencyRates"), OblaTec.BW2Browser.Controls.TreeGrid).RefreshData()
                End If
            ElseIf sender.Name = "btnOk" Then
                If e.Name = "Click" Then
                    ' fill the currency rates to be used by outer scope
                    Dim currencyRateTable As Tools.Table = CType(Host.Control("TGCurrencyRates"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable

                    ' A new dictionary is built on each OK. Add throws if the grid holds the same
                    ' Currency_ID twice.
                    m_CurrencyRates = New Dictionary(Of Long, Decimal)
                    For i As Integer = 0 To currencyRateTable.RowCount - 1
                        m_CurrencyRates.Add(CLng(currencyRateTable.GetValue(i, "Currency_ID")), CDec(currencyRateTable.GetValue(i, "ExchangeRate")))
                    Next
                    ' finish the dialog
                    Me.DialogResult = BusinessItem.BW2DialogResult.Ok
                End If
            End If

        End Sub

#End Region
    End Class
End Namespace
