' Groups several unrelated parts of the business item class: the data carrier for server events,
' the browse dialogs, clipboard copy and paste, item conversion, progress display, context-menu
' building and small lifetime helpers. Progress output goes to one of two places. When a form host
' exists it is a progress item added to that host's status bar, kept in m_StatusProgressBar, with
' the bar's earlier visibility saved in m_StatusBarVisibility. Otherwise it is the
' application-wide status progress. Show or SetupProgressBar must create the host item before the
' Update and SetProgress calls can write to it.
Imports OblaTec.BW2Global
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser.Dialogs
Imports OblaTec.BW2Browser.Forms
Imports TooltipComponent
Imports Thread = System.Threading.Thread
Imports TimeSpan = System.TimeSpan
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports Newtonsoft.Json.Linq
Imports OblaTec.BW2Browser.Controls
Imports Nortavex.ObjectModel

Namespace BusinessObjects

    Partial Public Class BusinessItem
        Implements IDisposable
        Implements IntelliSensePropertyProvider
        Implements IProgressBarProvider
        Implements IControlDataProvider

        Private Class UpdateStatement
            Public Table As Integer
            Public PropertyName As String
            Public OldValue As String
            Public NewValue As String
            Public NewData As Object
            Public UpdateParentStatement As String
        End Class

        Public Class PostServerEventStructure
            Implements IDisposable

            ''' <summary>
            ''' Turns a ServerEventInfo into fixed read-only values. Long.MaxValue marks an ID that
            ''' was absent or could not be read, so consumers can compare against one sentinel
            ''' instead of handling nullables.
            ''' </summary>
            Sub New(dbs As DBScript, info As ServerEventInfo)
                _Item_ID = info.ItemId
                ' Starts at the sentinel, so a missing or unparsable BOID stays Long.MaxValue. A
                ' boxed Long is taken directly; any other value is parsed from its string form.
                ' For example "42" gives 42, while "abc" or "" leaves Long.MaxValue.
                _Item_BOID = Long.MaxValue
                If info.ItemBoid IsNot Nothing Then
                    If TypeOf info.ItemBoid Is Long Then
                        _Item_BOID = CLng(info.ItemBoid)
                    Else
                        Dim originalValue As Long = 0
                        If Long.TryParse(info.ItemBoid?.ToString(), originalValue) Then
                            _Item_BOID = originalValue
                        End If
                    End If
                End If
                ' If() with one nullable operand and a fallback returns the value when present,
                ' else Long.MaxValue. A SourceId of 7 gives 7; Nothing gives Long.MaxValue.
                _Source_ID = If(info.SourceId, Long.MaxValue)
                _Destination_ID = If(info.DestinationId, Long.MaxValue)
                _Filter = info.FilterValue
                _EventType = info.EventType
                ' Only the dictionary reference is stored, so AddData and the event info see and
                ' change the same dictionary.
                Me.DataDictionary = info.DataDictionary
                _Dbs = dbs
            End Sub

            Public ReadOnly Property EventType() As OblaTec.BW2Global.ServerEventEnum
                Get
                    Return _EventType
                End Get
            End Property

            Private _EventType As OblaTec.BW2Global.ServerEventEnum
            ''' <summary>
            ''' Kept as Object and passed through exactly as the event info supplied it, with no
            ''' conversion or sentinel.
            ''' </summary>
            Public ReadOnly Property Item_ID() As Object
                Get
                    Return _Item_ID
                End Get
            End Property
            Private _Item_ID As Object
            Public ReadOnly Property Item_BOID() As Long
                Get
                    Return _Item_BOID
                End Get
            End Property

            Private _Item_BOID As Long
            Public ReadOnly Property Source_ID() As Long
                Get
                    Return _Source_ID
                End Get
            End Property
            Private _Source_ID As Long
            Public ReadOnly Property Destination_ID() As Long
                Get
                    Return _Destination_ID
                End Get
            End Property
            Private _Destination_ID As Long
            Public ReadOnly Property Filter() As String
                Get
                    Return _Filter
                End Get
            End Property
            Private _Filter As String
            Public DataDictionary As Dictionary(Of String, String)
            Public ReadOnly Property Dbs() As DBScript
                Get
                    Return _Dbs
                End Get
            End Property

            Private _Dbs As DBScript

            ''' <summary>
            ''' Only drops the reference to the script; the DBScript itself is not disposed here.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                _Dbs = Nothing
            End Sub

            ''' <summary>
            ''' Merges entries into DataDictionary, which must already be set. The indexer
            ''' assignment overwrites a key that already exists instead of throwing, so the last
            ''' value supplied for a key wins.
            ''' </summary>
            Public Sub AddData(data As Dictionary(Of String, String))
                For Each keyValuePair In data
                    DataDictionary(keyValuePair.Key) = keyValuePair.Value
                Next
            End Sub
        End Class


        ''' <summary>
        '''  Tool class for Item Cutonmization
        ''' </summary>
        Public Class MenuItemController

            Public MenuItemKey As String
            Public ControlName As String
            Public CellName As String
            Public BusinessItem As BusinessItem
            ''' <summary>
            ''' Treated as bit flags by MenuItemControllerCheckControlEvent, which tests
            ''' ContextMenu, ContextMenuInlined and HideIfDisabled separately with And.
            ''' </summary>
            Public ControllerType As MenuItemControllerType

            Friend Sub Init()

            End Sub

        End Class



#Region " BrowseMultiSelect "

        ''' <summary>
        ''' Gives a CYRIVO MultiSelecet Browse dialog for BE programmers
        ''' </summary>
        ''' <param name="ObjectGUID">the GUID of the BusinessObject to browse for multiselect</param>
        ''' <param name="RestrictionSQL">A VS-SQL restriction string like "Property1 := &lt;A&gt;"</param>
        ''' <param name="RestrictionTable">the RestrictionTable, the one the VS-SQL is imposed on. This one is used to validate the Group Access of the user using mandatory jointables</param>
        ''' <param name="ButtonResult">Outputs the Button of the Result (OK/Cancel for SingleSelect, OK, SelectNone, SelectAll, UndoSelect, Cancel for MultiSelect)</param>
        ''' <param name="DefaultSelectedIDs">preset selected ID's, or an empty array or Nothing for no preselect</param>
        ''' <returns>an array holding the selceted IDs or an empty or a Nothing array if nothing was selected</returns>
        Public Function BrowseMultiSelect(ByVal ObjectGUID As String, Optional ByVal RestrictionSQL As String = "", Optional ByVal RestrictionTable As String = "", Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK, Optional ByVal DefaultSelectedIDs As Long() = Nothing) As Long()
            ' Passes an empty caption addition and otherwise forwards every argument unchanged,
            ' including the ByRef button result.
            Return BrowseMultiSelect("", ObjectGUID, RestrictionSQL, RestrictionTable, ButtonResult, DefaultSelectedIDs)
        End Function

        ''' <summary>
        ''' Gives a CYRIVO MultiSelecet Browse dialog for BE programmers
        ''' </summary>
        ''' <param name="CurrentCaptionAddition">A string to display next to the current Caption in the title bar (helps the user)</param>
        ''' <param name="ObjectGUID">the GUID of the BusinessObject to browse for multiselect</param>
        ''' <param name="RestrictionSQL">A VS-SQL restriction string like "Property1 := &lt;A&gt;"</param>
        ''' <param name="RestrictionTable">the RestrictionTable, the one the VS-SQL is imposed on. This one is used to validate the Group Access of the user using mandatory jointables</param>
        ''' <param name="ButtonResult">Outputs the Button of the Result (OK/Cancel for SingleSelect, OK, SelectNone, SelectAll, UndoSelect, Cancel for MultiSelect)</param>
        ''' <param name="DefaultSelectedIDs">preset selected ID's, or an empty array or Nothing for no preselect</param>
        ''' <returns>an array holding the selceted IDs or an empty or a Nothing array if nothing was selected</returns>
        Public Function BrowseMultiSelect(ByVal CurrentCaptionAddition As String, ByVal ObjectGUID As String, ByVal RestrictionSQL As String, ByVal RestrictionTable As String, Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK, Optional ByVal DefaultSelectedIDs As Long() = Nothing) As Long()
            ' DoBrowse reads its input from the BrowseContext and writes the outcome back into it.
            ' Button and SelectedIDs are therefore read from the same object after the call.
            Dim bc As New BrowseContext

            bc.CurrentCaptionAddition = CurrentCaptionAddition
            bc.BrowseGuid = ObjectGUID
            ' SelectedIDs serves as both the preselection going in and the result coming out.
            bc.SelectedIDs = DefaultSelectedIDs
            bc.RestrictionSQL = RestrictionSQL
            bc.ValidationRuleTable = RestrictionTable
            ' Turning on multi-select is the only setting that differs in principle from the
            ' single-select Browse below.
            bc.AllowMultiSelect = True

            DoBrowse(bc)

            ButtonResult = bc.Button
            Return bc.SelectedIDs

        End Function

        ''' <summary>
        ''' Gives a CYRIVO Browse dialog for BE programmers
        ''' </summary>
        ''' <param name="CurrentCaptionAddition">A string to display next to the current Caption in the title bar (helps the user)</param>
        ''' <param name="ObjectGUID">the GUID of the BusinessObject to browse for</param>
        ''' <param name="InValue">a preselected ID</param>
        ''' <param name="ValidationRuleSQL">A VS-SQL restriction string like "Property1 := &lt;A&gt;"</param>
        ''' <param name="ValidationRuleTable">the RestrictionTable, the one the VS-SQL is imposed on. This one is used to validate the Group Access of the user using mandatory jointables</param>
        ''' <param name="ButtonResult">Outputs the Button of the Result (OK/Cancel for SingleSelect, OK, SelectNone, SelectAll, UndoSelect, Cancel for MultiSelect)</param>
        ''' <returns>the selected ID</returns>
        Public Function Browse(ByVal CurrentCaptionAddition As String, ByVal ObjectGUID As String, ByVal InValue As Long, ByVal ValidationRuleSQL As String, ByVal ValidationRuleTable As String, ByVal ValidationRuleRecommendedSQL As String, Optional ByRef ButtonResult As MessageBoxButton = MessageBoxButton.OK) As Long

            ' Same pattern as the multi-select overload, but SelectedID carries a single
            ' preselected ID in and the chosen ID out.
            Dim bc As New BrowseContext

            bc.CurrentCaptionAddition = CurrentCaptionAddition
            bc.BrowseGuid = ObjectGUID
            bc.SelectedID = InValue
            bc.RestrictionSQL = ValidationRuleSQL
            bc.ValidationRuleTable = ValidationRuleTable


            ' A recommended filter is offered only when recommended SQL is given. It is a
            ' one-entry list holding a custom, temporary filter that keeps no history, with a
            ' caption from the "RecommendedFilter" key.
            If ValidationRuleRecommendedSQL <> "" Then
                Dim sf As New SimpleSQLFilter
                sf.Caption = GetCaptionByKey("RecommendedFilter")
                sf.PictureKey = "filter_recommended"
                sf.SQLRestriction = ValidationRuleRecommendedSQL
                sf.FilterType = BusinessObjects.FilterType.Custom
                sf.ExtKey = "RecommendedFilter"
                sf.TemporaryFilterWithoutHistory = True

                Dim rf2 As New List(Of SimpleSQLFilter)
                rf2.Add(sf)
                bc.RecommendedFilter = rf2
            End If

            DoBrowse(bc)

            ButtonResult = bc.Button
            Return bc.SelectedID

        End Function

