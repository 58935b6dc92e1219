' Runs a catalog export in one of three modes (print, web or CD) on behalf of a catalog or a
' catalog element. The constructor picks the export class: a class name stored on the catalog, or
' a default one, and it always receives this engine. ExportCatalog is the entry point for each
' item of a possibly multi-item action. It keeps one engine in the action's custom data across
' items and disposes it on the last item. The export class reports through OpenProgress,
' ResetProgress, IncreaseProgress and CloseProgress, while a UI timer refreshes the estimated
' remaining time in between.
Option Strict Off
Option Explicit On

Imports BW2Browser = OblaTec.BW2Browser
Imports VisualBasic = Microsoft.VisualBasic
Imports BusinessSuite = OblaTec.BusinessSuite

Namespace Catalogs.Export
	Public Class ExportEngine
		Implements IDisposable
		
		''' <summary>
		''' The item being exported; ExportCatalog swaps it for the current item when an engine is
		''' reused within a multi-action.
		''' </summary>
		Private m_BI As BW2Browser.BusinessObjects.BusinessItem = Nothing
        ''' <summary>
        ''' Class names read from the owning catalog; an empty string selects the built-in export
        ''' class for that mode in InitExportItem.
        ''' </summary>
        Private m_ClassnamePrint As String = ""
		Private m_ClassnameWeb As String = ""
		Private m_ClassnameCD As String = ""
		Public Enum ExportType
			Print
			Web
			CD
		End Enum
		
        Private m_ExportType As ExportType = ExportType.Print
		Private m_CatalogID As Long = 0
		
		''' <summary>
		''' Holds a PrintEngine for Print and CD, or a WebExportBase for Web, and is typed Object so
		''' callers cast according to Type.
		''' </summary>
		Private m_ExportItem As Object = Nothing
		
        Private m_DefaultProgressLine1 As String = ""
		
        ''' <summary>
        ''' Ticks every 220 ms while progress is open; each tick recomputes the remaining-time line
        ''' shown on Progress.
        ''' </summary>
        Private WithEvents m_ProgressTimer As System.Windows.Forms.Timer
		Public Progress As BW2Browser.SystemSolution.ProgressItem = Nothing
        ''' <summary>
        ''' Overwritten from the WriteLog argument on every ExportCatalog call, including when an
        ''' engine is reused.
        ''' </summary>
        Friend m_WriteLog As Boolean = True

        Public Sub New(ByVal Catalog As Catalog, ByVal ExportType As ExportType)
            ' m_BI must be set before InitExportItem, because the export class is resolved through
            ' the BusinessItem property.
            m_BI = Catalog
            m_ExportType = ExportType
            m_ClassnamePrint = CStr(m_BI.Properties("Catalog_ClassnamePrint").Value)
            m_ClassnameWeb = CStr(m_BI.Properties("Catalog_ClassnameWeb").Value)
            m_ClassnameCD = CStr(m_BI.Properties("Catalog_ClassnameCD").Value)
            m_CatalogID = m_BI.ID
            InitExportItem()
        End Sub

        Public Sub New(ByVal CatalogElement As CatalogElement, ByVal ExportType As ExportType)
            m_BI = CatalogElement
            m_ExportType = ExportType
            ' An element does not carry the class names itself, so the owning catalog is opened
            ' read-only just to read them and closed in Finally.
            m_CatalogID = CLng(m_BI.Properties("CatalogStructure_Catalog_ID").Value)

            Dim Catalog As BW2Browser.BusinessObjects.BusinessItem = Nothing
            Try
                Catalog = m_BI.OpenItem(m_CatalogID, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                m_ClassnamePrint = CStr(Catalog.Properties("Catalog_ClassnamePrint").Value)
                m_ClassnameWeb = CStr(Catalog.Properties("Catalog_ClassnameWeb").Value)

                m_ClassnameCD = CStr(Catalog.Properties("Catalog_ClassnameCD").Value)
            Catch ex As Exception
                ' When the catalog cannot be read, the error is only logged and the class names
                ' stay empty, so the built-in export classes are used.
                m_BI.Portal.Trace.Log(ex, m_BI)
            Finally
                If Not Catalog Is Nothing Then
                    Catalog.Close()
                    Catalog = Nothing
                End If
            End Try
            InitExportItem()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Errors are ignored so that a failing Dispose of the export item cannot abort the
            ' caller's cleanup.
            On Error Resume Next
            m_BI = Nothing
            If TypeOf m_ExportItem Is WebExportBase Then
                DirectCast(m_ExportItem, WebExportBase).Dispose()
            Else
                DirectCast(m_ExportItem, PrintEngine).Dispose()
            End If
        End Sub

        Private Sub InitExportItem()
            Try
                Select Case m_ExportType
                    Case ExportType.Print
                        If m_ClassnamePrint = "" Then
                            m_ExportItem = New PrintExport(Me)
                        Else
                            ' A custom export class is built by name through the application's
                            ' type lookup and must accept this engine as its only constructor
                            ' argument.
                            Dim args() As Object = {Me}
                            m_ExportItem = CType(System.Activator.CreateInstance(BusinessItem.Application.BusinessItems.GetType(m_ClassnamePrint), args), PrintEngine)
                        End If
                    Case ExportType.Web
                        If m_ClassnameWeb = "" Then
                            m_ExportItem = New WebExport(Me)
                        Else
                            Dim args() As Object = {Me}
                            m_ExportItem = CType(System.Activator.CreateInstance(BusinessItem.Application.BusinessItems.GetType(m_ClassnameWeb), args), WebExportBase)
                        End If
                        ' Web exporters get OnInit right after construction, whether default or
                        ' custom; print and CD exporters have no such step.
                        CType(m_ExportItem, WebExportBase).OnInit()
                    Case ExportType.CD
                        If m_ClassnameCD = "" Then
                            m_ExportItem = New CDExport(Me)
                        Else
                            Dim args() As Object = {Me}
                            m_ExportItem = CType(System.Activator.CreateInstance(BusinessItem.Application.BusinessItems.GetType(m_ClassnameCD), args), PrintEngine)
                        End If
                End Select
            Catch ex As Exception
                m_BI.Portal.Trace.Log(ex, m_BI)
                ' The detailed error goes to the trace log, and the caller receives only a
                ' localized generic failure message.
                Throw New Exception(m_BI.GetCaptionByKey("BW2RunExportFailed"))
            End Try
        End Sub

        Public ReadOnly Property BusinessItem() As BW2Browser.BusinessObjects.BusinessItem
            Get
                Return m_BI
            End Get
        End Property

        Public ReadOnly Property ClassNamePrint() As String
            Get
                ClassNamePrint = m_ClassnamePrint
            End Get
        End Property

        Public ReadOnly Property ClassNameWeb() As String
            Get
                ClassNameWeb = m_ClassnameWeb
            End Get
        End Property

        Public ReadOnly Property Type() As ExportType
            Get
                Type = m_ExportType
            End Get
        End Property

        Public ReadOnly Property CatalogID() As Long
            Get
                CatalogID = m_CatalogID
            End Get
        End Property

        Public ReadOnly Property ExportItem() As Object
            Get
                ExportItem = m_ExportItem
            End Get
        End Property

        Friend Property ProgressDefaultLine1() As String
            Get
                Return m_DefaultProgressLine1
            End Get
            Set(value As String)
                m_DefaultProgressLine1 = value
            End Set
        End Property

        Friend Sub OpenProgress(ByVal IconKey As String)
            ' A new timer is created on each call; it only runs while progress is open and is torn
            ' down in CloseProgress.
            m_ProgressTimer = New System.Windows.Forms.Timer
            m_ProgressTimer.Interval = 220
            m_ProgressTimer.Enabled = True
            Progress = BusinessItem.Portal.CreateProgressItem
            Progress.Title = BusinessItem.Portal.Cache.GetItemTextMedium(CatalogID)
            Progress.Icon = IconKey
            ' Cancellation is offered to the user with a confirmation question.
            Progress.AllowCancel = True
            Progress.AskOnCancel = True
            Progress.Show()
        End Sub

        Friend Sub CloseProgress()
            If (Not m_ProgressTimer Is Nothing) Then
                m_ProgressTimer.Enabled = False
                m_ProgressTimer.Dispose()
                m_ProgressTimer = Nothing
            End If

            If (Not Progress Is Nothing) Then
                Progress.Close()
            End If
            ' Pumps pending UI messages so the closed progress window disappears before the caller
            ' continues.
            BusinessItem.Application.DoEvents(False)
        End Sub

        Friend Sub IncreaseProgress(ByVal Line2 As String, ByVal Line3 As String)
            If Not Progress Is Nothing Then
                ' Depends on ResetProgress having stored Total and CurrentPos. For example, Total
                ' 8 and a previous position of 2 give position 3, 37.5 percent and the text "3/8".
                Dim Total As Integer = CInt(Progress.CustomItem("Total"))
                Dim CurrentPos As Integer = CInt(Progress.CustomItem("CurrentPos")) + 1

                Progress.CustomItem("CurrentPos") = CurrentPos
                ' A zero total would divide by zero, so the bar stays at 0 while the counter still
                ' climbs.
                If Total = 0 Then
                    Progress.ProgressPercent = 0
                Else
                    Progress.ProgressPercent = CurrentPos / Total * 100
                End If
                Progress.ProgressText = CStr(CurrentPos) & "/" & CStr(Total)
				Progress.Line2 = Line2
				Progress.Line3 = Line3

                ' Lets the UI repaint and process the timer between steps of an export running on
                ' the UI thread.
                BusinessItem.Application.DoEvents(False)
            End If
        End Sub

        Friend Sub ResetProgress(ByVal Count As Integer)
            If Not Progress Is Nothing Then
                Progress.CustomItem("CurrentPos") = 0
                Progress.CustomItem("Total") = Count
                ' MinValue equals a Date Nothing, which tells UpdateEstimatedTime that no sample
                ' has been taken yet.
                Progress.CustomItem("LastTime") = Date.MinValue
                Progress.CustomItem("StartTime") = Date.Now
                Progress.CustomItem("LastValue") = 0
            End If
        End Sub

        Private Sub UpdateEstimatedTime()
            If Not Progress Is Nothing Then
                Dim Now As Date = Date.Now
                Dim LastTime As Date = CDate(Progress.CustomItem("LastTime"))

                ' Limits recalculation to once per second, except for the first sample after a
                ' reset, which is always taken.
                If Not LastTime = Nothing Then
                    If Now.Subtract(LastTime).TotalMilliseconds < 1000 Then Exit Sub
                End If

                Dim StartTime As Date = CDate(Progress.CustomItem("StartTime"))
                Dim CurrentProgress As Double = Progress.ProgressPercent
                Dim LastValue As Double = CDbl(Progress.CustomItem("LastValue"))

                Progress.CustomItem("LastTime") = Now
                Progress.CustomItem("LastValue") = CurrentProgress

                ' The first sample only records a baseline time and percent, and a sample with no
                ' progress change is skipped to avoid dividing by zero.
                If Not LastTime = Nothing Then
                    If Not CurrentProgress = LastValue Then
                        ' Seconds left at the recent rate. For example, 2 s for 40→50 percent
                        ' gives 2/0.1 × 0.5 = 10 s. Despite the Ms suffix, the value is in
                        ' seconds.
                        Dim EstimatedTimeMs As Double = Now.Subtract(LastTime).TotalSeconds / ((CurrentProgress - LastValue) / 100) * (100 - CurrentProgress) / 100
                        Dim EstimatedTimeMs100 As Double = (100 - CurrentProgress) / 100
                        ' Seconds left at the average rate since StartTime. For example, 60 s
                        ' elapsed at 50 percent gives 0.5 × 60/0.5 = 60 s.
                        Dim EstimatedTimeTotal As Double = EstimatedTimeMs100 * (Now.Subtract(StartTime).TotalSeconds / (CurrentProgress / 100))
                        ' Blends 1 part recent estimate with 39 parts overall estimate and divides
                        ' by 40, then rounds up to a multiple of 5 s. For example, (10 +
                        ' 60×39)/200 = 11.75, which rounds up to 12 and gives 60 s.
                        Dim Res As Double = Math.Ceiling((EstimatedTimeMs + (EstimatedTimeTotal * 39)) / 200) * 5
                        Dim Result As Integer = 0
                        Try
                            Result = CInt(Res)
                        Catch ex As OverflowException
                            Result = Integer.MaxValue
                        End Try
                        ' Zero or unusable estimates leave the previous Line4 text unchanged.
                        If Result < Integer.MaxValue AndAlso Result > 0 Then
                            Progress.Line4 = BusinessItem.GetCaptionByKey("estimatedtime") & " " & TimeSpan.FromSeconds(Result).ToString
                            BusinessItem.Application.DoEvents(False)
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub m_ProgressTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ProgressTimer.Tick
            Try
                ' The timer is paused during the update because DoEvents inside it could otherwise
                ' let another tick re-enter. An exception skips the re-enable, so the timer stays
                ' off.
                m_ProgressTimer.Enabled = False
                UpdateEstimatedTime()
                m_ProgressTimer.Enabled = True
            Catch ex As Exception
            End Try
        End Sub

        Private Function GetLanguage(ByVal LanguageCode As String) As BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language
            ' Codes other than "01" to "05" leave the result at the enum's default value.
            Select Case LanguageCode
                Case "01"
                    GetLanguage = BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language.English
                Case "02"
                    GetLanguage = BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language.German
                Case "03"
                    GetLanguage = BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language.French
                Case "04"
                    GetLanguage = BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language.Spanish
                Case "05"
                    GetLanguage = BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language.Italian
            End Select
        End Function

        Public Function GetLanguageCode(ByVal Language As BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language) As String
            Select Case Language
                ' All has no code of its own and is treated as English.
                Case Dialog.DialogBase.Language.All, Dialog.DialogBase.Language.English
                    GetLanguageCode = "01"
                Case Dialog.DialogBase.Language.German
                    GetLanguageCode = "02"
                Case Dialog.DialogBase.Language.French
                    GetLanguageCode = "03"
                Case Dialog.DialogBase.Language.Spanish
                    GetLanguageCode = "04"
                Case Dialog.DialogBase.Language.Italian
                    GetLanguageCode = "05"
            End Select
        End Function

        Public Function GetLanguageCaption(ByVal Language As BusinessSuite.Catalogs.Export.Dialog.DialogBase.Language) As String
            Select Case Language
                ' Captions come from keys built from the same two-digit codes as GetLanguageCode.
                Case Dialog.DialogBase.Language.All, Dialog.DialogBase.Language.English
                    GetLanguageCaption = m_BI.GetCaptionByKey("Language_01")
                Case Dialog.DialogBase.Language.German
                    GetLanguageCaption = m_BI.GetCaptionByKey("Language_02")
                Case Dialog.DialogBase.Language.French
                    GetLanguageCaption = m_BI.GetCaptionByKey("Language_03")
                Case Dialog.DialogBase.Language.Spanish
                    GetLanguageCaption = m_BI.GetCaptionByKey("Language_04")
                Case Dialog.DialogBase.Language.Italian
                    GetLanguageCaption = m_BI.GetCaptionByKey("Language_05")
            End Select
        End Function

        Public Shared Sub ExportCatalog(ByVal BusinessItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Type As ExportType, ByVal Range As Dialog.DialogBase.Range, Optional ByVal WriteLog As Boolean = True)
            ' Word must be installed for every export type; otherwise a message is shown and
            ' nothing is exported.
            BusinessItem.Application.ProgressBarProvider.ProgressBarVisible = False

            If BW2Browser.Tools.OfficeIntegration.Word.Application.WordInstalled Then

                Dim expEngine As ExportEngine = Nothing

                Try
                    Dim ee As Object = BusinessItem.ActionCallerInfo.CustomData("ExportEngine")
                    ' Answering No to a multi-action ends the run for this item and disposes any
                    ' engine left over from earlier items.
                    If BusinessItem.ActionCallerInfo.IsMultiAction AndAlso BusinessItem.ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.No Then
                        If Not ee Is Nothing Then
                            CType(ee, ExportEngine).Dispose()
                        End If
                        Exit Sub
                    ElseIf Not ee Is Nothing AndAlso BusinessItem.ActionCallerInfo.IsMultiAction AndAlso Not BusinessItem.ActionCallerInfo.IsFirst AndAlso BusinessItem.ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Yes Then
                        expEngine = CType(ee, ExportEngine)
                        expEngine.m_BI = BusinessItem
                        If TypeOf BusinessItem Is Catalog Then
                            expEngine.m_CatalogID = BusinessItem.ID
                        Else
                            expEngine.m_CatalogID = CLng(BusinessItem.Properties("CatalogStructure_Catalog_ID").Value)
                        End If
                    Else
                        If TypeOf BusinessItem Is Catalog Then
                            expEngine = New ExportEngine(DirectCast(BusinessItem, Catalog), Type)
                        Else
                            expEngine = New ExportEngine(DirectCast(BusinessItem, CatalogElement), Type)
                        End If
                        ' Stored so later items of the same action can find and reuse this engine.
                        BusinessItem.ActionCallerInfo.CustomData("ExportEngine") = expEngine
                    End If

                    expEngine.m_WriteLog = WriteLog

                    Select Case Type
                        Case ExportType.Print
                            ' The ExportType value is converted to a DialogType, so print and CD
                            ' rely on the two enums sharing numeric values.
                            CType(expEngine.ExportItem, PrintEngine).PrintCatalog(CType(Type, Dialog.DialogType), Range)
                        Case ExportType.Web
                            CType(expEngine.ExportItem, WebExportBase).WebExport(Range)
                        Case ExportType.CD
                            CType(expEngine.ExportItem, PrintEngine).PrintCatalog(CType(Type, Dialog.DialogType), Range)
                    End Select
                Catch ex As Exception
                    ' Export errors are logged and not rethrown, so one failing item does not stop
                    ' the calling action.
                    BusinessItem.Portal.Trace.Log(ex, BusinessItem)
                Finally
                    ' The engine lives across all items of the action and is disposed only after
                    ' the last one, even if that item failed.
                    If BusinessItem.ActionCallerInfo.IsLast Then
                        If Not expEngine Is Nothing Then
                            expEngine.Dispose()
                        End If
                    End If
                End Try
            Else
                MsgBox(BW2Browser.Tools.OfficeIntegration.Utilities.GetApplicationNotInstalledCaption(BusinessItem.Portal, "Word"))
            End If
        End Sub

        Public Function CreatePrintDialog(ByVal Range As BusinessSuite.Catalogs.Export.Dialog.DialogBase.Range) As BusinessSuite.Catalogs.Export.Dialog.PrintDialog
            Dim PrintDialog As BusinessSuite.Catalogs.Export.Dialog.PrintDialog = BusinessItem.CreateItem("15451baa-c278-4fcc-9c0a-2454bcec6945", False)
            ' Exports go under the application folder, in Exports\Print followed by the catalog's
            ' medium text from the portal cache.
            Dim BaseFolder As String = BusinessItem.Application.StartupPath & "\Exports\Print\" & BusinessItem.Portal.Cache.GetItemTextMedium(CatalogID)
            PrintDialog.Init(Range, BaseFolder)
            CreatePrintDialog = PrintDialog
        End Function

        Public Function CreateWebDialog(ByVal Range As BusinessSuite.Catalogs.Export.Dialog.DialogBase.Range) As BusinessSuite.Catalogs.Export.Dialog.WebDialog
            Dim WebDialog As BusinessSuite.Catalogs.Export.Dialog.WebDialog = BusinessItem.CreateItem("47cfde78-9315-4a94-ba02-eb46e535b3c3", False)
            Dim BaseFolder As String = BusinessItem.Application.StartupPath & "\Exports\Web\" & BusinessItem.Portal.Cache.GetItemTextMedium(CatalogID)
            WebDialog.Init(Range, BaseFolder)
            CreateWebDialog = WebDialog
        End Function

        Public Function CreateCDDialog(ByVal Range As BusinessSuite.Catalogs.Export.Dialog.DialogBase.Range) As BusinessSuite.Catalogs.Export.Dialog.CDDialog
            Dim CDDialog As BusinessSuite.Catalogs.Export.Dialog.CDDialog = BusinessItem.CreateItem("7c689dd6-ae7a-47d0-bf68-a42d50bda28c", False)
            Dim BaseFolder As String = BusinessItem.Application.StartupPath & "\Exports\CD\" & BusinessItem.Portal.Cache.GetItemTextMedium(CatalogID)
            CDDialog.Init(Range, BaseFolder)
            ' Set after Init so that this value wins over anything Init assigns.
            CDDialog.ExportFromDirectory = False
            CreateCDDialog = CDDialog
        End Function
	End Class
End Namespace
