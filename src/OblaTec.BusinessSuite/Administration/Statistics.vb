' Configures up to four charts of server statistics when the form lays out, each fed by its own
' SQL query over tpelriVexStatistics. Each Configure method receives its chart by the name held in
' a field and does nothing when it gets Nothing. Otherwise it adds one series with a category axis
' on a date label and a data column on the aggregated value. The traffic and event charts also
' split the series by counter type, labelled with translated captions.
Imports OblaTec.PelriVex.ItemTables
Imports OblaTec.BW2Global
Imports OblaTec.PelriVex.Utility
Imports OblaTec.PelriVex.Localization
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls.Charts
Imports OblaTec.BW2Browser.Controls.Charts.ChartSeries
Imports OblaTec.BW2Browser.Controls.Charts.ChartRender


Namespace Administration
  Public Class Statistics
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    Private m_ChartNameSessions As String = "ChartControlSessions"
    Private m_ChartNameTraffic  As String = "ChartControlTraffic"
    Private m_ChartNameEvents As String = "ChartControlEvents"
    Private m_ChartNameEventsLongTerm As string = "ChartControlEventsLongTerm"

    Sub New()
      MyBase.New()
    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      ConfigureSessions(DirectCast(Host.Control(m_ChartNameSessions),ChartControl))
      ConfigureTraffic(DirectCast(Host.Control(m_ChartNameTraffic), ChartControl))
      ConfigureEvents(DirectCast(Host.Control(m_ChartNameEvents), ChartControl))
      ConfigureEventsLongTerm(DirectCast(Host.Control(m_ChartNameEventsLongTerm), ChartControl))

    End Sub

    Private Sub ConfigureSessions(sc As ChartControl)
      If sc IsNot Nothing Then
      sc.YAxisGridlines = False

      Dim s As Serie = sc.CreateSeries(
        "User Sessions",
        ChartType.Line,
        "")
      Dim sSQL As String

      ' Style 112 turns the date into yyyymmdd text and the cast back to DATETIME drops the time,
      ' so rows group per day. MAX keeps the highest counter-type-1 value of each day over the
      ' last two months.
      sSQL = " SELECT CAST(CONVERT(NCHAR, ServerStatistic_Date,112) AS DATETIME) AS Date, MAX(ServerStatistic_Value) AS Value "
      sSQL = sSQL & " FROM tpelriVexStatistics"
      sSQL = sSQL & " WHERE Serverstatistic_Countertype = 1 And ServerStatistic_Date >= DateAdd(Month, -2, getdate())"
      sSQL = sSQL & " GROUP BY cast(convert(nchar, ServerStatistic_Date,112) AS DATETIME)"

      s.SQLSelect = sSQL
      s.ColorPallette = ChartRender.Colors.Type.Fat
      ' The dd.MM format labels the fifth of March as 05.03, sorted ascending.
      s.AddColumnCategoryAxis("Date", "Date", "", "", "dd.MM", SortType.Acsending)
      s.AddColumnData("Value", "Value", "#,##0.##")
      End If
    End Sub

    Private Sub ConfigureTraffic(sc As ChartControl)
      If sc IsNot Nothing Then
      sc.YAxisGridlines = False
      Dim SendenType     As String = Portal.Translation.GetFieldCurrentCaption("StatisticType2")
      Dim ReceivedType  As String = Portal.Translation.GetFieldCurrentCaption("StatisticType3")
      Dim s As Serie = sc.CreateSeries(
        "Traffic (kB/s)",
        ChartType.Area,
        "")

      Dim sSQL As String

      sSQL = " SELECT CAST(CONVERT(NCHAR, Serverstatistic_Date,112) AS DATETIME) As Date, " & vbCrLf
      ' Dividing by 1024.0 forces a decimal result instead of integer division; a day's sum of
      ' 7,372,800 yields 7,372,800 / 1024 / 3600 = 2.0.
      sSQL = sSQL & " SUM(Serverstatistic_Value)/1024.0/3600.0  AS Value, "
      ' Counter types 2 and 3 are replaced by their translated captions, embedded through CDBStr,
      ' so the value axis splits the series under those names.
      sSQL = sSQL & " CASE WHEN Serverstatistic_Countertype = 2 THEN " & CDBStr(SendenType) & " ELSE " & CDBStr(ReceivedType) & " END AS Serverstatistic_Countertype " & vbCrLf
      sSQL = sSQL & " FROM tpelriVexstatistics" & vbCrLf
      sSQL = sSQL & " WHERE (Serverstatistic_Countertype = 2 OR Serverstatistic_Countertype=3) " & vbCrLf
      sSQL = sSQL & " AND Serverstatistic_date > dateadd(month,-2,getdate()) " & vbCrLf
      ' SQL Server needs the CASE expression itself, not its alias, in GROUP BY, so it is repeated
      ' and both copies must stay identical.
      sSQL = sSQL & " GROUP BY CAST(CONVERT(NCHAR, Serverstatistic_Date,112) AS DATETIME), " & vbCrLf
      sSQL = sSQL & " CASE WHEN Serverstatistic_Countertype = 2 THEN " & CDBStr(SendenType) & " ELSE " & CDBStr(ReceivedType) & " END "

      s.SQLSelect = sSQL
      s.ColorPallette = ChartRender.Colors.Type.Fat
      s.AddColumnCategoryAxis("Date", "Date", "", "", "", SortType.Acsending)
      ' The value axis gives one band per counter-type caption, sorted ascending.
      s.AddColumnValueAxis("Serverstatistic_Countertype", "Serverstatistic_Countertype", "", "", "", SortType.Acsending)
      s.AddColumnData("Value", "Value", "#,##0.##")
      End If
    End Sub


    Private Sub ConfigureEvents(sc As ChartControl)
      If sc IsNot Nothing Then
      sc.YAxisGridlines = False
      Dim SessionType As String = Portal.Translation.GetFieldCurrentCaption("StatisticType4")
      Dim RequestType As String = Portal.Translation.GetFieldCurrentCaption("StatisticType5")
      Dim s As Serie = sc.CreateSeries(
        "Events per Minute",
        ChartType.Area,
        "")
      ' I create the Label as concatenation of the Hour and the minutes in a fixed fields length
      Dim sSQL As String
      sSQL = " SELECT "
      ' Style 8 gives hh:mi:ss and LEFT 5 keeps hh:mi, so 14:07:59 becomes 14:07 and values are
      ' summed per minute.
      sSQL = sSQL & " LEFT(CONVERT(NCHAR, ServerStatistic_Date, 8), 5) AS Date, " & vbCrLf
      sSQL = sSQL & " SUM(ServerStatistic_Value) AS Value, " & vbCrLf
      sSQL = sSQL & " CASE WHEN Serverstatistic_Countertype = 4 THEN " & CDBStr(SessionType) & " ELSE " & CDBStr(RequestType) & " END AS Serverstatistic_Countertype " & vbCrLf
      sSQL = sSQL & " FROM tpelriVexstatistics" & vbCrLf
      sSQL = sSQL & " WHERE (Serverstatistic_Countertype = 4 OR Serverstatistic_Countertype = 5) " & vbCrLf
      ' Within the one-hour window, each hh:mi label belongs to a single minute, so the missing
      ' date part does not merge separate periods.
      sSQL = sSQL & " AND ServerStatistic_Date > DATEADD(hour,-1,getdate()) " & vbCrLf
      sSQL = sSQL & " GROUP BY LEFT(CONVERT(NCHAR, ServerStatistic_Date,8),5), " & vbCrLf
      sSQL = sSQL & " CASE WHEN Serverstatistic_Countertype = 4 THEN " & CDBStr(SessionType) & " ELSE " & CDBStr(RequestType) & " END  "
      s.SQLSelect = sSQL
      s.ColorPallette = ChartRender.Colors.Type.Fat
      s.AddColumnCategoryAxis("Date", "Date", "", "", "", SortType.Acsending)
      s.AddColumnValueAxis("Serverstatistic_Countertype", "Serverstatistic_Countertype", "", "", "", SortType.Acsending)
      s.AddColumnData("Value", "Value", "#,##0.##")
      End If
    End Sub
    Private Sub ConfigureEventsLongTerm(sc As ChartControl)
      If sc IsNot Nothing Then
      sc.YAxisGridlines = False
      Dim SessionType As String = Portal.Translation.GetFieldCurrentCaption("StatisticType4")
      Dim RequestType As String = Portal.Translation.GetFieldCurrentCaption("StatisticType5")
      Dim s As Serie = sc.CreateSeries(
        "Events per Day",
        ChartType.Area,
        "")
      Dim sSQL As String
      sSQL = " SELECT "
      ' Style 120 gives yyyy-mm-dd hh:mi:ss; cutting it to nchar(10) keeps yyyy-mm-dd, so events
      ' are summed per day over two months and the text sorts in date order.
      sSQL = sSQL & " CONVERT(nchar(10), ServerStatistic_Date,120) AS Date, " & vbCrLf
      sSQL = sSQL & " SUM(ServerStatistic_Value) AS Value, " & vbCrLf
      sSQL = sSQL & " CASE WHEN Serverstatistic_Countertype = 4 THEN " & CDBStr(SessionType) & " ELSE " & CDBStr(RequestType) & " END AS Serverstatistic_Countertype " & vbCrLf
      sSQL = sSQL & " FROM tpelriVexstatistics" & vbCrLf
      sSQL = sSQL & " WHERE (Serverstatistic_Countertype = 4 OR Serverstatistic_Countertype = 5) " & vbCrLf
      sSQL = sSQL & " AND ServerStatistic_Date>=dateadd(month,-2,getdate()) " & vbCrLf
      sSQL = sSQL & " GROUP BY CONVERT(nchar(10), ServerStatistic_Date,120), " & vbCrLf
      sSQL = sSQL & " CASE WHEN Serverstatistic_Countertype = 4 THEN " & CDBStr(SessionType) & " ELSE " & CDBStr(RequestType) & " END  "
      s.SQLSelect = sSQL
      s.ColorPallette = ChartRender.Colors.Type.Fat
      s.AddColumnCategoryAxis("Date", "Date", "", "", "", SortType.Acsending)
      s.AddColumnValueAxis("Serverstatistic_Countertype", "Serverstatistic_Countertype", "", "", "", SortType.Acsending)
      s.AddColumnData("Value", "Value", "#,##0.##")
      End If
    End Sub

  End Class
End Namespace