#End Region

#Region " Custom Data Copy Cut Paste "

        ''' <summary>
        ''' Copy the Data to Clipboard
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub CopyToClipboard()
            ' Runs once per selected item within one action call. The serialized tables of all
            ' items are collected in ActionCallerInfo.CustomData("List"), which the calls share.
            Dim tb As Table

            tb = WriteToTable()
            ' The first call creates the shared list. The Add below relies on this having
            ' happened, since it casts whatever is stored under "List".
            If ActionCallerInfo.IsFirst Then
                ActionCallerInfo.CustomData("List") = New ArrayList()
            End If
            DirectCast(ActionCallerInfo.CustomData("List"), ArrayList).Add(tb.GetBytes)


            ' Only the last call publishes, so the clipboard gets one data object holding every
            ' item's bytes under a custom format name. The True argument asks Windows Forms to
            ' keep the data after the application exits.
            If ActionCallerInfo.IsLast Then
                Windows.Forms.Clipboard.SetDataObject(New Windows.Forms.DataObject("CYRIVO/BusinessItemList", ActionCallerInfo.CustomData("List")), True)
            End If

        End Sub


        ''' <summary>
        ''' Implement your Copy Paste Logic here
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub PasteFromClipboard()
            Dim data As Windows.Forms.IDataObject
            data = Windows.Forms.Clipboard.GetDataObject

            ' Anything on the clipboard not stored under the custom format written by
            ' CopyToClipboard is ignored.
            If data.GetDataPresent("CYRIVO/BusinessItemList", True) Then
                Dim al As ArrayList
                al = data.GetData("CYRIVO/BusinessItemList", True)

                ' One Table is reused for all items; SetBytes loads each serialized item in turn
                ' before it is handed to OnPasteFromClipboard.
                Dim paste_tb As Table
                paste_tb = New Table()

                For Each b As Byte() In al
                    paste_tb.SetBytes(b)

                    ' A BW2CancelledException from the paste hook stops the whole paste, skipping
                    ' the remaining items. Any other exception is not caught here and propagates.
                    Try
                        OnPasteFromClipboard(paste_tb)
                    Catch bce As BW2CancelledException
                        Return
                    End Try
                Next
            End If

        End Sub


        ''' <summary>
        ''' Default paste: rebuilds an item from the table and then notifies it that it was copied
        ''' from this item. Creation failures become a BW2Exception carrying the original message.
        ''' Failures in CallOnCopy are only traced, so the new item is still closed.
        ''' </summary>
        Protected Overridable Sub OnPasteFromClipboard(ByVal tb As Table)

            Dim boid As Long
            ' Reads the business object ID from the first row of the pasted table to decide which
            ' kind of item to create.
            boid = tb.GetValue(0, "Item_BOID")

            Dim bi As BusinessItem
            Try
                bi = CreateItem(boid, tb, True, Nothing, Nothing, False, Nothing, Nothing)
            Catch ex As Exception
                Throw New BW2Exception("unable to copy: " & ex.Message)
            End Try
            Try
                bi.CallOnCopy(Me)
            Catch ex As Exception
                m_Portal.m_Trace.BW2Trace(ex, Me)
            End Try

            bi.Close()

        End Sub

#End Region

#Region " Item Conversion "

        ''' <summary>
        ''' Wraps the conversion in its own script with a transaction committed on Execute. Once it
        ''' has run, this item's cached info is removed, so later lookups reload it in its new form.
        ''' </summary>
        Protected Sub ConvertTo(ByVal boi As BusinessObjectInfo)
            Using dbs As DBScript = Me.Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                ConvertTo(boi, dbs)
                dbs.Execute()
                dbs.Portal.RemoveItemInfoCache(Me.ID, Me.GUID)
            End Using
        End Sub

        ''' <summary>
        ''' Only queues the conversion on the caller's script; nothing runs until that script
        ''' executes. The current BusinessObject is read before Close, and the item is closed even
        ''' if queuing then fails. Failures are logged and rethrown.
        ''' </summary>
        Protected Sub ConvertTo(ByVal boi As BusinessObjectInfo, ByVal dbs As OblaTec.BW2Browser.Database.DBScript)
            Dim bi As BusinessObjectInfo = Me.BusinessObject
            Me.Close()

            Try
                dbs.AddConvertTo(Me.ID, bi, boi, True, True)
            Catch ex As Exception
                dbs.Portal.Trace.Log(ex, "Item conversion failed", Nothing)
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Converts each ID in its own script and transaction, so one failing item is logged and
        ''' skipped while the rest still convert. A Nothing or empty array does nothing. Each item's
        ''' cache entry is removed before its conversion is attempted.
        ''' </summary>
        Public Shared Sub ConvertTo(ByVal Portal As Portal, ByVal IDs As Long(), ByVal FromBOI As BusinessObjectInfo, ByVal ToBOI As BusinessObjectInfo)
            If (Not IDs Is Nothing) AndAlso IDs.GetUpperBound(0) >= 0 Then

                For iIndex As Integer = 0 To IDs.GetUpperBound(0)
                    Dim ID As Long
                    ID = IDs(iIndex)

                    Portal.RemoveItemInfoCache(ID, Portal.GetItemGUIDbyID(ID))

                    Try

                        Using dbs As DBScript = Portal.CreateDBScript


                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()
                            dbs.AddConvertTo(ID, FromBOI, ToBOI, False, True)
                            dbs.Execute()
                        End Using
                    Catch ex As Exception
                        Portal.Trace.Log(ex, "Item conversion failed", Nothing)
                    End Try

                Next
            End If

        End Sub

#End Region
        ''' <summary>
        ''' Handle Mutationhistory with the generic mutationhistory BO (Per BO Basis)
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub ShowMutationHistory()
            ' Opens the item with this fixed GUID and points it at the current item by setting
            ' Runtime_Item_ID to this ID before showing it.
            Dim bi_info As BusinessItem = CreateItem("fc31cc6e-dca4-4088-a5d1-d44518685022", False)
            bi_info.Properties("Runtime_Item_ID").Value = Me.ID
            bi_info.Show()
        End Sub

#Region " Read History "
        <CallableAction(CallableActionMode.None)>
        Public Sub ShowItemReadHistory()
            ' Opens the item with this fixed GUID as it is, without passing the current item's ID.
            Dim bi_info As BusinessItem = CreateItem("ccf3af89-9f96-4840-8f21-66aa4da0e898", False)
            bi_info.Show()
        End Sub

#End Region

#Region "SetObject / GetObject"

        ''' <summary>
        ''' Extension point for SetObject; the base does nothing with the key or object.
        ''' </summary>
        Protected Overridable Sub OnSetObject(ByVal key As String, ByVal obj As Object)

        End Sub

        ''' <summary>
        ''' Any exception from the override is traced against this item and then rethrown to the
        ''' caller.
        ''' </summary>
        Public Sub SetObject(ByVal key As String, ByVal obj As Object)
            Try
                OnSetObject(key, obj)
            Catch ex As Exception
                Portal.Trace.BW2Trace(ex, Me)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Without an override this returns Nothing for every key, because a VB function without a
        ''' Return yields the default value.
        ''' </summary>
        Protected Overridable Function OnGetObject(ByVal key As String) As Object

        End Function
        ''' <summary>
        ''' Unlike SetObject, exceptions from the override pass through here without tracing.
        ''' </summary>
        Public Function GetObject(ByVal key As String) As Object
            Return OnGetObject(key)
        End Function

#End Region

#Region "ProgressBar"

        ''' <summary>
        ''' With no host form, the application-wide progress is switched on and reset to 0.
        ''' Otherwise a 200-wide progress item is added to the host status bar. The bar's earlier
        ''' visibility is saved so HideProgressBar can restore it. A second call while the item
        ''' exists changes nothing.
        ''' </summary>
        Public Sub ShowProgressBar()
            If Host Is Nothing OrElse Host.GetFormHost Is Nothing Then
                Application.StatusProgressVisible = True
                Application.StatusProgressPercent = 0
            Else
                If m_StatusProgressBar Is Nothing Then
                    m_StatusBarVisibility = Host.StatusBar.Visible
                    Host.ShowStatusBar = True
                    m_StatusProgressBar = Host.StatusBar.AddProgressBar("StatusProgressBar", 200, 0)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Undoes ShowProgressBar on both paths. It removes the host item and restores the saved
        ''' status bar visibility, then finishes any application progress at 100 with "Done" before
        ''' hiding it.
        ''' </summary>
        Public Sub HideProgressBar()

            If Not m_StatusProgressBar Is Nothing Then
                ' Errors from Remove are swallowed, and Finally still clears the reference.
                ' ShowProgressBar can therefore create a new item later, and the status bar goes
                ' back to its saved state.
                Try
                    m_StatusProgressBar.Remove()
                Catch
                Finally
                    m_StatusProgressBar = Nothing
                    If Not Host Is Nothing Then
                        Host.StatusBar.Visible = m_StatusBarVisibility
                    End If
                End Try
            End If

            If Application.StatusProgressVisible Then
                Application.StatusProgressPercent = 100
                Application.StatusProgressText = "Done"
                Application.StatusProgressVisible = False
            End If
        End Sub


        ''' <summary>
        '''  Update the Progressstatus
        ''' </summary>
        ''' <param name="Count">Total Count</param>
        ''' <param name="Current">Current Count</param>
        ''' <param name="CaptionKey">Caption(Additional Text) can be used for name Counting</param>
        Public Sub UpdateProgressBar(Count As Integer, Current As Integer, Optional CaptionKey As String = "")


            ' The application progress is checked first, so while it is visible it receives the
            ' update even when this item also has a host progress item.
            If Application.StatusProgressVisible Then
                Dim pct As Integer
                ' VB "/" divides as Double before the result is rounded into Integer. With Count 8
                ' and Current 3 this gives 100/8*3 = 37.5, which rounds to 38. Count must not be
                ' 0: 100/0 is infinity, which cannot convert to Integer.
                pct = 100 / Count * Current
                Application.StatusProgressPercent = pct
                Dim CaptionString As String = ""
                If CaptionKey <> "" Then
                    CaptionString = GetCaptionByKey(CaptionKey)
                End If
                ' The caption is the text for CaptionKey, or empty, followed by a space and
                ' "Current/Count". Count 8 and Current 3 give " 3/8" without a key.
                Application.StatusProgressText = CaptionString & " " & Current & "/" & Count
            Else
                ' On the host path nothing happens unless ShowProgressBar or SetupProgressBar
                ' created the progress item first.
                If Not Host Is Nothing AndAlso Not m_StatusProgressBar Is Nothing Then
                    Dim pct As Integer
                    pct = 100 / Count * Current
                    m_StatusProgressBar.Percent = pct
                    Dim CaptionString As String = ""
                    If CaptionKey <> "" Then
                        CaptionString = GetCaptionByKey(CaptionKey)
                    End If
                    m_StatusProgressBar.CurrentCaption = CaptionString & " " & Current & "/" & Count
                End If
            End If

        End Sub


        ''' <summary>
        '''  Update the Progressstatus
        ''' </summary>
        ''' <param name="Percent">Current Percentage</param>
        ''' <param name="CaptionKey">Caption(Additional Text) can be used for name Counting</param>
        Public Sub UpdateProgressBar(Percent As Integer, Optional CaptionKey As String = "")

            ' Same routing as the count overload, but the caller supplies the percentage directly
            ' and the caption ends in "Percent%".
            If Application.StatusProgressVisible Then
                Application.StatusProgressPercent = Percent
                Dim CaptionString As String = ""
                If CaptionKey <> "" Then
                    CaptionString = GetCaptionByKey(CaptionKey)
                End If
                Application.StatusProgressText = CaptionString & " " & Percent & "%"
            Else
                If Not Host Is Nothing AndAlso Not m_StatusProgressBar Is Nothing Then

                    m_StatusProgressBar.Percent = Percent
                    Dim CaptionString As String = ""
                    If CaptionKey <> "" Then
                        CaptionString = GetCaptionByKey(CaptionKey)
                    End If
                    m_StatusProgressBar.CurrentCaption = CaptionString & " " & Percent & "%"
                End If
            End If

        End Sub

        ''' <summary>
        ''' Takes a fraction rather than a percentage: 0.25 is shown as 25. Nothing is shown when
        ''' neither application progress is visible nor a host progress item exists.
        ''' </summary>
        Protected Friend Overridable Sub SetProgress(d As Double)
            If Application.StatusProgressVisible Then
                Application.StatusProgressPercent = d * 100
            Else
                If Not Host Is Nothing Then
                    If Not m_StatusProgressBar Is Nothing Then
                        m_StatusProgressBar.Percent = d * 100
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Text doubles as a visibility switch: empty text hides progress, and any other text shows
        ''' it with progress reset to 0. This picks the path by whether the host status bar is
        ''' currently visible, not by whether a form host exists.
        ''' </summary>
        Protected Friend Overridable Sub SetProgress(text As String)
            Dim visible As Boolean
            visible = text <> ""
            If Host Is Nothing OrElse Host.StatusBar Is Nothing OrElse Not Host.StatusBar.Visible Then
                Application.StatusProgressVisible = visible

                If visible Then
                    Application.StatusProgressPercent = 0
                    Application.StatusProgressText = text
                End If
            Else
                ' Goes through the ProgressBarVisible setter, which itself picks the path by
                ' GetFormHost. A host with a visible status bar but no form host therefore ends up
                ' in the application progress.
                ProgressBarVisible = visible

                If visible AndAlso Not m_StatusProgressBar Is Nothing Then
                    m_StatusProgressBar.Percent = 0
                    m_StatusProgressBar.CurrentCaption = text
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same as the text-only overload, but the shown progress starts at prog times 100 instead
        ''' of 0. For example prog 0.6 shows 60.
        ''' </summary>
        Protected Friend Overridable Sub SetProgress(text As String, prog As Double)
            Dim visible As Boolean
            visible = text <> ""
            If Host Is Nothing OrElse Host.StatusBar Is Nothing OrElse Not Host.StatusBar.Visible Then
                Application.StatusProgressVisible = visible

                If visible Then
                    Application.StatusProgressPercent = prog * 100
                    Application.StatusProgressText = text
                End If
            Else
                ProgressBarVisible = visible

                If visible AndAlso Not m_StatusProgressBar Is Nothing Then
                    m_StatusProgressBar.Percent = prog * 100
                    m_StatusProgressBar.CurrentCaption = text
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads from the host item when it exists. Application progress is reported only when
        ''' there is no host at all; in every other case Nothing gives 0.0 for a Double.
        ''' </summary>
        Public Overridable Property ProgressBarPercent As Double Implements IProgressBarProvider.ProgressBarPercent
            Get
                If Not m_StatusProgressBar Is Nothing Then
                    Return m_StatusProgressBar.Percent
                ElseIf Host Is Nothing AndAlso Application.StatusProgressVisible Then
                    Return Application.StatusProgressPercent
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Double)
                ' Writes to the host item when present. Otherwise it writes to the application
                ' progress only without a form host and only while that progress is visible, so it
                ' never turns progress on.
                If Not m_StatusProgressBar Is Nothing Then
                    m_StatusProgressBar.Percent = value
                Else
                    If Host Is Nothing OrElse Host.GetFormHost Is Nothing Then
                        If Application.StatusProgressVisible Then
                            Application.StatusProgressPercent = value
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mirrors ProgressBarPercent for the caption text; the fall-through Nothing is a null
        ''' String.
        ''' </summary>
        Public Overridable Property ProgressBarText As String Implements IProgressBarProvider.ProgressBarText
            Get
                If Not m_StatusProgressBar Is Nothing Then
                    Return m_StatusProgressBar.CurrentCaption
                ElseIf Host Is Nothing AndAlso Application.StatusProgressVisible Then
                    Return Application.StatusProgressText
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                If Not m_StatusProgressBar Is Nothing Then
                    m_StatusProgressBar.CurrentCaption = value
                Else
                    If Host Is Nothing OrElse Host.GetFormHost Is Nothing Then
                        If Application.StatusProgressVisible Then
                            Application.StatusProgressText = value
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reports the application progress flag when there is no form host; otherwise it reports
        ''' whether the host progress item exists.
        ''' </summary>
        Public Overridable Property ProgressBarVisible As Boolean Implements IProgressBarProvider.ProgressBarVisible
            Get
                If Host Is Nothing OrElse Host.GetFormHost Is Nothing Then
                    Return Application.StatusProgressVisible
                Else
                    Return Not m_StatusProgressBar Is Nothing
                End If
            End Get
            Set(value As Boolean)
                ' Setting True does the same as ShowProgressBar and setting False the same as
                ' HideProgressBar, so both ways of toggling leave the same shared state.
                If value Then
                    If Host Is Nothing OrElse Host.GetFormHost Is Nothing Then
                        Application.StatusProgressVisible = True
                        Application.StatusProgressPercent = 0
                    Else
                        If m_StatusProgressBar Is Nothing Then
                            m_StatusBarVisibility = Host.StatusBar.Visible
                            Host.ShowStatusBar = True
                            m_StatusProgressBar = Host.StatusBar.AddProgressBar("StatusProgressBar", 200, 0)
                        End If
                    End If
                Else
                    If Not m_StatusProgressBar Is Nothing Then
                        Try
                            m_StatusProgressBar.Remove()
                        Catch
                        Finally
                            m_StatusProgressBar = Nothing
                            Host.StatusBar.Visible = m_StatusBarVisibility
                        End Try
                    End If

                    If Application.StatusProgressVisible Then
                        Application.StatusProgressPercent = 100
                        Application.StatusProgressText = "Done"
                        Application.StatusProgressVisible = False
                    End If
                End If
            End Set
        End Property


        Public ReadOnly Property IsNew As Boolean Implements IControlDataProvider.IsNew
            Get
                ' An ID of 0 is taken to mean the item has not been stored yet.
                Return Me.ID = 0
            End Get

        End Property

        ''' <summary>
        '''  Update the Progressstatus
        ''' </summary>
        Public Overridable Function SetupProgressBar(DefaultSize As Integer, Autosize As Boolean) As ProgressMenuItem

            ' Works only with a form host; without one it falls through and returns Nothing. An
            ' existing progress item is resized to DefaultSize instead of being replaced. AutoSize
            ' is applied in both cases.
            If Not Host Is Nothing AndAlso Not Host.GetFormHost Is Nothing Then
                If m_StatusProgressBar Is Nothing Then
                    m_StatusBarVisibility = Host.StatusBar.Visible
                    Host.ShowStatusBar = True
                    m_StatusProgressBar = Host.StatusBar.AddProgressBar("StatusProgressBar", DefaultSize, 0)
                Else
                    m_StatusProgressBar.SetSize(DefaultSize)
                End If
                m_StatusProgressBar.AutoSize = Autosize
                Return m_StatusProgressBar
            End If

        End Function

#End Region

        ''' <summary>
        ''' Extension point reached through IControlDataProvider.UpdateStatusBar; the base adds
        ''' nothing to the status bar.
        ''' </summary>
        Protected Overridable Sub UpdateStatusBarItems(host As FormHost)

        End Sub

        Private Sub IControlDataProvider_UpdateStatusBar(host As FormHost) Implements IControlDataProvider.UpdateStatusBar
            UpdateStatusBarItems(host)

        End Sub

        ''' <summary>
        ''' Registers a controller in m_migc; nothing is built here.
        ''' MenuItemControllerCheckControlEvent reads the list when a TreeGrid named controlName
        ''' opens a row context menu.
        ''' </summary>
        Protected Sub AddMenuItemController(ByVal menuItemKey As String, ByVal controlName As String, ByVal cellName As String, ByVal ControllerType As MenuItemControllerType)
            Dim mic As New MenuItemController
            mic.BusinessItem = Me
            mic.MenuItemKey = menuItemKey
            mic.ControlName = controlName
            mic.CellName = cellName
            mic.ControllerType = ControllerType
            m_migc.Add(mic)
            mic.Init()
        End Sub

        ''' <summary>
        ''' Builds a TreeGrid's row context menu from the registered controllers whose control name
        ''' matches the grid, compared without regard to case. The event is ignored unless there are
        ''' controllers, the sender is a TreeGrid and the event is a context-menu request.
        ''' </summary>
        Sub MenuItemControllerCheckControlEvent(sender As OblaTec.BW2Browser.Forms.Control, cea As OblaTec.BW2Browser.Forms.ControlEventArg)
            Dim dd As OblaTec.BW2Browser.Tools.MenuBar

            If m_migc.Count > 0 AndAlso TypeOf sender Is TreeGrid AndAlso TypeOf cea Is [TreeGrid].OnShowContextMenu Then


                Dim sm As [TreeGrid].OnShowContextMenu = DirectCast(cea, [TreeGrid].OnShowContextMenu)
                ' Grouped rows, links and negative row indexes get no context menu at all, and any
                ' earlier one is cleared.
                If sm.IsGroupedRow OrElse sm.IsLink OrElse sm.RowIndex < 0 Then
                    DirectCast(sender, TreeGrid).RowContextMenu = Nothing
                    Exit Sub
                End If
                sm = Nothing

                dd = Nothing

                For Each mic As MenuItemController In m_migc

                    If String.Equals(mic.ControlName, sender.Name, StringComparison.InvariantCultureIgnoreCase) Then
                        ' The menu is created for any controller matching the grid, even one
                        ' without the ContextMenu flag. A grid with only such controllers
                        ' therefore receives an empty menu.
                        If dd Is Nothing Then
                            dd = New OblaTec.BW2Browser.Tools.MenuBar
                        End If

                        If (mic.ControllerType And MenuItemControllerType.ContextMenu) = MenuItemControllerType.ContextMenu Then

                            ' An empty key or "---" stands for a separator instead of a menu
                            ' lookup.
                            If mic.MenuItemKey = "" OrElse mic.MenuItemKey = "---" Then
                                dd.AddSeparator()
                            Else
                                Dim mi As OblaTec.BW2Browser.Tools.MenuItem
                                mi = Menus.FindMenuItem(mic.MenuItemKey)
                                ' A found item is used when it is enabled, or when HideIfDisabled
                                ' is not set, in which case it is shown disabled. Keys that
                                ' Menus.FindMenuItem cannot resolve are skipped.
                                If Not mi Is Nothing AndAlso (mi.Enabled OrElse (mic.ControllerType And MenuItemControllerType.HideIfDisabled) <> MenuItemControllerType.HideIfDisabled) Then
                                    ' Inlined controllers add the found item's children directly
                                    ' in its place, each judged by the same enabled and
                                    ' HideIfDisabled rule.
                                    If (mic.ControllerType And MenuItemControllerType.ContextMenuInlined) = MenuItemControllerType.ContextMenuInlined Then

                                        For Each ncm As OblaTec.BW2Browser.Tools.MenuItem In mi.GetChildren
                                            If Not ncm Is Nothing Then
                                                If ncm.Enabled OrElse (mic.ControllerType And MenuItemControllerType.HideIfDisabled) <> MenuItemControllerType.HideIfDisabled Then
                                                    dd.Add(ncm)
                                                    Continue For
                                                End If
                                            End If
                                            ' AndAlso binds tighter than OrElse. A child becomes a
                                            ' separator when it is Nothing, or when it has an
                                            ' empty caption, no picture and size -1. A disabled
                                            ' child that is not blank, under HideIfDisabled, is
                                            ' dropped.
                                            If ncm Is Nothing OrElse ncm.CurrentCaption = "" AndAlso ncm.PictureID = "" AndAlso ncm.Size = -1 Then
                                                dd.AddSeparator()
                                            End If
                                        Next
                                    Else
                                        dd.Add(mi)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                If Not dd Is Nothing Then
                    ' Separators can pile up, for example at the ends or next to each other when
                    ' items are hidden, so they are tidied before the menu is set on the grid.
                    dd.CleanUpSeparators()
                    DirectCast(sender, TreeGrid).RowContextMenu = dd
                End If
            End If
        End Sub

        ''' <summary>
        ''' Overrideable GetMenuProvider
        ''' </summary>
        Public Overridable Function GetMenuProvider() As OblaTec.BW2Browser.Controls.IMenuProvider
            ' Without an override the item supplies no menu provider.
            Return Nothing
        End Function

        ''' <summary>
        ''' Leases a licence for this item's business object. On a LicenseException the user is
        ''' shown a message naming the module, the item is closed, and the exception is rethrown so
        ''' the caller's opening step stops.
        ''' </summary>
        Protected Overridable Sub AssertLeaseObject()
            Try
                ClientLicenseChecker.Instance.LeaseObject(BusinessObject.ID)
            Catch ex As LicenseException
                Dim text As String = String.Format(Me.GetCaptionByKey("ModuleLicenseLeaseFailed"), ex.GetModuleName(Me.Portal))
                Me.ShowInformation(Of IInteractive)(text, "Error", True, Nothing)
                Me.Close()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Treats Nothing and a closed item alike, so callers need a single check before using an
        ''' item.
        ''' </summary>
        Public Shared Function IsNullOrClosed(bi As BusinessItem) As Boolean
            Return bi Is Nothing OrElse bi.IsClosed
        End Function

        ''' <summary>
        ''' Returns True only when it actually closed the item. Nothing and an already closed item
        ''' give False without side effects.
        ''' </summary>
        Public Shared Function CloseItemIfOpen(bi As BusinessItem) As Boolean
            If bi Is Nothing Then
                Return False
            ElseIf bi.IsClosed Then
                Return False
            Else
                bi.Close()
                Return True
            End If
        End Function

        ''' <summary>
        ''' Both recycle-bin checks default to False and only report otherwise when overridden.
        ''' </summary>
        Public Overridable Function IsDeletedToRecycleBin() As Boolean
            Return False
        End Function

        Public Overridable Function WasDeletedToRecycleBin() As Boolean
            Return False
        End Function


