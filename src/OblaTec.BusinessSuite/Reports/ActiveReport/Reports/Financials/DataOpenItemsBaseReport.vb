Option Compare Text
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Shared

Namespace Reports.ActiveReport.Reports.Financials
    ''' <summary>
    ''' Base for open-item reports: subclasses supply the amounts and decide the balance side, and
    ''' this class adds runtime columns and splits each row's amounts into a credit and a debit
    ''' column of opposite sign.
    ''' </summary>
    Public MustInherit Class DataOpenItemsBaseReport
        Inherits DataBinder

        ''' <summary>
        ''' Column indexes into the second dimension of DebitCreditRuntimeFieldPairs; the first
        ''' dimension is matched position by position with the array returned by GetAmounts.
        ''' </summary>
        Protected Const CreditFieldIndex As Integer = 0
        Protected Const DebitFieldIndex As Integer = 1

        ''' <summary>
        ''' The 2 dimension array which indicates the pair of fields (one debit and one credit)
        ''' </summary>
        ''' <remarks>The second dimension is the size of 2 arrays, one per debit field and the other one per credit field, so all values are explicitely
        ''' listed in the array.</remarks>
        Protected MustOverride ReadOnly Property DebitCreditRuntimeFieldPairs As String(,)

        Protected MustOverride ReadOnly Property AccountingSideField As String

        ''' <summary>
        ''' The returned array must not be longer than the first dimension of
        ''' DebitCreditRuntimeFieldPairs, because amounts(i) is written to pair row i.
        ''' </summary>
        Protected MustOverride Function GetAmounts(tbDetails As BW2Browser.Tools.Table, index As Integer) As Decimal()
        Protected MustOverride Function ShouldInvertAmounts(tbDetails As BW2Browser.Tools.Table, index As Integer) As Boolean

        Protected MustOverride Function IsDebitBalance(tbDetails As BW2Browser.Tools.Table, index As Integer) As Boolean

        Protected MustOverride Function IsCreditBalance(tbDetails As BW2Browser.Tools.Table, index As Integer) As Boolean

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The OnAfterGetData event is fired just after the table is created, filled with data and properties are set
        ''' </summary>
        ''' <remarks>All masters fields dimensions must be added here, so the report can view them and use them
        ''' <P>You also have the possibility to modify, delete and or add entries in the table. However, the table
        ''' MUST be filled with at least TableMasterFields and TableMaster tables. In the other case, the report 
        ''' cannot be lauched.</P></remarks>
        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()

            ' For Each over a two-dimensional array visits every element, so both the credit and
            ' the debit name of every pair become Currency columns; existing columns are kept as
            ' they are.
            For Each fldName In DebitCreditRuntimeFieldPairs
                If Not TableDetail.Columns.Exists(fldName) Then
                    TableDetail.Columns.Add(fldName, DataTypeEnum.tDecimal)
                End If
            Next

            If Not TableDetail.Columns.Exists(AccountingSideField) Then
                TableDetail.Columns.Add(AccountingSideField, DataTypeEnum.tInteger)
            End If

            ' A row for which neither IsDebitBalance nor IsCreditBalance is true gets no pair
            ' values and no accounting side.
            For index As Integer = 0 To TableDetail.RowCount - 1
                Dim amounts As Decimal()
                amounts = GetAmounts(TableDetail, index)
                ' Inversion happens before the side is chosen, so an amount of 120 is handled as
                ' -120 by whichever branch follows.
                If ShouldInvertAmounts(TableDetail, index) Then
                    For i = 0 To amounts.Length - 1
                        amounts(i) = -amounts(i)
                    Next
                End If

                ' The debit check comes first, so a row that satisfies both checks is treated as
                ' debit.
                If IsDebitBalance(TableDetail, index) Then
                    'the detail is for a DEBIT account and the balance is a DEBIT balance. So the invoice was not paid. We add the balance to the debit side for auto balancing
                    For i = 0 To amounts.Length - 1
                        ' Both columns of a pair always hold opposite values, e.g. 120 gives
                        ' credit -120 and debit 120, so adding the two columns yields zero.
                        TableDetail.SetValue(index, DebitCreditRuntimeFieldPairs(i, CreditFieldIndex), -amounts(i)) 'credit(ve buchungs)seite leer
                        TableDetail.SetValue(index, DebitCreditRuntimeFieldPairs(i, DebitFieldIndex), amounts(i))  'Debit(bare)seite
                    Next
                    ' Accounting side 0 marks a debit balance, 1 a credit balance.
                    TableDetail.SetValue(index, AccountingSideField, 0)
                    'debit balance and the account is a credit account: we add the balance to the credit page for balancing purpose
                ElseIf IsCreditBalance(TableDetail, index) Then
                    For i = 0 To amounts.Length - 1
                        TableDetail.SetValue(index, DebitCreditRuntimeFieldPairs(i, CreditFieldIndex), amounts(i))
                        TableDetail.SetValue(index, DebitCreditRuntimeFieldPairs(i, DebitFieldIndex), -amounts(i))
                    Next
                    TableDetail.SetValue(index, AccountingSideField, 1)
                End If
            Next

            If Not TableMaster.Columns.Exists("Runtime_DatePer") Then
                TableMaster.Columns.Add("Runtime_DatePer", DataTypeEnum.tDate)
            End If

            If Not TableMaster.Columns.Exists("Runtime_DatePaymentPer") Then
                TableMaster.Columns.Add("Runtime_DatePaymentPer", DataTypeEnum.tDate)
            End If

            If Not TableMaster.Columns.Exists("Runtime_Company_Name") Then
                TableMaster.Columns.Add("Runtime_Company_Name", DataTypeEnum.tString)
            End If

            ' Runtime values are written to the first master row only; an empty master table gets
            ' none.
            If TableMaster.RowCount > 0 Then
                TableMaster.SetValue(0, "Runtime_DatePer", CType(Me.ReportEngine.RuntimeProperties("Runtime_DatePer"), Date).Date)
                TableMaster.SetValue(0, "Runtime_DatePaymentPer", CType(Me.ReportEngine.RuntimeProperties("Runtime_DatePaymentPer"), Date).Date)
                TableMaster.SetValue(0, "Runtime_Company_Name", Me.ReportEngine.GetItemTextMedium(CLng(Me.ReportEngine.RuntimeProperties("Runtime_Company_ID"))))
            End If

        End Sub

        ''' <summary>
        ''' The OnGettingSQL event is fired just before MasterQuery and DetailQuery are perfomed. This is the best 
        ''' place to make some changes in the SQL statement before it is being executed
        ''' </summary>
        ''' <remarks>NOTE: You can alternatively modify the value of MasterQuery and/or DetailQuery before the
        ''' current report data are loaded into TableDetail and TableMaster tables.</remarks>
        Protected Overrides Sub OnGettingSQL()
            ' Placeholders are replaced as plain text before the queries run, so the company ID
            ' must be present in the runtime properties at this point.
            SQLMaster = Replace(SQLMaster, "[{ReportCompanyID}]", Me.ReportEngine.RuntimeProperties("Runtime_Company_ID"))
            SQLDetail = Replace(SQLDetail, "[{ReportCompanyID}]", Me.ReportEngine.RuntimeProperties("Runtime_Company_ID"))
            'In Redmond the RIGHT SQL language is american (US Server) dates format
            SQLDetail = Replace(SQLDetail, "[{ReportDatePer}]", BusinessProperty.GetTimeStamp(CType(Me.ReportEngine.RuntimeProperties("Runtime_DatePer"), DateTime).Date, DateFormat.ShortDate))
            ' Only the date part is used, formatted through GetTimeStamp for both queries.
            SQLMaster = Replace(SQLMaster, "[{ReportDatePer}]", BusinessProperty.GetTimeStamp(CType(Me.ReportEngine.RuntimeProperties("Runtime_DatePer"), DateTime).Date, DateFormat.ShortDate))
            ' The payment date is optional: without it the detail placeholder becomes the SQL
            ' literal NULL, so the detail query must accept NULL there. The master query never
            ' gets this placeholder replaced and must not contain it.
            If Me.ReportEngine.RuntimeProperties("Runtime_DatePaymentPer") IsNot Nothing Then
                SQLDetail = Replace(SQLDetail, "[{ReportDatePaymentPer}]", BusinessProperty.GetTimeStamp(CType(Me.ReportEngine.RuntimeProperties("Runtime_DatePaymentPer"), DateTime).Date, DateFormat.ShortDate))
            Else
                SQLDetail = Replace(SQLDetail, "[{ReportDatePaymentPer}]", "NULL")
            End If

        End Sub

    End Class
End Namespace
