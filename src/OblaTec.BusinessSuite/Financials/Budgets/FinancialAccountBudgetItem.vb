' Represents one line of a financial account budget: a total and twelve monthly amounts for one
' account and one combination of dimensions. When the item is created under its parent budget, it
' copies the budget ID, the date range, the chart dimension and the company currency from that
' parent. The date range then decides which month fields OnLayout makes editable and which months
' CalculateMonthBudget fills when it spreads the total. Changing one of the five dimensions clears
' the other four. Amounts must be multiples of 0.05, and a save is refused unless the months add
' up to the total and no other item of the budget has the same account and dimensions.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Mapping
Imports OblaTec.BW2Browser.DB
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Utils
Imports Nortavex.Controls

Namespace Financials.Budgets
    ''' <summary>
    ''' Represents a financial account budget item
    ''' </summary>
    ''' <remarks>
    ''' Property Prefix: FinancialAccountBudgetItem_
    ''' </remarks>
    Public Class FinancialAccountBudgetItem
        Inherits BusinessSuiteBase
        ''' <summary>
        ''' The date from of the budget
        ''' </summary>
        ''' <remarks></remarks>
        Protected _DateFrom As Date
        ''' <summary>
        ''' The date to of the budget
        ''' </summary>
        ''' <remarks></remarks>
        Protected _DateTo As Date

        ''' <summary>
        ''' Prepares new FinancialAccountBudgetItem
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Runtime properties start at 0; they receive the parent's chart dimension and company
            ' currency below.
            Properties.Add("Runtime_AccountChart_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)

            ' Only a business item parent whose business object has this GUID supplies the values;
            ' otherwise _DateFrom and _DateTo stay Date.MinValue.
            If Not Parent Is Nothing AndAlso TypeOf Parent Is BusinessItem AndAlso Parent.BusinessObject.GUID = "4293e9cd-dfab-4141-a421-74eaa64b2e2a" Then
                ' The budget link is set only for a new item, so an item that is already stored
                ' keeps its own link.
                If ID = 0 Then
                    Properties("FinancialAccountBudgetItem_FinancialAccountBudget_ID").Value = Parent.Properties("FinancialAccountBudget_ID").Value
                End If
                ' The dates are read from the parent each time, because the item does not store
                ' them and OnLayout and CalculateMonthBudget depend on them.
                _DateFrom = CDate(Parent.Properties("FinancialAccountBudget_DateFrom").Value)
                _DateTo = CDate(Parent.Properties("FinancialAccountBudget_DateTo").Value)
                Properties("Runtime_AccountChart_Dimension_ID").ManagedValue = Parent.Properties("FinancialAccountBudget_AccountChart_Dimension_ID").Value
                ' The currency is the company currency of the budget's company, taken through the
                ' currency calculator factory.
                Properties("Runtime_Currency_ID").ManagedValue = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(CLng(Parent.Properties("FinancialAccountBudget_Company_ID").Value)).Id
            End If
        End Sub

        ''' <summary>
        ''' handles the activation of the month property editbox depending on the start and end date of the budget
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Months outside the budget's date range become read-only; editable months that are
            ' empty start at 0.
            For ctr As Integer = 1 To 12
                Dim amountProp As OblaTec.BW2Browser.BusinessObjects.BusinessProperty = GetMonthAmountProperty(ctr)
                amountProp.ReadOnly = Not MonthHelper.IsMonthInPeriod(ctr, _DateFrom, _DateTo)

                If Not amountProp.ReadOnly Then
                    If amountProp.IsEmpty Then
                        amountProp.ManagedValue = 0D
                    End If
                End If
            Next ctr
        End Sub

        ''' <summary>
        ''' Reset the depending inputs
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            ' Only the five dimension fields trigger this, and the effect is that at most one of
            ' them holds a value. For example, setting the project clears the cost unit, business
            ' unit, profit center and personnel.
            If sender.Name = "FinancialAccountBudgetItem_CostUnit_ID" OrElse sender.Name = "FinancialAccountBudgetItem_BusinessUnit_Dimension_ID" OrElse sender.Name = "FinancialAccountBudgetItem_ProfitCenter_Dimension_ID" OrElse sender.Name = "FinancialAccountBudgetItem_Project_ID" OrElse sender.Name = "FinancialAccountBudgetItem_Personnel_ID" Then
                ' Change events are suppressed while the other fields are cleared, so clearing
                ' them does not re-enter this handler and wipe the field just set. The Finally
                ' block restores the previous state even if a setter throws.
                Dim _OldState As Boolean = Properties.SuppressPropertyChanged
                Try
                    Properties.SuppressPropertyChanged = True

                    If sender.Name <> "FinancialAccountBudgetItem_CostUnit_ID" Then
                        Properties("FinancialAccountBudgetItem_CostUnit_ID").ManagedValue = Nothing
                    End If
                    If sender.Name <> "FinancialAccountBudgetItem_BusinessUnit_Dimension_ID" Then
                        Properties("FinancialAccountBudgetItem_BusinessUnit_Dimension_ID").ManagedValue = Nothing
                    End If
                    If sender.Name <> "FinancialAccountBudgetItem_ProfitCenter_Dimension_ID" Then
                        Properties("FinancialAccountBudgetItem_ProfitCenter_Dimension_ID").ManagedValue = Nothing
                    End If
                    If sender.Name <> "FinancialAccountBudgetItem_Project_ID" Then
                        Properties("FinancialAccountBudgetItem_Project_ID").ManagedValue = Nothing
                    End If
                    If sender.Name <> "FinancialAccountBudgetItem_Personnel_ID" Then
                        Properties("FinancialAccountBudgetItem_Personnel_ID").ManagedValue = Nothing
                    End If
                Finally
                    Properties.SuppressPropertyChanged = _OldState
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The entered value must be a multiple of 0.05
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="NewValue"></param>
        ''' <param name="cancel"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnPropertyValidate(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)

            Select Case sender.Name
                ' An empty amount is replaced by 0 and accepted. Any other value must divide
                ' evenly by 0.05: 10.05 passes, but 10.03 leaves 0.03 and is cancelled.
                Case "FinancialAccountBudgetItem_AmountTotalCC", "FinancialAccountBudgetItem_AmountJanCC", "FinancialAccountBudgetItem_AmountFebCC", "FinancialAccountBudgetItem_AmountMarCC", "FinancialAccountBudgetItem_AmountAprCC", "FinancialAccountBudgetItem_AmountMayCC", "FinancialAccountBudgetItem_AmountJunCC", "FinancialAccountBudgetItem_AmountJulCC", "FinancialAccountBudgetItem_AmountAugCC", "FinancialAccountBudgetItem_AmountSepCC", "FinancialAccountBudgetItem_AmountOctCC", "FinancialAccountBudgetItem_AmountNovCC", "FinancialAccountBudgetItem_AmountDecCC"
                    If NewValue Is Nothing Then
                        NewValue = CDec(0)
                        Return
                    ElseIf CDec(NewValue) Mod 0.05D <> 0 Then
                        cancel = True
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' The sum must be equal to the Total amount
        ''' </summary>
        ''' <param name="Cancel"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            ' Empty months count as zero. If the total is 100 and the months add up to 99.95, the
            ' save is refused and the message shows 0.05.
            Dim _sum As Decimal = 0
            For ctr As Integer = 1 To 12
                If Not GetMonthAmountProperty(ctr).IsEmpty Then
                    _sum = _sum + CDec(GetMonthAmountProperty(ctr).ManagedValue)
                End If
            Next

            Dim _amountTotal As Decimal = CDec(Properties("FinancialAccountBudgetItem_AmountTotalCC").Value)

            If _sum <> _amountTotal Then
                Throw New BW2CancelledException(String.Format(GetCaptionByKey("FinancialAccountBudgetSumOfMonths"), (_amountTotal - _sum).ToString("F2")))
            End If

            ' The duplicate check runs only when the budget link is not a ResolveID value. It
            ' looks for other items (not this ID) of the same business object, budget and account
            ' with the same dimension combination. CLng turns an empty dimension into 0, which
            ' becomes "IS NULL".
            If Not TypeOf (Properties("FinancialAccountBudgetItem_FinancialAccountBudget_ID").Value) Is OblaTec.BW2Browser.BusinessObjects.ResolveID Then
                Dim sqlCheck As String = "SELECT COUNT(*) FROM twofFinancialAccountsBudgetsItems" _
                                              & " WHERE FinancialAccountBudgetItem_FinancialAccountBudget_ID = " & CLng(Properties("FinancialAccountBudgetItem_FinancialAccountBudget_ID").Value) _
                                              & " AND FinancialAccountBudgetItem_BOID = " & BusinessObject.ID _
                                              & " AND FinancialAccountBudgetItem_ID <> " & ID _
                                              & " AND FinancialAccountBudgetItem_FinancialAccount_ID = " & CLng(Properties("FinancialAccountBudgetItem_FinancialAccount_ID").Value) _
                                              & " AND FinancialAccountBudgetItem_CostUnit_ID " & CStr(IIf(CLng(Properties("FinancialAccountBudgetItem_CostUnit_ID").Value) <> 0, " = " & Properties("FinancialAccountBudgetItem_CostUnit_ID").Value, " IS NULL")) _
                                              & " AND FinancialAccountBudgetItem_BusinessUnit_Dimension_ID " & CStr(IIf(CLng(Properties("FinancialAccountBudgetItem_BusinessUnit_Dimension_ID").Value) <> 0, " = " & Properties("FinancialAccountBudgetItem_BusinessUnit_Dimension_ID").Value, " IS NULL")) _
                                              & " AND FinancialAccountBudgetItem_ProfitCenter_Dimension_ID " & CStr(IIf(CLng(Properties("FinancialAccountBudgetItem_ProfitCenter_Dimension_ID").Value) <> 0, " = " & Properties("FinancialAccountBudgetItem_ProfitCenter_Dimension_ID").Value, " IS NULL")) _
                                              & " AND FinancialAccountBudgetItem_Project_ID " & CStr(IIf(CLng(Properties("FinancialAccountBudgetItem_Project_ID").Value) <> 0, " = " & Properties("FinancialAccountBudgetItem_Project_ID").Value, " IS NULL")) _
                                              & " AND FinancialAccountBudgetItem_Personnel_ID " & CStr(IIf(CLng(Properties("FinancialAccountBudgetItem_Personnel_ID").Value) <> 0, " = " & Properties("FinancialAccountBudgetItem_Personnel_ID").Value, " IS NULL"))

                ' Any match cancels the save with the FinancialAccountBudgetItemExistsAlready key.
                Dim count As Integer = CInt(Portal.GetSQLValue(sqlCheck))
                If count > 0 Then
                    Throw New BW2CancelledException("FinancialAccountBudgetItemExistsAlready")
                End If
            End If

            ' The base save logic runs only after both checks have passed, because either throw
            ' leaves the method before this point.
            MyBase.OnBeforeSave(Cancel)
        End Sub

        ''' <summary>
        ''' Handles the distribute amount and the calc sum button click event
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Each button runs its action only on its own Click event.
            If sender.Name = "ButtonDistributeAmount" AndAlso e.Name = "Click" Then
                CalculateMonthBudget()
            End If
            If sender.Name = "ButtonCalcSum" AndAlso e.Name = "Click" Then
                CalculateBudgetSum()
            End If
        End Sub

        ''' <summary>
        ''' ReadOnly is reset first so the base class decides afresh. If the base leaves the item
        ''' editable, a read-only parent makes it read-only. Without a parent, any stored item (ID
        ''' not 0) becomes read-only, so only new standalone items stay editable.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            [ReadOnly] = False

            MyBase.SetReadOnly()

            If Not [ReadOnly] Then
                If Not (Parent Is Nothing) Then
                    If (Parent.ReadOnly) Then
                        [ReadOnly] = True
                        Return
                    End If
                Else
                    If (Not (ID = 0)) Then
                        [ReadOnly] = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns amount by month amount property parameter
        ''' </summary>
        ''' <param name="monthOfYear"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetMonthAmountProperty(ByVal monthOfYear As Integer) As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
            ' Month numbers outside 1 to 12 throw before any property name is built.
            If monthOfYear < 1 OrElse monthOfYear > 12 Then
                Throw New ArgumentException("monthOfYear")
            End If
            ' The MonthShort name of the number is inserted into the property name, so it must
            ' match names such as FinancialAccountBudgetItem_AmountJanCC.
            Return Properties("FinancialAccountBudgetItem_Amount" & System.Enum.GetName(GetType(MonthShort), monthOfYear) & "CC")
        End Function

        ''' <summary>
        ''' Calculates the amount for every month of the budget period
        ''' </summary>
        ''' <remarks></remarks>
        <CallableAction>
        Public Sub CalculateMonthBudget()
            ' With an empty total, no month is changed.
            If Not Properties("FinancialAccountBudgetItem_AmountTotalCC").IsEmpty Then
                Dim monthsInPeriod As Integer = 0
                For ctr As Integer = 1 To 12
                    ' Counts the months in the budget's date range; the count can never go above
                    ' 12.
                    If MonthHelper.IsMonthInPeriod(ctr, _DateFrom, _DateTo) AndAlso monthsInPeriod < 12 Then
                        monthsInPeriod = monthsInPeriod + 1
                    End If
                Next

                Dim smallestFraction As Decimal = 0.05D
                Dim remainderTwoDigits As Decimal = 0
                Dim totalValue As Decimal = CDec(Properties("FinancialAccountBudgetItem_AmountTotalCC").Value)
                Dim budgetMontlyValue As Decimal = 0

                ' For example, a total of 100 over 3 months: Divide gives 33.30 and the remainder
                ' is 100 - 99.90 = 0.10. With one month or none, that month (if any) gets the
                ' whole total.
                If monthsInPeriod > 1 Then
                    budgetMontlyValue = Divide(totalValue, CDec(monthsInPeriod), smallestFraction)
                    remainderTwoDigits = totalValue - monthsInPeriod * budgetMontlyValue
                Else
                    budgetMontlyValue = totalValue
                End If

                For ctr As Integer = 1 To 12
                    If MonthHelper.IsMonthInPeriod(ctr, _DateFrom, _DateTo) Then
                        Dim amount As Decimal = budgetMontlyValue

                        ' The remainder is paid out one 0.05 step at a time to the earliest months
                        ' in the period. In the example, the months get 33.35, 33.35 and 33.30,
                        ' which add up to 100.
                        If remainderTwoDigits > 0 Then
                            remainderTwoDigits = remainderTwoDigits - smallestFraction
                            amount = amount + smallestFraction
                        End If

                        GetMonthAmountProperty(ctr).ManagedValue = amount
                    End If
                Next ctr
            End If
        End Sub

        ''' <summary>
        ''' Rounds the quotient down to a multiple of smallestFraction. Both a zero divisor and a
        ''' zero fraction throw.
        ''' </summary>
        Public Shared Function Divide(dividend As Decimal, divisor As Decimal, smallestFraction As Decimal) As Decimal
            If divisor = 0 Then
                Throw New InvalidOperationException("Error on devide: Divisor must not be zero.")
            End If

            If smallestFraction = 0 Then
                Throw New InvalidOperationException("Error on devide: Smallest fraction must not be zero.")
            End If

            ' The whole part and the fractional part are split with Math.Floor, so negative
            ' results round toward minus infinity. For example, -10 / 3 with 0.05 gives -4 + 0.65
            ' = -3.35.
            Dim headquotient As Decimal = dividend / divisor
            Dim quotientLeft As Decimal = Math.Floor(headquotient)
            Dim quotientRest As Decimal = headquotient - quotientLeft

            ' For a fraction of 0.05 this gives 20, so the fraction is cut to whole twentieths.
            Dim rocalc As Decimal = 1D / smallestFraction

            quotientRest = Math.Floor(rocalc * quotientRest) / rocalc

            Return quotientLeft + quotientRest
        End Function

        ''' <summary>
        ''' Calculates the total amount by the sum of the months amount
        ''' </summary>
        ''' <remarks></remarks>
        <CallableAction>
        Public Sub CalculateBudgetSum()
            ' Empty months count as zero, and writing the sum into the total makes the equality
            ' check in OnBeforeSave pass.
            Dim _sum As Decimal = 0
            For ctr As Integer = 1 To 12
                If Not GetMonthAmountProperty(ctr).IsEmpty Then
                    _sum = _sum + CDec(GetMonthAmountProperty(ctr).ManagedValue)
                End If
            Next

            Properties("FinancialAccountBudgetItem_AmountTotalCC").ManagedValue = _sum
        End Sub

    End Class
End Namespace
