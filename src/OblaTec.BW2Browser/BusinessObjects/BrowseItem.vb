' BrowseItem runs a browse dialog. SetBrowseGUID resolves the browse configuration and reads the
' user settings, and it must run before layout, because OnLayoutComplete passes the stored
' restrictions into a nested BrowseLayoutItem that hosts the grid. Grid events from that layout
' item, and from a separate grid host when the grid sits elsewhere, keep the Selected_IDs,
' ID_Value and Button properties current. OK, Cancel, None or a double-click set Button and hide
' the item. Window placement is written to user settings on hide and restored at layout complete.
Imports System.IO
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Interfaces
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects
	Public Class BrowseItem
		Inherits BusinessItem

		''' <summary>
		''' Resolved from the GUID in SetBrowseGUID; while it is Nothing, OnLayoutComplete creates
		''' no layout item at all.
		''' </summary>
		Friend m_BrowseInfo As IBrowseable
		''' <summary>
		''' Created in OnLayoutComplete, its ControlEvent is routed to
		''' m_LayoutItemControlEventHandler, and it is closed and released in OnDispose.
		''' </summary>
		Friend m_LayoutItem As BrowseLayoutItem

		Private m_SQLRestriction As String
		Private m_TableRestriction As String
		Private m_ToFind As String
		Private m_FindFormat As String
		Private m_AllowMultiSelect As Boolean = False
		Private m_IsVisible As Boolean
		''' <summary>
		''' Holds window placement under the "Browse" key; read in SetBrowseGUID and written in
		''' OnClose, which also writes m_LayoutUserSetting only when this one exists.
		''' </summary>
		Private m_UserSetting As IUserSetting
		Friend m_LayoutUserSetting As IUserSetting

		''' <summary>
		''' When not Nothing, SetGridLayout selects these IDs instead of restoring the last
		''' ID_Value; an empty array selects the first row instead.
		''' </summary>
		Friend m_DefaultSelectedIDs As Long()
		''' <summary>
		''' When set, replaces the grid's inner table: its column 0 becomes the ID column and only
		''' columns 1 onward are shown.
		''' </summary>
		Friend m_ReplaceTable As Table
		Friend m_CurrentCaptionAddition As String = ""
		Private m_ShowAlways As Boolean = False
		''' <summary>
		''' Handed to the layout item as its Runtime_RecommendedBrowseRestrictionSQL property.
		''' </summary>
		Friend m_ValidationRuleRecommendedSQL As String = ""

		''' <summary>
		''' Caption keys for the three buttons; Nothing or empty leaves that button's caption as
		''' laid out.
		''' </summary>
		Private OkButtonCaptionKey As String = Nothing
        Private CancelButtonCaptionKey As String = Nothing
        Private NoneButtonCaptionKey As String = Nothing

        ''' <summary>
        ''' Set when ID_Value is preset and nothing is to be found, so the grid's first SelectRow
        ''' does not overwrite the preset ID.
        ''' </summary>
        Private m_suppressFirstSelectRow As Boolean = False

        Public Sub New()
            m_CloseAfterHide = False
        End Sub

        Private Sub HandleCreatingEvent() Handles MyBase.Creating
			' Results for the caller: Selected_IDs is a comma-separated list, ID_Value the current
			' row's ID (0 when unselectable or None), Button 1 for OK, 0 for Cancel, 2 for None.
			Properties.Add("Selected_IDs", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
			Properties.Add("ID_Value", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
			Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
		End Sub

		''' <summary>
		''' The handler is removed before Close so events raised while the layout item closes are
		''' not handled by this disposing item.
		''' </summary>
		Protected Overrides Sub OnDispose()
			m_TreeGridHost = Nothing
			If Not m_LayoutItem Is Nothing Then
				RemoveHandler m_LayoutItem.ControlEvent, AddressOf m_LayoutItemControlEventHandler
				m_LayoutItem.Close()
				m_LayoutItem = Nothing
			End If
			MyBase.OnDispose()
		End Sub

		''' <summary>
		''' Only an ExtendedFormHost has a form whose placement SaveSettings can read; it casts Host
		''' to that type.
		''' </summary>
		Protected Overrides Sub OnHide()
			If TypeOf Host Is ExtendedFormHost Then
				SaveSettings()
			End If
		End Sub

		''' <summary>
		''' Nothing is persisted unless SetBrowseGUID has run and created the settings.
		''' </summary>
		Protected Overrides Sub OnClose(ByRef cancel As Boolean)
			If Not m_UserSetting Is Nothing Then
				If Not m_LayoutUserSetting Is Nothing Then m_LayoutUserSetting.Write()
				m_UserSetting.Write()
			End If
		End Sub

		Friend Function FillSelectedIDs(ByVal host As FormHost) As String
			Return GetSelectedIDs(FindTreeGrid(host))
		End Function

		''' <summary>
		''' Depth-first search: first a grid directly on this host whose name does not start with
		''' "_", whose page is active and whose container is absent or visible, then nested
		''' FormHosts in ControlNames order. Any exception while probing a grid just skips it;
		''' Nothing comes back when no grid qualifies.
		''' </summary>
		Friend Shared Function FindTreeGrid(ByVal host As FormHost) As TreeGrid
			For Each entry As KeyValuePair(Of String, Object) In host.ControlNames
				If TypeOf entry.Value Is TreeGrid Then
					Dim TG As TreeGrid = CType(entry.Value, TreeGrid)
					Try
						If Not TG.Name.StartsWith("_") AndAlso TG.Page.Active Then
							If TG.Page.Container Is Nothing OrElse TG.Page.Container.Visible Then
								Return TG
							End If
						End If
					Catch
					End Try
				End If
			Next
			For Each entry As KeyValuePair(Of String, Object) In host.ControlNames
				If TypeOf entry.Value Is FormHost Then
					Dim subTG As TreeGrid = FindTreeGrid(CType(entry.Value, FormHost))
					If Not subTG Is Nothing Then Return subTG
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Clicks first snapshot the grid state so the result is current even without a prior
		''' SelectRow; Selected_IDs is searched from the layout item's host, ID_Value from this
		''' host, and a failure keeps the previous values.
		''' </summary>
		Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As ControlEventArg)
			If e.Name = "Click" Then
				Try
					Properties("Selected_IDs").Value = FillSelectedIDs(m_LayoutItem.Host)
					Dim TG As TreeGrid = FindTreeGrid(Host)
					If Not TG Is Nothing Then
						' A current row that cannot be selected yields 0 rather than a stale ID.
						If TG.IsRowSelectable(TG.InnerTable.CurrentRowIndex) Then
							Properties("ID_Value").Value = TG.SelectedItemID
						Else
							Properties("ID_Value").Value = 0L
						End If
					End If
				Catch
				End Try

				Select Case sender.Name
					Case "ButtonOK"
						Ok()
					Case "ButtonCancel"
						Cancel()
					Case "ButtonNone"
						None()
				End Select
			End If
		End Sub

		Public Sub Ok()
			Properties("Button").Value = 1
			Hide()
		End Sub

		Public Sub Cancel()
			Properties("Button").Value = 0
			Hide()
		End Sub

		Public Sub None()
			Properties("Button").Value = 2
			' None clears only ID_Value; Selected_IDs keeps whatever was last selected.
			Properties("ID_Value").Value = 0
			Hide()
		End Sub

		''' <summary>
		''' Both user settings are read here so that LoadSettings, called at layout complete, finds
		''' the stored placement.
		''' </summary>
		Public Sub SetBrowseGUID(ByVal GUID As String, Optional ByVal SQLRestriction As String = "", Optional ByVal ToFind As String = "", Optional ByVal TableRestriction As String = "")
            m_BrowseInfo = Portal.ConfigurationInfo.GetBrowseInfo(GUID)
			m_SQLRestriction = SQLRestriction
			m_TableRestriction = TableRestriction
			m_ToFind = ToFind
			m_UserSetting = Portal.User.GetSetting(m_BrowseInfo.GUID)
			m_UserSetting.Read()
			' A picture is taken only from a BusinessObjectInfo with a non-empty picture ID; other
			' browse infos keep the current PictureKey.
			If TypeOf m_BrowseInfo Is BusinessObjectInfo AndAlso CType(m_BrowseInfo, BusinessObjectInfo).m_PictureID <> "" Then
				PictureKey = CType(m_BrowseInfo, BusinessObjectInfo).m_PictureID
			End If
			m_LayoutUserSetting = Portal.User.GetBrowseSetting(m_BrowseInfo.GUID)
            m_LayoutUserSetting.Read()

            m_Portal.TextElements.GetSQLReplacements(Me)
        End Sub

        Public Property CurrentCaptionAddition() As String
            Get
                Return m_CurrentCaptionAddition
            End Get
            Set(ByVal value As String)
                m_CurrentCaptionAddition = value
            End Set
        End Property

		Public Property AllowMultiSelect() As Boolean
			Set(ByVal value As Boolean)
				m_AllowMultiSelect = value
			End Set
			Get
				Return m_AllowMultiSelect
			End Get
		End Property

		Friend Property FindFormat() As String
			Get
				Return m_FindFormat
			End Get
			Set(ByVal value As String)
				m_FindFormat = value
			End Set
		End Property

        Friend Property ShowAlways() As Boolean
            Get
                Return m_ShowAlways
            End Get
            Set(ByVal value As Boolean)
                m_ShowAlways = value
            End Set
        End Property

		''' <summary>
		''' Layout is Int32 version 1, Boolean maximized, then Int32 X, Y, Width, Height. When
		''' maximized, the host's remembered user rectangle is stored instead of the maximized
		''' bounds. The bytes are taken with ToArray before the writer and stream close.
		''' </summary>
		Private Sub SaveSettings()
			If m_UserSetting Is Nothing Then Exit Sub
			Dim stream As New MemoryStream()
			Dim writer As New BinaryWriter(stream)
			writer.Write(1)
			If CType(Host, ExtendedFormHost).m_Form.WindowState = FormWindowState.Maximized Then
				writer.Write(True)
				writer.Write(CType(Host, ExtendedFormHost).m_UserPos.X)
				writer.Write(CType(Host, ExtendedFormHost).m_UserPos.Y)
				writer.Write(CType(Host, ExtendedFormHost).m_UserSize.Width)
				writer.Write(CType(Host, ExtendedFormHost).m_UserSize.Height)
			Else
				writer.Write(False)
				writer.Write(CType(Host, ExtendedFormHost).m_Form.Location.X)
				writer.Write(CType(Host, ExtendedFormHost).m_Form.Location.Y)
				writer.Write(CType(Host, ExtendedFormHost).m_Form.Size.Width)
				writer.Write(CType(Host, ExtendedFormHost).m_Form.Size.Height)
			End If
			m_UserSetting.SetValue("Browse", stream.ToArray())
			writer.Close()
			stream.Close()
		End Sub

        ''' <summary>
        ''' Reads the layout written by SaveSettings. For example, version 1, True, 10, 20, 800, 600
        ''' gives m_UserPos (10,20), m_UserSize 800x600 and m_UserMax True. With version 0 and the
        ''' maximized flag set, no rectangle is read, matching data that lacked one.
        ''' </summary>
        Private Sub LoadSettings()
            Dim buffer As Byte() = m_UserSetting.GetBytes("Browse")
            If buffer Is Nothing OrElse buffer.Length = 0 Then Exit Sub

            Dim stream As New MemoryStream(buffer)
            Dim reader As New BinaryReader(stream)
            Dim version As Integer = reader.ReadInt32()
            Dim locationSaved As Boolean = reader.ReadBoolean()
            If locationSaved = False Then
                'user fixed positions
                CType(Host, ExtendedFormHost).m_UserPos = New Point(reader.ReadInt32(), reader.ReadInt32())
                CType(Host, ExtendedFormHost).m_UserSize = New Size(reader.ReadInt32(), reader.ReadInt32())
                CType(Host, ExtendedFormHost).m_UserMax = False
            Else
                'user only maximized the screen
                If version > 0 Then
                    CType(Host, ExtendedFormHost).m_UserPos = New Point(reader.ReadInt32(), reader.ReadInt32())
                    CType(Host, ExtendedFormHost).m_UserSize = New Size(reader.ReadInt32(), reader.ReadInt32())
                End If
                CType(Host, ExtendedFormHost).m_UserMax = True
            End If
            reader.Close()
            stream.Close()
            ' A negative top is clamped to 0 so the window does not open above the screen's top
            ' edge.
            If CType(Host, ExtendedFormHost).m_UserPos.Y < 0 Then CType(Host, ExtendedFormHost).m_UserPos.Y = 0
            CType(Host, ExtendedFormHost).m_UseUser = True
        End Sub

        Public ReadOnly Property LayoutItem() As BrowseLayoutItem
            Get
                Return m_LayoutItem
            End Get
        End Property

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Captions are applied after the base layout so the named buttons already exist on
            ' Host.
            SetButtonCaptions()
        End Sub

		''' <summary>
		''' The caption joins the "Browse" caption with the table caption. For example, addition
		''' "Customer" and caption "Orders" give "&lt;Browse caption&gt; Customer (Orders)".
		''' </summary>
		Protected Overrides Sub OnLayoutComplete()
			If Not m_BrowseInfo Is Nothing Then
				If TypeOf Host Is ExtendedFormHost Then
					Dim Title As String = GetCaptionByKey("Browse")
					Dim TableName As String = ""
					If TypeOf m_BrowseInfo Is BusinessObjectInfo Then
						TableName = CType(m_BrowseInfo, BusinessObjectInfo).CurrentCaption
					ElseIf TypeOf m_BrowseInfo Is BusinessObjectGroupInfo Then
						TableName = CType(m_BrowseInfo, BusinessObjectGroupInfo).CurrentCaption
					Else
						TableName = m_BrowseInfo.Code
					End If
					If CurrentCaptionAddition <> "" Then TableName = CurrentCaptionAddition & " (" & TableName & ")"
					Dim FullTitle As String = Title & " " & TableName
					Host.CurrentCaption = FullTitle
					LoadSettings()
				End If
	            Dim MainContainer As OblaTec.BW2Browser.Forms.Control = Host("FormHostMain")
	            ' The layout item is created from a fixed GUID; if creation yields Nothing, no
	            ' grid is shown and the buttons still work.
	            m_LayoutItem = CType(CreateItem("32524489-9748-40bd-a5f6-bf53585b8cc2", False), BrowseLayoutItem)
	            If Not m_LayoutItem Is Nothing Then
	                AddHandler m_LayoutItem.ControlEvent, AddressOf m_LayoutItemControlEventHandler
	                ' Evaluated before SetBrowseInfo, whose loading may raise the first SelectRow
	                ' that this flag swallows.
	                m_suppressFirstSelectRow = CLng(Properties("ID_Value").Value) <> 0 AndAlso m_ToFind = ""
	                m_LayoutItem.SetBrowseInfo(m_BrowseInfo, m_SQLRestriction, m_ToFind, m_FindFormat, m_TableRestriction, m_ShowAlways)
	                If Not BrowseContext Is Nothing Then
	                    m_LayoutItem.BrowseContext = BrowseContext
	                End If
	                ' Each runtime property is set in its own Try so a failure on one neither
	                ' skips the other nor prevents Show.
	                Try
	                    If Not m_LayoutItem.Properties.Exists("Runtime_ValidationRuleSQL") Then
	                        m_LayoutItem.Properties.Add("Runtime_ValidationRuleSQL", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
	                    End If
	                    m_LayoutItem.Properties("Runtime_ValidationRuleSQL").Value = m_SQLRestriction
	                Catch
	                End Try
	                Try
	                    If Not m_LayoutItem.Properties.Exists("Runtime_RecommendedBrowseRestrictionSQL") Then
	                        m_LayoutItem.Properties.Add("Runtime_RecommendedBrowseRestrictionSQL", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
	                    End If
	                    m_LayoutItem.Properties("Runtime_RecommendedBrowseRestrictionSQL").Value = m_ValidationRuleRecommendedSQL
	                Catch
	                End Try
	                ' The layout item is shown inside this host's FormHostMain container.
	                m_LayoutItem.Show(CType(MainContainer, FormHost))
	            End If
			End If
            ' Set even when there is no browse info and no layout item was created.
            m_IsVisible = True
        End Sub

        ''' <summary>
        ''' Assigned by SetGridLayout when the grid sits on a host other than the layout item's
        ''' host, so that host's control events also reach the handler.
        ''' </summary>
        Private WithEvents m_TreeGridHost As FormHost

        Private Sub m_TreeGridHost_ControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg) Handles m_TreeGridHost.ControlEvent
            m_LayoutItemControlEventHandler(sender, e)
        End Sub

        ''' <summary>
        ''' Grid events whose sender name starts with "_" are marked handled and ignored, and
        ''' already handled ones are skipped. SelectRow updates the result, and a double-click does
        ''' the same and acts as OK. Other senders' layout-complete, page activate and page
        ''' deactivate events reapply the grid layout to whichever grid is now found.
        ''' </summary>
        Private Sub m_LayoutItemControlEventHandler(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If TypeOf sender Is TreeGrid Then
                If sender.Name.StartsWith("_") Then
                    e.Handled = True
                    Exit Sub
                End If
                If e.Handled Then
                    Exit Sub
                End If
                If e.Name = "SelectRow" Then
                    If m_suppressFirstSelectRow Then
                        m_suppressFirstSelectRow = False
                        Exit Sub
                    End If
                    Properties("Selected_IDs").Value = GetSelectedIDs(CType(sender, TreeGrid))
                    If CType(sender, TreeGrid).IsRowSelectable(CType(sender, TreeGrid).InnerTable.CurrentRowIndex) Then
                        Properties("ID_Value").Value = sender.SelectedItemID
                    Else
                        Properties("ID_Value").Value = 0L
                    End If
                Else
                    If TypeOf e Is TreeGrid.DoubleClickRow Then
                        Properties("Selected_IDs").Value = GetSelectedIDs(CType(sender, TreeGrid))
                        If CType(sender, TreeGrid).IsRowSelectable(CType(sender, TreeGrid).InnerTable.CurrentRowIndex) Then
                            Properties("ID_Value").Value = sender.SelectedItemID
                        Else
                            Properties("ID_Value").Value = 0L
                        End If
                        Properties("Button").Value = 1
                        Hide()
                    End If
                End If
            Else
                If e.Name = "OnLayoutComplete" Then

                    If sender.Name = "FormHostMain" Then
                        Dim TG As TreeGrid = FindTreeGrid(m_LayoutItem.Host)
                        If Not TG Is Nothing Then
                            SetGridLayout(TG)
                        End If
                    End If
                ElseIf e.Name = "PageDeactivate" Then
                    ' Cleared before searching so SetGridLayout reassigns it for the grid on the
                    ' newly active page.
                    m_TreeGridHost = Nothing
                    Dim TG As TreeGrid = FindTreeGrid(m_LayoutItem.Host)
                    If Not TG Is Nothing Then
                        SetGridLayout(TG)
                    End If
                ElseIf e.Name = "PageActivate" Then
                    Dim TG As TreeGrid = FindTreeGrid(m_LayoutItem.Host)
                    If Not TG Is Nothing Then
                        SetGridLayout(TG)
                    End If
                End If
            End If
        End Sub

        Private Sub SetGridLayout(ByVal TG As TreeGrid)
            ' Also clears m_TreeGridHost when the grid lives on the layout item's own host, whose
            ' events already arrive through ControlEvent.
            If Not TG Is Nothing AndAlso Not TG.Container.Host Is m_LayoutItem.Host Then
                m_TreeGridHost = TG.Container.Host
            Else
                m_TreeGridHost = Nothing
            End If
            If Not m_ReplaceTable Is Nothing Then
                ' Column 0 becomes the ID column and is not added as a visible column, which is
                ' why the loop starts at 1.
                TG.SetIDColumn(m_ReplaceTable.Columns.Column(0).Name)
                TG.InnerTable = m_ReplaceTable
                TG.Columns.Clear()
                For i As Integer = 1 To m_ReplaceTable.Columns.Count - 1
                    TG.Columns.Add(m_ReplaceTable.Columns.Column(i).Name, "", "Medium", "", False, True, True)
                Next
            End If
            Dim hasSelection As Boolean = Not m_DefaultSelectedIDs Is Nothing
            If Not hasSelection Then
                ' The last chosen ID is restored only when no default selection was given.
                TG.SetLastSelectedItemID(CType(Properties("ID_Value").Value, Long))
            End If
            TG.ValidateData()
            TG.ScrollToSelection()
            TG.MultiSelect = m_AllowMultiSelect
            If hasSelection Then
                ' An empty array has upper bound -1; the value in row 0, column 0 is then
                ' selected, provided the table has rows.
                If m_DefaultSelectedIDs.GetUpperBound(0) < 0 Then
                    If TG.InnerTable.RowCount > 0 Then
                        TG.SetSelection(New Long() {CLng(TG.InnerTable.GetValue(0, 0))})
                    End If
                Else
                    TG.SetSelection(m_DefaultSelectedIDs)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stores keys only; the private overload applies them in OnLayout, so this must be called
        ''' before layout to take effect.
        ''' </summary>
        Public Sub SetButtonCaptions(ByVal okCaptionKey As String, ByVal cancelCaptionKey As String, ByVal noneCaptionKey As String)
            OkButtonCaptionKey = okCaptionKey
            CancelButtonCaptionKey = cancelCaptionKey
            NoneButtonCaptionKey = noneCaptionKey
        End Sub

        Private Sub SetButtonCaptions()
            SetButtonCaptionKey("ButtonOK", OkButtonCaptionKey)
            SetButtonCaptionKey("ButtonCancel", CancelButtonCaptionKey)
            SetButtonCaptionKey("ButtonNone", NoneButtonCaptionKey)
        End Sub

        Private Sub SetButtonCaptionKey(ByVal buttonName As String, ByVal captionKey As String)
            If Not String.IsNullOrEmpty(captionKey) Then
                Dim Button As OblaTec.BW2Browser.Controls.Button = CType(Host(buttonName), OblaTec.BW2Browser.Controls.Button)
                ' Assigns only on change, and does nothing for an empty key.
                If Button.CaptionKey <> captionKey Then Button.CaptionKey = captionKey
            End If
        End Sub

        ''' <summary>
        ''' For example, IDs {5, 12} give "5, 12"; no grid or no selection gives "".
        ''' </summary>
        Private Function GetSelectedIDs(ByVal TG As TreeGrid) As String
			Dim sIDs As String = ""
			If Not TG Is Nothing Then
				Dim IDs As Long() = TG.GetSelectedIDs()
				For i As Integer = 0 To IDs.GetUpperBound(0)
					If sIDs <> "" Then sIDs &= ", "
					sIDs &= CStr(IDs(i))
				Next
			End If
			Return sIDs
		End Function

		''' <summary>
		''' Uses the grid's explicit ID column first. Otherwise it takes the first column ending
		''' "_ID" that equals a listed table's prefix plus "ID" ignoring case (prefix "Cust_"
		''' matches "Cust_ID"). For a "Union" entry it accepts Stream_ID or any name with exactly
		''' one underscore. Returns Nothing when no column qualifies.
		''' </summary>
		Friend Function GetIDColumnName(ByVal TG As TreeGrid) As String
			If TG.IDColumn <> "" Then Return TG.IDColumn
			If m_BrowseInfo Is Nothing Then Return Nothing
			Dim Tables As String() = Split(m_BrowseInfo.Tables, ";")
			With TG.InnerTable
				For j As Integer = 0 To .Columns.Count - 1
					Dim ColumnName As String = .Columns.Column(j).Name
					If ColumnName.EndsWith("_ID") Then
						For i As Integer = 0 To Tables.GetUpperBound(0)
							If Portal.ConfigurationInfo.TableExists(Tables(i)) Then
                                If String.Equals(String.Format("{0}ID", Portal.ConfigurationInfo.GetTableInfo(Tables(i)).Prefix), ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                                    Return ColumnName
                                End If
                            ElseIf Tables(i) = "Union" Then
								If ColumnName = "Stream_ID" OrElse Split(ColumnName, "_").Length = 2 Then
									Return ColumnName
								End If
							End If
						Next
					End If
				Next
			End With
			Return Nothing
		End Function

		''' <summary>
		''' Without browse info, the item's own business solution GUID is used.
		''' </summary>
		Protected Overrides Function GetAssignedBusinessSolutionGUID() As String
			If Not m_BrowseInfo Is Nothing Then Return m_BrowseInfo.BusinessSolutionGUID
			Return BusinessSolution.GUID
		End Function

	End Class
End Namespace
