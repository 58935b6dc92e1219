' Prepares and post-processes the inventory report's data. OnGettingSQL reads the warehouse,
' company, site and end date from the report engine's runtime properties and writes them into
' bracketed placeholders in both the master and the detail SQL. After loading, OnAfterGetData
' zeroes the quantity and amount columns of the detail rows when the filter's stock flag is False.
' Missing properties fall back to 0, today, or the user's own company.
Option Compare Text

Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Reports
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Reports

Namespace Products.Reports


  Public Class InventoryDataBinder
    Inherits ActiveReport.DataBinder

    Protected Overrides Sub OnGettingSQL()
      MyBase.OnGettingSQL()

      ' Each ID defaults to 0 when its runtime property is absent, so its placeholder becomes "0".
      Dim Warehouse_ID As Long = 0
      If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Warehouse_ID") Then
        Warehouse_ID = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Warehouse_ID"))
      End If
      Dim Company_ID As Long = 0
      If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then
        Company_ID = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID"))
      End If
      Dim CompanySite_ID As Long = 0
      If ReportEngine.RuntimeProperties.ContainsKey("Runtime_CompanySite_ID") Then
        CompanySite_ID = CLng(ReportEngine.RuntimeProperties.Item("Runtime_CompanySite_ID"))
      End If
      ' The end date is filled in only when the base binder reports no date restriction; otherwise
      ' the placeholder is left untouched. Using .Date drops the time of day, so an afternoon
      ' timestamp becomes midnight of the same day.
      If Not Me.HasDateRestriction Then
        Dim ReportDateUntil As DateTime = DateTime.Today
        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_EndDate") Then
          ReportDateUntil = CDate(ReportEngine.RuntimeProperties.Item("Runtime_EndDate"))
        End If
        SQLDetail = Replace(SQLDetail, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(ReportDateUntil.Date, Microsoft.VisualBasic.DateFormat.ShortDate))
        SQLMaster = Replace(SQLMaster, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(ReportDateUntil.Date, Microsoft.VisualBasic.DateFormat.ShortDate))
      End If

      ' When no company is supplied, the current user's personnel company is used instead. If
      ' reading it fails, assigning Nothing gives the Long the value 0, so "[{Company_ID}]"
      ' becomes "0".
      If Company_ID = 0 Then
        Try
          Company_ID = CLng(Me.m_RE.Portal.User.GetPropertyValue("Personnel_Company_ID"))
        Catch
          Company_ID = Nothing
        End Try
      End If

      ' Master and detail SQL receive identical values, so both queries filter on the same
      ' warehouse, company and site.
      SQLDetail = Replace(SQLDetail, "[{Warehouse_ID}]", Warehouse_ID.ToString)
      SQLMaster = Replace(SQLMaster, "[{Warehouse_ID}]", Warehouse_ID.ToString)

      SQLDetail = Replace(SQLDetail, "[{Company_ID}]", Company_ID.ToString)
      SQLMaster = Replace(SQLMaster, "[{Company_ID}]", Company_ID.ToString)

      SQLDetail = Replace(SQLDetail, "[{CompanySite_ID}]", CompanySite_ID.ToString)
      SQLMaster = Replace(SQLMaster, "[{CompanySite_ID}]", CompanySite_ID.ToString)


    End Sub 'OnGettingSQL

    Protected Overrides Sub OnAfterGetData()
      MyBase.OnAfterGetData()

      ' If the flag is absent, values are kept; only an explicit False zeroes them.
      If ReportEngine.RuntimeProperties.ContainsKey("Runtime_ShowItemsOnStockInReport") Then
        If Not CBool(ReportEngine.RuntimeProperties.Item("Runtime_ShowItemsOnStockInReport")) Then
          If Me.TableDetail IsNot Nothing Then
            If Me.TableDetail.RowCount > 0 Then
              Dim alColumns As New List(Of String)
              ' Only columns that exist in the detail table are collected, so SetValue is never
              ' called on a missing column. For example, if only Quantity exists, TotalAmountBC is
              ' skipped.
              For Each columnName As String In {"Quantity", "TotalAmountBC"}
                If Me.TableDetail.Columns.Exists(columnName) Then
                  alColumns.Add(columnName)
                End If
              Next
              For iRow As Integer = 0 To Me.TableDetail.RowCount - 1
                For Each columnName As String In alColumns
                  ' Rows stay in the report; only their values become decimal zero.
                  Me.TableDetail.SetValue(iRow, columnName, 0D)
                Next
              Next
            End If
          End If
        End If
      End If


    End Sub 'OnAfterGetData

  End Class 'InventoryDataBinder

End Namespace
