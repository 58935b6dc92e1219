' Two data binders for project reports prepare their tables. During retrieval, each one puts the
' base currency id into every master row, creating a master table and one row if none exist. After
' retrieval, each one adds a date-only Service_DateStart_Date column taken from Service_DateStart.
' DataProjectBaseReport also registers a BW2WBSCode detail field. Outside design mode it computes
' WBS codes from the task id, parent and node order, then sorts the detail before the date step;
' in design mode it only makes sure that column exists. _ProjectBaseReport only passes the engine
' to ReportBase.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports OblaTec.BW2Global.Data
Imports OblaTec.BW2Browser.DataSource
Imports System.ComponentModel
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BusinessSuite.Activities
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Projects
Public Class DataProjectServiceSubreport
    Inherits DataBinder

    Protected Overrides Sub OnGettingData()
        ' A master table is created when the query produced none, so that the currency field can
        ' still be bound.
        If Me.TableMaster Is Nothing Then Me.TableMaster = New Table 'via runtime
        If Not Me.TableMaster.Columns.Exists("Base_Currency_ID") Then Me.TableMaster.Columns.Add("Base_Currency_ID", DataTypeEnum.tString)
        ' A single empty row gives the currency value somewhere to land; when the query already
        ' returned rows, none is added.
        If Me.TableMaster.RowCount = 0 Then Me.TableMaster.Rows.Add(1)
        For iRow = 0 To Me.TableMaster.RowCount - 1
            ' Every master row gets the same id, read from the factory's base currency.
            Me.TableMaster.SetValue(iRow, "Base_Currency_ID", CurrencyCalculatorFactory.Instance.BaseCurrency.Id)
        Next
    End Sub

    Protected Overrides Sub OnAfterGetData()
        If Me.TableDetail.Columns.Exists("Service_DateStart") Then
            ' The source index is fetched once so that the row loop below works by index rather
            ' than by name.
            Dim serviceDateStartColIdx As Integer = Me.TableDetail.Columns.Column("Service_DateStart").Index
            Dim serviceDateStartDateColIdx As Integer = 0
            If Me.TableDetail.Columns.Exists("Service_DateStart_Date") Then
                ' An existing target column is reused; otherwise Columns.Add creates it and its
                ' Index is taken from the returned column.
                serviceDateStartDateColIdx = Me.TableDetail.Columns.Column("Service_DateStart_Date").Index
            Else
                serviceDateStartDateColIdx = Me.TableDetail.Columns.Add("Service_DateStart_Date", DataTypeEnum.tDate).Index
            End If

            For rowIdx = 0 To Me.TableDetail.RowCount - 1
                ' CDate followed by .Date drops the time part: a start of 14:30 on a given day is
                ' stored as midnight of that same day.
                Me.TableDetail.SetValue(rowIdx, serviceDateStartDateColIdx, CDate(Me.TableDetail.GetValue(rowIdx, serviceDateStartColIdx)).Date)
            Next
        End If
    End Sub
End Class

Public Class _ProjectBaseReport
	Inherits ReportBase
	Public Sub New(R As ReportEngine)
		MyBase.New(R)
	End Sub
End Class

Public Class DataProjectBaseReport
	Inherits DataBinder
    Protected Overrides Sub OnAfterAddDataFields()
        MyBase.OnAfterAddDataFields()

        ' Registered as a detail field so that layouts can bind to BW2WBSCode even though its
        ' value is produced at runtime.
        Me.AddDataField(DataBinder.SQLType.Detail, "BW2WBSCode", "", Nothing)
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so whatever the base class does before fetching data is
    ''' skipped for this binder.
    ''' </summary>
    Protected Overrides Sub OnBeforeGetData()
    End Sub

	Protected Overrides Sub OnGettingData()
        If Me.TableMaster Is Nothing Then Me.TableMaster = New Table 'via runtime
        If Not Me.TableMaster.Columns.Exists("Base_Currency_ID") Then Me.TableMaster.Columns.Add("Base_Currency_ID", DataTypeEnum.tString)
        If Me.TableMaster.RowCount = 0 Then Me.TableMaster.Rows.Add(1)
        For iRow = 0 To Me.TableMaster.RowCount - 1
            Me.TableMaster.SetValue(iRow, "Base_Currency_ID", CurrencyCalculatorFactory.Instance.BaseCurrency.Id)
        Next
    End Sub

    Protected Overrides Sub OnAfterGetData()
        ' With no detail rows the method stops here, so BW2WBSCode is not added in design mode in
        ' that case.
        If Me.TableDetail.RowCount = 0 Then
            Return
        End If

        If Me.ReportEngine.InDesignMode Then
            'BW2WBSCode will not have the correct WBS code value during design mode while the actual WBS code value to be generated at runtime
            'in order to preserve existing report layout (i.e. custom page break configurations), we must ensure that BW2WBSCode will always be available in this table
            If Not Me.TableDetail.Columns.Exists("BW2WBSCode") Then
                Me.TableDetail.Columns.Add("BW2WBSCode", DataTypeEnum.tString)
            End If

            Return
        End If

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'DO NOT COMPUTE THE SUM AT RUNTIME UNLESS ITS ABSOLUTELY NECESSARY....
        'use Designer SQL editor to make appropriate changes so as to compute the SUM at the discretion of SQL layer....
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

		TableUtilities.UpdateWBSCode(Me.TableDetail, "ProjectTask_ID", "ProjectTask_Parent_ProjectTask_ID", "ProjectTask_NodeOrder")
        ' Sorting comes after the WBS update so that the order reflects the freshly computed
        ' codes.
        TableUtilities.SortByBW2Order(Me.TableDetail)

        If Me.TableDetail.Columns.Exists("Service_DateStart") Then
            Dim serviceDateStartColIdx As Integer = Me.TableDetail.Columns.Column("Service_DateStart").Index
            Dim serviceDateStartDateColIdx As Integer = 0
            If Me.TableDetail.Columns.Exists("Service_DateStart_Date") Then
                serviceDateStartDateColIdx = Me.TableDetail.Columns.Column("Service_DateStart_Date").Index
            Else
                ' Same date-only derivation as in DataProjectServiceSubreport, applied after
                ' sorting, so every row, whatever its position, gets its value.
                serviceDateStartDateColIdx = Me.TableDetail.Columns.Add("Service_DateStart_Date", DataTypeEnum.tDate).Index
            End If

            For rowIdx = 0 To Me.TableDetail.RowCount - 1
                Me.TableDetail.SetValue(rowIdx, serviceDateStartDateColIdx, CDate(Me.TableDetail.GetValue(rowIdx, serviceDateStartColIdx)).Date)
            Next
        End If
	End Sub

End Class
End Namespace
