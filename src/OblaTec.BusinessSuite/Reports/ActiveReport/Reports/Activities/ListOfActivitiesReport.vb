' Lists the open activities assigned to the signed-in user. The master query returns that user's
' personnel row together with the database's current date. The detail query returns assigned,
' non-participant activities whose status is among the active status dimensions, optionally
' bounded by runtime From/To dates read from the business item. Those dates are registered as
' master data fields before the fetch and written into the master table after it, so the layout
' can show them.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global.BusinessObjects
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Reports.Activities
    Public Class ListOfActivitiesReport
        Inherits ReportBase


        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class

    Public Class DataListOfActivitiesReport
        Inherits DataBinder

        ''' <summary>
        ''' Builds the date filter before both queries are set; each bound is added only if its
        ''' property exists and holds a real date.
        ''' </summary>
        Protected Overrides Sub OnInit()
            Dim strActivityFilter As String = ""
            If ReportEngine.BusinessItem.Properties.Exists("Runtime_DateFrom") Then
                ' A Nothing Date is DateTime.MinValue, so this comparison skips an unset date.
                If CDate(ReportEngine.BusinessItem.Properties("Runtime_DateFrom").Value).Date > Nothing Then
                    ' An activity is in range when its end date, or its start date if the end is
                    ' null, is on or after the From date.
                    strActivityFilter = " And COALESCE(Activity_DateEnd, Activity_DateStart) >= " & BusinessProperty.GetTimeStamp(CDate(ReportEngine.BusinessItem.Properties("Runtime_DateFrom").Value).Date, DateFormat.ShortDate)
                End If
            End If
            If ReportEngine.BusinessItem.Properties.Exists("Runtime_DateTo") Then
                If CDate(ReportEngine.BusinessItem.Properties("Runtime_DateTo").Value).Date > Nothing Then
                    ' Subtracting 1 from a SQL Server datetime removes one day. With To on the
                    ' 10th, a start at 14:00 on the 10th becomes 14:00 on the 9th, which is below
                    ' the 10th and is kept. A start at 00:00 on the 11th becomes the 10th, which
                    ' is not below it and is dropped.
                    strActivityFilter &= " AND Activity_DateStart -1<" & BusinessProperty.GetTimeStamp(CDate(ReportEngine.BusinessItem.Properties("Runtime_DateTo").Value).Date, DateFormat.ShortDate)
                End If
            End If
            ' The portal user's ID is used directly as the Personnel_ID in both queries.
            Dim CurrentPersonnelID As Long = Me.ReportEngine.Portal.User.ID
            SQLMaster = "SELECT *, getdate() AS RuntimeCurrentDate FROM terpPersonnels WHERE Personnel_ID=" & CurrentPersonnelID
            ' Every detail row carries a constant 1 in Dimension_CustomBit01. Status ids come
            ' through the [{GetDimensionIds(activitystatusactive)}] token.
            SQLDetail = "SELECT terpActivities.*, terpActivities2.*, 1 AS Dimension_CustomBit01 FROM terpActivities " &
                        " INNER JOIN terpActivities2 ON Activity_ID=Activity2_ID " &
                        " WHERE Activity_CreatedAsParticipant=0 " &
                        " AND Activity_Status_Dimension_ID IN ([{GetDimensionIds(activitystatusactive)}])" & strActivityFilter &
                        " AND Activity_AssignedTo_Personnel_ID=" & CurrentPersonnelID &
                        " ORDER BY Activity_DateStart, Activity_Subject"
        End Sub

        Protected Overrides Sub OnAfterAddDataFields()
            MyBase.OnAfterAddDataFields()
            AddDataField(SQLType.Master, "Runtime_DateFrom", "", Nothing)
            AddDataField(SQLType.Master, "Runtime_DateTo", "", Nothing)
        End Sub

        Protected Overrides Sub OnAfterGetData()
            AddRuntimeColumns()
        End Sub

        ''' <summary>
        ''' Overridable so subclasses can add more runtime columns. The columns are always added,
        ''' but row 0 is filled only when both date properties exist; if either is missing, both
        ''' stay empty.
        ''' </summary>
        Protected Overridable Sub AddRuntimeColumns()
            TableMaster.Columns.Add("Runtime_DateFrom", DataTypeEnum.tDate)
            TableMaster.Columns.Add("Runtime_DateTo", DataTypeEnum.tDate)
            If TableMaster.RowCount >= 0 AndAlso (ReportEngine.BusinessItem.Properties.Exists("Runtime_DateFrom") And ReportEngine.BusinessItem.Properties.Exists("Runtime_DateTo")) Then
                TableMaster.SetValue(0, "Runtime_DateFrom", CDate(ReportEngine.BusinessItem.Properties("Runtime_DateFrom").Value).Date)
                TableMaster.SetValue(0, "Runtime_DateTo", CDate(ReportEngine.BusinessItem.Properties("Runtime_DateTo").Value).Date)
            End If
        End Sub

    End Class

End Namespace
