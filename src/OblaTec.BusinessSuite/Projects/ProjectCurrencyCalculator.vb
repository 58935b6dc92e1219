' Converts amounts from any currency into one project's currency using the project's currency id,
' company id and two rates given at construction. Amounts already in the project currency pass
' through unchanged. Amounts in the company currency use the input rate, and amounts in the base
' currency use the project rate. Any other currency goes through the shared
' CurrencyCalculatorFactory conversion for the project company.
Imports Nortavex.Business

Namespace Projects
Public Class ProjectCurrencyCalculator
    ''' <summary>
    ''' A zero id or a zero rate means "not set". ConvertToProjectCurrency throws
    ''' InvalidOperationException only when the branch it takes needs that value.
    ''' </summary>
    Private m_ProjectCurrencyId As Int64
    Private m_ProjectCompanyId As Int64
    Private m_ProjectCurrencyRate As Decimal
    Private m_ProjectInputCurrencyRate As Decimal

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="currencyId">Project Currency</param>
    ''' <param name="companyId">Project Company</param>
    ''' <param name="rate">Project Rate</param>
    ''' <param name="inputRate">Project Input Rate</param>
    Public Sub New(ByVal currencyId As Int64, _
                   ByVal companyId As Int64, _
                   ByVal rate As Decimal, ByVal inputRate As Decimal)
        m_ProjectCurrencyId = currencyId
        m_ProjectCompanyId = companyId
        m_ProjectCurrencyRate = rate
        m_ProjectInputCurrencyRate = inputRate
    End Sub

    ''' <summary>
    ''' Convert given amount from given currency to the project currency
    ''' </summary>
    ''' <param name="amount">The amount to convert</param>
    ''' <param name="fromCurrencyId">The currency to convert from</param>
    ''' <returns>The amount converted to currency of the project given in the constructor</returns>
    Public Function ConvertToProjectCurrency(ByVal amount As Decimal, ByVal fromCurrencyId As Int64) As Decimal
        ' The project currency is checked before the same-currency shortcut, so a zero project
        ' currency always throws.
        If m_ProjectCurrencyId = 0 Then
            Throw New InvalidOperationException("Project currency should be initialized in order to convert amounts to project currency")
        End If
        ' Same currency returns the amount as is, so company and rates are not needed here.
        If fromCurrencyId = m_ProjectCurrencyId Then
            Return amount
        End If

        If m_ProjectCompanyId = 0 Then
            Throw New InvalidOperationException("Project company should be initialized in order to convert amounts to project currency")
        End If

        ' The company currency is tested before the base currency. If the company currency is also
        ' the base currency, the input rate is used, not the project rate.
        If fromCurrencyId = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(m_ProjectCompanyId).Id Then
            If m_ProjectInputCurrencyRate = Decimal.Zero Then
                Throw New InvalidOperationException("Project currency input rate should be initialized in order to convert amounts to project currency")
            End If
            ' The factor passed is the reciprocal of the input rate. For example, an input rate of
            ' 4 passes 0.25.
            Return CurrencyCalculatorFactory.Instance.ChangeUsingRate(amount, fromCurrencyId, m_ProjectCurrencyId, Decimal.One / m_ProjectInputCurrencyRate)
        ElseIf fromCurrencyId = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
            If m_ProjectCurrencyRate = Decimal.Zero Then
                Throw New InvalidOperationException("Project currency rate should be initialized in order to convert amounts to project currency")
            End If
            ' Same pattern with the project rate: a rate of 2 passes 0.5.
            Return CurrencyCalculatorFactory.Instance.ChangeUsingRate(amount, fromCurrencyId, m_ProjectCurrencyId, Decimal.One / m_ProjectCurrencyRate)
        Else
            ' Neither company nor base currency, so the factory's rate lookup for the project
            ' company decides.
            Return CurrencyCalculatorFactory.Instance.Change(amount, fromCurrencyId, m_ProjectCurrencyId, m_ProjectCompanyId)
        End If
    End Function

End Class
End Namespace
