' Budget line for a construction project. It turns off purchase support, takes its date range from
' the parent project, and recalculates amounts when the discount amount changes. Recalculation
' derives the amount, discount and total in document currency and in base currency through the
' currency rate.
Imports Nortavex.Business
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Financials.Budgets

    Public Class BudgetConstructionProject
        Inherits BudgetProject

        ''' <summary>
        ''' Re-entrancy guard. UpdateAmount writes properties such as Budget_DiscountPercent, whose
        ''' change handling could call UpdateAmount again.
        ''' </summary>
        Private m_UpdateingAmount As Boolean = False

#Region "Public"

#Region "Initializing"

        Protected Overrides ReadOnly Property SupportsPurchase As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Nothing is recalculated while sub-requests are suppressed.
            If Not Me.SuppressSubRequests Then
                Select Case sender.Name
                    Case "Budget_DiscountAmount"
                        Me.UpdateAmount()
                End Select
            End If
        End Sub

        Protected Overrides Sub SetDefaultValues()
            MyBase.SetDefaultValues()
            ' Without a parent project, the dates keep the base class defaults.
            If Me.Parent IsNot Nothing Then
                Me.Properties("Budget_DateFrom").Value = Me.Parent.Properties("Project_DateStart").Value
                Me.Properties("Budget_DateTo").Value = Me.Parent.Properties("Project_DateEnd").Value
            End If
        End Sub

        ''' <summary>
        ''' Worked example: quantity 10 and price 25 give 250, and price dimension 100 gives 2.5. A
        ''' percent of 10 with no discount amount gives a discount of 0.25 and a total of 2.25. A
        ''' currency rate of 2 gives base amounts of 5 and 4.5.
        ''' </summary>
        Protected Overrides Sub UpdateAmount(Optional ByVal Prefix As String = "")
            If Not m_UpdateingAmount Then
                Try
                    m_UpdateingAmount = True
                    Dim Amount As Decimal = CDec(Me.Properties("Budget_Quantity").Value) * CDec(Me.Properties("Budget_Prize").Value)

                    Dim PrizeDim As Decimal = Me.Properties("Budget_PrizeDimension").Value
                    ' A zero or negative price dimension leaves the amount undivided and
                    ' unrounded.
                    If PrizeDim > 0 Then
                        Amount = Math.Round(Amount / PrizeDim, 2)
                    End If

                    Dim Discount As Decimal = Me.Properties("Budget_DiscountAmount").Value
                    Dim AmountTotal As Decimal

                    If Discount = 0 Then
                        Dim DiscountPercent As Decimal = Me.Properties("Budget_DiscountPercent").Value
                        If DiscountPercent <> 0 Then
                            Discount = Math.Round(((Amount * DiscountPercent) / 100), 2)
                        End If
                    Else
                        ' A nonzero discount amount takes precedence, and the percent is reset to
                        ' 0. The percent stays read-only while the amount is positive.
                        Me.Properties("Budget_DiscountPercent").Value = 0L
                    End If

                    Me.Properties("Budget_DiscountPercent").ReadOnly = CDec(Me.Properties("Budget_DiscountAmount").Value) > 0


                    AmountTotal = Math.Round(Amount - Discount, 2)
                    Me.Properties("Budget_Amount").ManagedValue = Amount
                    Me.Properties("Budget_DiscountAmountTotal").ManagedValue = AmountTotal

                    ' Compute the values in BC
                    Dim CurrRate As Decimal = Me.Properties("Budget_CurrencyRate").Value
                    Me.Properties("Budget_AmountBC").ManagedValue = Math.Round(CurrRate * Amount, 2)
                    Me.Properties("Budget_DiscountAmountTotalBC").ManagedValue = Math.Round(CurrRate * AmountTotal, 2)
                Finally
                    ' Resetting in Finally keeps an exception from disabling every later
                    ' recalculation.
                    m_UpdateingAmount = False
                End Try
            End If
        End Sub

#End Region

#End Region


    End Class

End Namespace
