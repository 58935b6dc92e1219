' Prepares data for service reports. The master table always ends up with at least one row, and
' every master row carries the base currency id. Each detail row gets a date-only copy of its
' service start time. _ServiceBaseReport only forwards the report engine to ReportBase.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business


Namespace Reports.ActiveReport.Reports.Services

    Public Class _ServiceBaseReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class

    Public Class DataServiceBaseReport
        Inherits DataBinder

        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Overridden with an empty body, so the base class's before-get-data step does not run for
        ''' this binder.
        ''' </summary>
        Protected Overrides Sub OnBeforeGetData()
        End Sub

        Protected Overrides Sub OnGettingData()
            MyBase.OnGettingData()

            ' A missing table, or an empty result, is replaced by one empty row so that the report
            ' still has a Base_Currency_ID value to show.
            If Me.TableMaster Is Nothing Then Me.TableMaster = New Table()

            If Not Me.TableMaster.Columns.Exists("Base_Currency_ID") Then
                Me.TableMaster.Columns.Add("Base_Currency_ID", DataTypeEnum.tLong)
            End If
            If Me.TableMaster.RowCount = 0 Then Me.TableMaster.Rows.Add(1)
            For row As Int32 = 0 To Me.TableMaster.RowCount - 1
                ' Every master row gets the same base currency id from the calculator factory.
                Me.TableMaster.SetValue(row, "Base_Currency_ID", CurrencyCalculatorFactory.Instance.BaseCurrency.Id)
            Next

        End Sub

        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()
            If Me.TableDetail.Columns.Exists("Service_DateStart") Then
                Dim dateStartColumnIndex As Int32 = Me.TableDetail.Columns.Column("Service_DateStart").Index
                Dim dateStartWithoutTimeColumnIndex As Int32 = 0
                If Me.TableDetail.Columns.Exists("Service_DateStart_Date") Then
                    dateStartWithoutTimeColumnIndex = Me.TableDetail.Columns.Column("Service_DateStart_Date").Index
                Else
                    dateStartWithoutTimeColumnIndex = Me.TableDetail.Columns.Add("Service_DateStart_Date", DataTypeEnum.tDate).Index
                End If
                For row As Int32 = 0 To Me.TableDetail.RowCount - 1
                    ' .Date drops the time of day, so services that start at different times on
                    ' the same day carry equal values in Service_DateStart_Date.
                    Me.TableDetail.SetValue(row, dateStartWithoutTimeColumnIndex, CDate(Me.TableDetail.GetValue(row, dateStartColumnIndex)).[Date])
                Next
            End If
        End Sub

    End Class

End Namespace
