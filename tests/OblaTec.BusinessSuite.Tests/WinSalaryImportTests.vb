Imports System.IO
Imports System.Reflection
Imports OblaTec.BusinessSuite.Financials

''' <summary>
''' The salary import reads the export file (semicolon CSV through the LumenWorks reader) record by
''' record and refuses a file it cannot book as one compound document, before anything is created:
''' ImportWinSalary.ImportCompoundTransactions, as its Proceed button runs it.
''' </summary>
Public Class WinSalaryImportTests

    ''' <summary>
    ''' Runs ImportCompoundTransactions on a new session in which cost unit K100 has id 5 and
    ''' employee 17 is assigned to it. The records are written as the lines of a temporary file, and
    ''' the function returns what the import threw, or Nothing.
    ''' </summary>
    Private Shared Function Import(ByVal text As String, ParamArray records As String()) As Exception
        Dim portal = LoggedInPortal.Begin()
        LoggedInPortal.Rows("FROM terpCostUnits", "CostUnit_Code, CostUnit_ID", "K100", 5L)
        LoggedInPortal.Rows("FROM terpSalaryEmployeeCostUnits", "SalaryEmployeeCostUnit_EmployeeNumber, SalaryEmployeeCostUnit_CostUnit_ID", 17, 5L)
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, records)
        Dim dialog = LoggedInPortal.OpenedItem(GetType(ImportWinSalary), 1, 0)
        Dim run = GetType(ImportWinSalary).GetMethod("ImportCompoundTransactions", BindingFlags.NonPublic Or BindingFlags.Instance)
        Try
            Using dbs = portal.CreateTransactionalDBScript()
                run.Invoke(dialog, {dbs, file, 10L, 11L, Date.Today, text})
            End Using
            Return Nothing
        Catch ex As TargetInvocationException
            Return ex.InnerException
        Finally
            ' The temporary file is deleted on success and failure alike.
            IO.File.Delete(file)
        End Try
    End Function

    <Fact>
    Public Sub AFileInTwoCurrenciesOrAtTwoRatesIsRefused()
        ' The first case puts CHF beside EUR. In the second case both records are CHF, but their
        ' tenth fields are 1 and 1.5.
        Assert.Equal("WinSalaryImportDifferentCurrencies", Import("Salaries 12", "5000;1020;31.12.2026;;1;Salary;CHF;100.00;100.00;1;K100;;17", "5000;1020;31.12.2026;;2;Salary;EUR;100.00;95.00;1;;;17").Message)
        Assert.Equal("WinSalaryImportDifferentRates", Import("Salaries 12", "5000;1020;31.12.2026;;1;Salary;CHF;100.00;100.00;1;;;", "5000;1020;31.12.2026;;2;Salary;CHF;100.00;100.00;1.5;;;").Message)
    End Sub

    <Fact>
    Public Sub ATextIsNeededBeforeTheFileIsRead()
        Assert.IsType(Of ArgumentException)(Import("", "5000;1020;31.12.2026;;1;Salary;CHF;100.00;100.00;1;;;"))
        ' No statement is recorded for this run.
        Assert.Empty(LoggedInPortal.Statements)
    End Sub
End Class