#Region "AutoCustomization"
        ''' <summary>
        ''' Sets the given item as this item's background edit item, then shows this item with
        ''' Show(True).
        ''' </summary>
        Public Sub StartAutomaticCustomization(businessObject As BusinessItem)

            Me.SetBackGroundEditItem(businessObject)

            Me.Show(True)
        End Sub

        ''' <summary>
        ''' Order matters: the layout is saved first, then the background link is cleared, edit mode
        ''' is left and the item closes.
        ''' </summary>
        Public Sub EndAutomaticCustomization()
            SaveLayout()
            Me.m_BackGroundEditItem = Nothing
            CallOnLeaveEditmode()
            Me.Close()
        End Sub




#End Region


#Region "IControlDataProvider Implementations"
        ''' <summary>
        ''' Returns Nothing, so this item offers no object actions through the interface.
        ''' </summary>
        Public Function GetObjectActions() As IReadOnlyList(Of ActionInfo) Implements IControlDataProvider.GetObjectActions
            Return Nothing
        End Function

        ''' <summary>
        ''' Saves synchronously, so any exception from Save is thrown here directly rather than
        ''' inside the returned task, which is already completed.
        ''' </summary>
        Private Function IControlDataProvider_Save() As Task Implements IControlDataProvider.Save
            Me.Save()

            Return Task.CompletedTask
        End Function


#End Region

        ''' <summary>
        ''' Passes this item as two arguments of the drop-down form, along with the host's form, so
        ''' Host must be set when this is called.
        ''' </summary>
        Function CreateDropDownForm(controlName As String, dropDown As OblaTec.BW2Browser.Tools.DropDown) As OblaTec.BW2Browser.Tools.DropDownForm Implements IControlDataProvider.CreateDropDownForm
            Return New OblaTec.BW2Browser.Tools.DropDownForm(controlName, dropDown, Me, Me.Host.GetForm, Me)
        End Function
    End Class
End Namespace
