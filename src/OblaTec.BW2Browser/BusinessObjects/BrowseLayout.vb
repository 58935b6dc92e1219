' Drives the browse dialog. BrowseLayoutItem shows a TreeGrid for a browseable business object or
' group. It applies a search text and validation rules, then in OnLayoutComplete steps through the
' find fields until one yields rows. The result is a single ID returned to its parent BrowseItem,
' all IDs collected, or the grid shown to the user. SetBrowseInfo supplies the search text,
' validation rules and browse info that the layout methods read. Edit mode opens a background
' item, which SaveLayoutStreamBrowseLayout fills with the layout bytes. BrowseMultiSelectItem
' hosts a BrowseMultiSelectClientItem that shows ListItems as a list or a checkable table, and it
' reports OK, Cancel or None through its Button property.
#Region " Imports "

Imports System.IO

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

#End Region

Namespace BusinessObjects

    Partial Public Class BrowseLayoutItem
        Inherits BusinessItem


#Region " Members "

        ''' <summary>
        ''' Margins around the TreeGrid that OnEnterEditmode creates in an empty host; the lower
        ''' margin is larger than the other three.
        ''' </summary>
        Private m_LeftBorder As Integer = 3
        Private m_UpperBorder As Integer = 3
        Private m_RightBorder As Integer = 3
        Private m_LowerBorder As Integer = 10
        ''' <summary>
        ''' Browse target, either a single BusinessObjectInfo or a BusinessObjectGroupInfo;
        ''' GetFindRule handles both cases.
        ''' </summary>
        Private m_BrowseInfo As IBrowseable
        ''' <summary>
        ''' SQL validation rule passed to SetWherePart on every search step.
        ''' </summary>
        Private m_ValidationRuleSQL As String
        ''' <summary>
        ''' Table filter assigned to TreeGrid.TableFilter each time SetTableFilter runs.
        ''' </summary>
        Private m_ValidationRuleTable As String
        ''' <summary>
        ''' Text to search for; when empty no search expression is built and OnLayoutComplete skips
        ''' the find loop.
        ''' </summary>
        Private m_ToFind As String
        Private m_FindFormat As String
        ''' <summary>
        ''' Field names tried in order by the find loop; filled from GetFindFields only when there
        ''' is text to find, so it stays Nothing otherwise.
        ''' </summary>
        Private m_FindFields() As String
        ''' <summary>
        ''' When True the grid is handed to the user even if the search leaves exactly one row.
        ''' </summary>
        Private m_ShowAlways As Boolean = False

#End Region '      Members


        ''' <summary>
        ''' Stores the search setup and loads the user settings that belong to the browse object's
        ''' GUID. It then copies the text to find into Runtime_BrowseForExpression through
        ''' OverrideReadOnly; the change handler of that property refreshes a visible grid.
        ''' </summary>
        Friend Sub SetBrowseInfo(ByVal Info As IBrowseable, _
                                 ByVal ValidationRuleSQL As String, _
                                 ByVal ToFind As String, _
                                 ByVal FindFormat As String, _
                                 Optional ByVal ValidationRuleTable As String = "", _
                                 Optional ByVal ShowAlways As Boolean = False)
            Me.m_BrowseInfo = Info
            Me.m_ValidationRuleSQL = ValidationRuleSQL
            Me.m_ValidationRuleTable = ValidationRuleTable
            Me.m_ToFind = ToFind
            Me.m_FindFormat = FindFormat
            Me.m_ShowAlways = ShowAlways

            ' Read 
            If Info IsNot Nothing Then
                ' The GUID must be set before Read so that the settings of this browse object are
                ' the ones loaded.
                UserSettings.SetBrowseBusinessObjectGuid(Info.GUID)
                UserSettings.Read()
            End If

            ' Find Expression in TG set
            Me.Properties("Runtime_BrowseForExpression").OverrideReadOnly(ToFind)
        End Sub


        Friend Sub AfterSetLayoutStream()
        End Sub


        ''' <summary>
        ''' Applies the first search step (find field 0 or the whole table) once the layout exists,
        ''' but only for a grid that filters locally.
        ''' </summary>
        Friend Sub AfterLayout()
            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If (tg IsNot Nothing) AndAlso (tg.UseLocalFilter()) Then
                SetSearchExpression()
            End If
        End Sub

        ''' <summary>
        ''' Focuses the filter control with the lowest TabIndex; on equal TabIndex the first one
        ''' enumerated wins because the comparison is strict, and with no filter controls nothing
        ''' gets focus.
        ''' </summary>
        Friend Sub SetFirstFilterFocus()
            If Me.Host IsNot Nothing Then
                Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
                If tg IsNot Nothing Then
                    Dim iMin As Integer = Integer.MaxValue
                    Dim aControlToSetFocus As Forms.Control
                    Dim aFilterControl As Forms.Control
                    For Each aFilterControl In tg.GetFilterControls
                        If aFilterControl.TabIndex < iMin Then
                            iMin = aFilterControl.TabIndex
                            aControlToSetFocus = aFilterControl
                        End If
                    Next
                    If aControlToSetFocus IsNot Nothing Then
                        aControlToSetFocus.SetFocus()
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' First search step. With find fields, field 0 is searched through its filter control if
        ''' the grid has one, else through a SQL subquery from GetFindRule. With no fields, or no
        ''' rule for field 0, the text goes to the all-columns filter instead. With no text both
        ''' values stay Nothing and only the validation rules are applied.
        ''' </summary>
        Private Sub SetSearchExpression()
            Dim sSearchRule As String
            Dim s As String
            If Me.m_ToFind <> "" Then
                Me.m_FindFields = Me.GetFindFields
                ' if no FindFields: search in table
                If Me.m_FindFields.Length > 0 Then
                    If Not Me.FilterControlExists(0) Then
                        ' Ceate new SearchRule
                        sSearchRule = Me.GetFindRule(0)
                        ' GetFindRule returns Nothing when no table matches the field prefix;
                        ' Nothing equals "" in a VB string comparison, so this falls back to the
                        ' all-columns search.
                        If sSearchRule = "" Then
                            s = Me.m_ToFind
                        End If
                    Else
                        sSearchRule = ""
                        ' The filter control applies the text itself, so no WHERE rule is added.
                        Me.SetFilter(0, Me.m_ToFind)
                    End If
                Else
                    sSearchRule = ""
                    s = Me.m_ToFind
                End If
            End If
            ' Runs even without text, so the validation table filter and SQL rule are set in every
            ' case.
            Me.SetTableFilter(Me.m_ValidationRuleTable, s)
            Me.SetWherePart(sSearchRule, Me.m_ValidationRuleSQL, False)
        End Sub


        ''' <summary>
        ''' Builds a WHERE fragment that limits the browse ID to rows of the table owning the field.
        ''' The table comes from the field's prefix: for a field Cust_Name the prefix is Cust_,
        ''' giving ( [{IDFIELD}] IN ( SELECT Cust_ID FROM &lt;table&gt; WHERE Cust_Name LIKE
        ''' &lt;escaped text&gt; ) ). Returns Nothing when no business object info is found or no
        ''' table is registered for the prefix.
        ''' </summary>
        Private Function GetFindRule(ByVal Index As Integer) As String
            ' Checked only at index 0; the constant 1=1 gives SetWherePart a rule that keeps every
            ' row.
            If (Index = 0) AndAlso (Me.m_FindFields(Index) = "runtime_browseforvalue") Then
                ' here no restriction
                Return "1=1"
            End If

            Dim aBusinessObjectInfo As BusinessObjectInfo
            Dim sBOInfos() As String
            If TypeOf Me.m_BrowseInfo Is BusinessObjectGroupInfo Then
                ' select the table info from the first business object (all must have the same table info) to find the rules for the table filter
                sBOInfos = Split(CType(Me.m_BrowseInfo, BusinessObjectGroupInfo).MembersID, ",")
                If sBOInfos.Length > 0 Then
                    ' MembersID is a comma-separated list of numeric IDs; the first entry,
                    ' trimmed, picks the info.
                    aBusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(CLng(sBOInfos(0).Trim))
                End If
            Else
                aBusinessObjectInfo = CType(Me.m_BrowseInfo, BusinessObjectInfo)
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''
            ' Subquery more performant in SQL 
            ''''''''''''''''''''''''''''''''''''''''''''''
            If aBusinessObjectInfo IsNot Nothing Then
                ' Reuses sBOInfos for the parts of the field name; everything before the first
                ' underscore, plus the underscore, is the table prefix.
                sBOInfos = Split(Me.m_FindFields(Index), "_")
                Dim sPrefix As String = sBOInfos(0) & "_"

                Dim sTableOld As String = Me.Portal.ConfigurationInfo.GetTableFromPrefix(sPrefix)

                If (sTableOld <> "") AndAlso (sPrefix <> "") Then
                    Dim sSearchExpression As String
                    sSearchExpression = "( [{IDFIELD}] IN ( SELECT " & sPrefix & "ID FROM " & sTableOld
                    ' EscapeSqlLIKE turns the search text into the LIKE operand; {IDFIELD} stays a
                    ' literal placeholder in the returned text.
                    sSearchExpression = sSearchExpression & " WHERE " & Me.m_FindFields(Index) & " LIKE " & TextConverter.EscapeSqlLIKE(Me.m_ToFind, True, True, True)
                    sSearchExpression = sSearchExpression & " ) )"
                    Return sSearchExpression
                End If
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Runs once the layout is built. It hides the tool bar and status bar, gives focus to a
        ''' grid that is alone in its container, validates the grid and, when there is text to find
        ''' and a parent, runs the find loop. Without text, a parent BrowseItem that asks for all
        ''' IDs gets them straight away.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            Me.Host.ShowToolBar = False
            Me.Host.ShowStatusBar = False

            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If tg IsNot Nothing Then
                If tg.Container.ControlCount = 1 Then
                    Forms.FormHost.FocusControl = tg
                End If
                If Me.m_ToFind <> "" Then
                    Me.m_FindFields = Me.GetFindFields
                    ' if no FindFields: search in table
                    If Me.m_FindFields.Length = 0 Then
                        ' Without find fields the text goes straight to the all-columns search
                        ' before ValidateData.
                        Me.SetTableFilter(Me.m_ValidationRuleTable, Me.m_ToFind)
                    End If
                End If
                tg.ValidateData()
            End If

            If TypeOf Me.Host Is ExtendedFormHost Then
                CType(Me.Host, ExtendedFormHost).CaptionKey = "EditBrowseLayout"
            End If

            If (Me.m_ToFind <> "") AndAlso (Me.Parent IsNot Nothing) Then
                Dim aApplication As Application = Me.Application
                aApplication.Hourglass()
                Try
                    ' 0 = found, 1 = search further, 2 = show the browse layout
                    Dim iState As Integer = 1
                    Dim iFindIndex As Integer = 0
                    Do While iState = 1
                        ' Without a grid the state stays 1, so the loop only advances through the
                        ' search steps until the last one sets state 2.
                        If tg IsNot Nothing Then
                            Dim tb As Tools.Table = tg.InnerTable
                            If Me.m_ShowAlways Then
                                iState = 2
                            ElseIf tb.RowCount = 1 Then
                                ' Exactly one row: return its ID if the row may be selected; if
                                ' the parent reports no ID column, the state is left unchanged and
                                ' the next search step runs.
                                Dim sIDColumn As String = CType(Me.Parent, BrowseItem).GetIDColumnName(tg)
                                If sIDColumn <> "" Then
                                    If tg.IsRowSelectable(0) Then
                                        Me.Parent.Properties("ID_Value").Value = CLng(tb.GetValue(0, sIDColumn))
                                        iState = 0
                                    Else
                                        iState = 2
                                    End If
                                End If
                            ElseIf tb.RowCount = 0 Then
                                ' An empty result moves on to the next find field.
                                iState = 1
                            Else
                                ' Several rows: the user chooses in the grid.
                                iState = 2
                            End If
                        End If

                        If iState = 0 Then
                            ' Button 1 is the OK value, the same one the OK buttons of the browse
                            ' dialogs set.
                            Me.Parent.Properties("Button").Value = 1
                            If CType(Me.Parent, BrowseItem).BrowseContext.GetAllIDs Then
                                Me.SetIDs()
                            Else
                                Me.Parent.Hide()
                            End If
                        ElseIf iState = 1 Then
                            If Me.m_FindFields Is Nothing Then
                                ' m_FindFields is only filled when a grid was found here or
                                ' SetSearchExpression ran, so without it there are no steps to
                                ' try.
                                Throw New BW2Exception("No BrowseLayout for this BusinessObject or BusinessObjectGroup")
                            End If
                            ' Resets the filter of the field that just failed before moving on, so
                            ' filters do not pile up.
                            If iFindIndex <= Me.m_FindFields.GetUpperBound(0) Then
                                Me.SetFilter(iFindIndex, "")
                            End If
                            iFindIndex += 1
                            ' Past the last field, step Length searches the whole table and step
                            ' Length+1 gives up. Example with two fields: index 1 tries field 1,
                            ' index 2 the whole table, and index 3 shows the grid.
                            If iFindIndex > Me.m_FindFields.GetUpperBound(0) Then
                                If iFindIndex > Me.m_FindFields.Length Then
                                    Me.SetTableFilter(Me.m_ValidationRuleTable, Me.m_ToFind)
                                    Me.SetWherePart("", Me.m_ValidationRuleSQL, True)
                                    ' The hourglass is lifted while the grid is handed to the user
                                    ' and set again in Finally, so the outer Finally's
                                    ' EndHourglass still has a matching Hourglass call.
                                    aApplication.EndHourglass()
                                    Try
                                        ' State 2 ends the loop after this pass; the iState = 2
                                        ' branch below is not reached in the same pass.
                                        iState = 2
                                        If CType(Me.Parent, BrowseItem).BrowseContext.GetAllIDs Then
                                            Me.SetIDs()
                                        Else
                                            Me.Parent.AwakeHidden(True)
                                        End If
                                    Finally
                                        aApplication.Hourglass()
                                    End Try
                                Else
                                    ' search in table
                                    Me.SetTableFilter(Me.m_ValidationRuleTable, Me.m_ToFind)
                                    Me.SetWherePart("", Me.m_ValidationRuleSQL, True)
                                End If
                            ElseIf Me.FilterControlExists(iFindIndex) Then
                                Me.SetFilter(iFindIndex, Me.m_ToFind)
                            Else
                                ' No filter control for this field: clear the all-columns search
                                ' and restrict through the SQL subquery instead.
                                Me.SetTableFilter(Me.m_ValidationRuleTable, "")
                                Me.SetWherePart(Me.GetFindRule(iFindIndex), Me.m_ValidationRuleSQL, True)
                            End If
                        ElseIf iState = 2 Then
                            ' Same hand-over as the last search step: collect all IDs or show the
                            ' parent with the grid, without the hourglass.
                            aApplication.EndHourglass()
                            Try
                                If CType(Me.Parent, BrowseItem).BrowseContext.GetAllIDs Then
                                    Me.SetIDs()
                                Else
                                    Me.Parent.AwakeHidden(True)
                                End If
                            Finally
                                aApplication.Hourglass()
                            End Try
                        End If
                    Loop
                Finally
                    aApplication.EndHourglass()
                End Try
            ElseIf (TypeOf Me.Parent Is BrowseItem) AndAlso (CType(Me.Parent, BrowseItem).BrowseContext IsNot Nothing) AndAlso (CType(Me.Parent, BrowseItem).BrowseContext.GetAllIDs) Then
                Me.SetIDs()
            End If
        End Sub


        ''' <summary>
        ''' Copies the ID column of every grid row into BrowseContext.SelectedIDs and hides the
        ''' parent. The array starts with 101 slots and grows by 100; 250 rows grow it to 201 and
        ''' then 301 slots before it is trimmed to 250. With no rows or no ID column it is trimmed
        ''' to an empty array.
        ''' </summary>
        Private Sub SetIDs()
            Dim aIDs(100) As Long
            Dim iCount As Integer = 0
            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If tg IsNot Nothing Then
                Dim tb As Tools.Table = tg.InnerTable
                Dim sIDColumn As String = CType(Me.Parent, BrowseItem).GetIDColumnName(tg)
                If sIDColumn <> "" Then
                    For i As Integer = 0 To tb.RowCount - 1
                        If aIDs.GetUpperBound(0) < iCount Then
                            ReDim Preserve aIDs(aIDs.GetUpperBound(0) + 100)
                        End If
                        aIDs(iCount) = CLng(tb.GetValue(i, sIDColumn))
                        iCount += 1
                    Next
                End If
            End If
            ReDim Preserve aIDs(iCount - 1)
            CType(Me.Parent, BrowseItem).BrowseContext.SelectedIDs = aIDs
            Me.Parent.Hide()
        End Sub


        ''' <summary>
        ''' Sets the grid filter control named by find field Index; the find loop passes an empty
        ''' Value to reset a field it has finished with.
        ''' </summary>
        Private Sub SetFilter(ByVal Index As Integer, ByVal Value As String)
            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If tg IsNot Nothing Then
                tg.SetFilterControl(Me.m_FindFields(Index), Value)
            End If
        End Sub

        ''' <summary>
        ''' Index must lie within m_FindFields; both callers only pass indexes already checked
        ''' against its bounds.
        ''' </summary>
        Private Function FilterControlExists(ByVal Index As Integer) As Boolean
            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If (tg IsNot Nothing) AndAlso (tg.ExistsFilterControl(Me.m_FindFields(Index))) Then
                Return True
            Else
                Return False
            End If
        End Function


        ' TableFilter used for Validation of Browse-Input
        ' Find expression for every field that starts with "Find..". fill the corresponding find field
        Private Sub SetTableFilter(ByVal s As String, ByVal AllCols As String)
            ' The first parameter is the validation table filter and the second is the text for
            ' the all-columns search; the text is only passed on when the grid shows its search
            ' box.
            Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
            If tg IsNot Nothing Then
                tg.TableFilter = s
                If tg.ShowTBSearch Then
                    tg.SetAllColumnsFilter(AllCols)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies the stored browse layout bytes to the host through a BinaryReader; an empty
        ''' layout clears and refreshes the host instead. Does nothing without browse info.
        ''' </summary>
        Friend Sub SetLayoutStreamBrowseLayout()
            If Me.m_BrowseInfo Is Nothing Then
                Exit Sub
            End If
            Dim aLayoutAsByteArray() As Byte = Me.m_BrowseInfo.LoadBrowseLayout
            If aLayoutAsByteArray.Length > 0 Then
                Dim copyOfLayoutStream As New MemoryStream(aLayoutAsByteArray)
                Dim copyOfLayoutReader As New BinaryReader(copyOfLayoutStream)
                Me.Host.SetLayout(copyOfLayoutReader)
                copyOfLayoutReader.Close()
                copyOfLayoutStream.Close()

            Else
                Me.Host.Clear()
                Me.Host.Refresh()
            End If

        End Sub

        ''' <summary>
        ''' Writes the host layout into the background edit item opened by OnEnterEditmode, so it
        ''' works only between entering and leaving edit mode. SavePatterns runs before the layout
        ''' is taken, and the XML form is stored only when the item has that property.
        ''' </summary>
        Friend Sub SaveLayoutStreamBrowseLayout()
            If Me.m_BrowseInfo Is Nothing Then
                Exit Sub
            End If
            Me.Host.SavePatterns()

            Dim aLayoutStream As New MemoryStream
            Dim layoutWriter As New BinaryWriter(aLayoutStream)

            Me.Host.GetLayout(layoutWriter)
            Dim aLayoutAsByteArray() As Byte = aLayoutStream.ToArray
            Me.m_BackGroundEditItem.Properties("BrowseLayout").Value = aLayoutAsByteArray
            If Me.m_BackGroundEditItem.Properties.Exists("BusinessObjectInfo_BrowseLayoutXML") Then
                Me.m_BackGroundEditItem.Properties("BusinessObjectInfo_BrowseLayoutXML").Value = Me.Host.GetBrowseLayoutXML
            End If
            Me.m_BackGroundEditItem.Save()

            layoutWriter.Close()
            aLayoutStream.Close()
        End Sub

        ' create metadata item
        Friend Sub OnInitMetaEditItem(ByVal Item As BusinessItem)
            ' The metadata item gets the same browse info but no search text, validation rule or
            ' table filter, so it opens without searching.
            CType(Item, BrowseLayoutItem).SetBrowseInfo(Me.m_BrowseInfo, "", "", "", "", False)
        End Sub


        Protected Overrides Sub OnEnterEditmode()
            ' Opens the background item that SaveLayoutStreamBrowseLayout writes to; it stays open
            ' until OnLeaveEditmode.
            Me.m_BackGroundEditItem = Me.OpenItem(Me.m_BrowseInfo.ID)

            ' if the host does not contain any controls then create topaz table
            Dim hasControl As Boolean = False
            ' Only values that are a Forms.Control count; other named entries do not stop the grid
            ' from being created.
            For Each aPair As KeyValuePair(Of String, Object) In Me.Host.ControlNames
                If TypeOf aPair.Value Is Forms.Control Then
                    hasControl = True
                    Exit For
                End If
            Next
            If Not hasControl Then


                ' set the style of the host to "Single"
                Me.Host.Style = FormHostStyle.SingleBox

                ' create the treegrid control
                Dim aControlContainer As ControlContainer = Me.Host.GetContainer(0)
                Dim newTreeGrid As Forms.Control = Me.Application.Controls.CreateInstance("TreeGrid", aControlContainer)
                aControlContainer.Add(newTreeGrid)

                ' insert the table into the treegrid control
                Dim handsomeRectangle As System.Drawing.Rectangle = aControlContainer.GetRectangle
                newTreeGrid.Position = New System.Drawing.Point(m_LeftBorder, m_UpperBorder)
                ' The grid fills container 0 inside the margins: a 400 by 300 container gives a
                ' grid at (3, 3) of size 394 by 287.
                newTreeGrid.Size = New System.Drawing.Size(handsomeRectangle.Width - m_LeftBorder - m_RightBorder, _
                                                           handsomeRectangle.Height - m_UpperBorder - m_LowerBorder)
                newTreeGrid.Anchor = New Forms.Anchor(True, True, True, True)
                ' Tables is a semicolon-separated list; only the exact, case-sensitive name
                ' tbw2Dimensions triggers the preconfigured dimensions grid.
                Dim tableNames() As String = Split(Me.m_BrowseInfo.Tables, ";")
                Dim i As Integer
                For i = 0 To tableNames.GetUpperBound(0)
                    If tableNames(i) = "tbw2Dimensions" Then
                        Forms.FormHost.SelectedControl = newTreeGrid


                        ' Each setting goes through EditPropertyChanged on the current edit item,
                        ' so it is applied as if set in the editor: dimension rows of this
                        ' business object, opened by Dimension_ID.
                        newTreeGrid.EditPropertyChanged(Forms.FormHost.m_EditItem.CurrentItem, "SQLStatement", "SELECT * FROM tbw2Dimensions")
                        newTreeGrid.EditPropertyChanged(Forms.FormHost.m_EditItem.CurrentItem, "SQLWhere", "Dimension_BOID = " & Me.m_BrowseInfo.ID)
                        newTreeGrid.EditPropertyChanged(Forms.FormHost.m_EditItem.CurrentItem, "DefaultBusinessObjectID", Me.m_BrowseInfo.ID)
                        newTreeGrid.EditPropertyChanged(Forms.FormHost.m_EditItem.CurrentItem, "OpenBusinessObjectColumn", "Dimension_ID")

                        Dim liFields As List = DirectCast(Forms.FormHost.m_EditItem.CurrentItem.Host("ListFields"), List)
                        ' Dimension_Code is selected in the field list, then the ButtonAddFields
                        ' click is replayed through EditControlEvent.
                        liFields.abf.GetItem("Dimension_Code").Selected = True

                        newTreeGrid.EditControlEvent(Forms.FormHost.m_EditItem.CurrentItem, Forms.FormHost.m_EditItem.CurrentItem.Host("ButtonAddFields"), New ControlEventArg("Click"))
                        Exit For
                    End If
                Next
            End If

            Me.RaiseEnterEditmode()
        End Sub


        Protected Overrides Sub OnLeaveEditmode()
            ' Closes and releases the background item; SaveLayoutStreamBrowseLayout must not be
            ' called after this.
            Me.m_BackGroundEditItem.Close()
            Me.m_BackGroundEditItem = Nothing
            Me.RaiseLeaveEditmode()
        End Sub


#Region " Properties "


        Public ReadOnly Property BrowseInfo() As IBrowseable
            Get
                Return Me.m_BrowseInfo
            End Get
        End Property

        Friend ReadOnly Property TextToFind() As String
            Get
                Return Me.m_ToFind
            End Get
        End Property

        Friend ReadOnly Property ShowAlways() As Boolean
            Get
                Return Me.m_ShowAlways
            End Get
        End Property


#End Region


        Protected Overrides Function GetAssignedBusinessSolutionGUID() As String
            If Me.m_BrowseInfo IsNot Nothing Then
                ' Business item created from business solution specific to browse object
                Return Me.m_BrowseInfo.BusinessSolutionGUID
            Else
                ' Business item created for configuration file manager
                Return BusinessSolution.GUID
            End If
        End Function


#Region " Events "

        Protected Overrides Sub OnCreate()
            ' String property written in SetBrowseInfo through OverrideReadOnly; its changes reach
            ' OnPropertyChanged.
            Me.Properties.Add("Runtime_BrowseForExpression", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub


        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

            Select Case sender.Name
                ' Find Expression in TG set
                Case "Runtime_BrowseForExpression"

                    ' Still like in V2: "Frozen" only if not visible
                    If Me.Visible Then
                        Dim tg As TreeGrid = BrowseItem.FindTreeGrid(Me.Host)
                        If tg IsNot Nothing Then
                            tg.RefreshData()
                        End If
                    End If
            End Select

        End Sub

#End Region '      Events


        ''' <summary>
        ''' Overrides without calling the base, so no layout work runs at this point.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            Return
        End Sub

    End Class


    ''' <summary>
    ''' Dialog around a client item that lists ListItems. The client is created by SetBrowseInfo and
    ''' shown in FormHostMain after layout. The result is left in Button as 1 for OK, 0 for Cancel
    ''' and 2 for None.
    ''' </summary>
    Friend Class BrowseMultiSelectItem
        Inherits BusinessItem

#Region " Create "

        Protected Overrides Sub OnCreate()
            Me.Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub

#End Region 'Create

#Region "Create Sub Business Items"

        ''' <summary>
        ''' Created in SetBrowseInfo; its ControlEvent is routed to ClientControlEventHandler until
        ''' DisposeBItem detaches it.
        ''' </summary>
        Private WithEvents m_Client As BrowseMultiSelectClientItem

        ''' <summary>
        ''' Detaches the handler before closing, so the closed client raises no further events here.
        ''' </summary>
        Private Sub DisposeBItem(ByVal BItem As BusinessItem)
            If Not (BItem Is Nothing) Then
                RemoveHandler BItem.ControlEvent, AddressOf ClientControlEventHandler
                BItem.Close()
            End If
        End Sub

        Protected Overrides Sub OnDispose()
            Me.DisposeBItem(Me.m_Client)
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' A double click in a single-select list or grid acts as OK; in multi-select mode it is
        ''' ignored and OK must be pressed.
        ''' </summary>
        Private Sub ClientControlEventHandler(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            If (TypeOf sender Is List) Then
                If Not (DirectCast(sender, List).abf.Type = ListItems.ListItemsType.MultiSelect) Then
                    If (e.Name = "RowDoubleClick") Then
                        Me.Properties("Button").Value = 1
                        Me.Hide()
                    End If
                End If
            ElseIf (TypeOf sender Is TreeGrid) Then
                If (e.Name = "DoubleClickRow") Then
                    If Not CType(sender, Controls.TreeGrid).MultiSelect Then
                        Me.Properties("Button").Value = 1
                        Me.Hide()
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            If Not m_Client Is Nothing Then
                ' The client is shown inside this dialog's FormHostMain control.
                m_Client.Show(CType(Me.Host("FormHostMain"), Forms.FormHost))
            End If
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            If (e.Name = "Click") Then
                Select Case sender.Name
                    Case "ButtonOK"
                        If Not Me.m_Client Is Nothing Then
                            ' Multi-select table checks are copied into the ListItems before
                            ' closing; closing by double click skips this because it only happens
                            ' in single-select mode.
                            m_Client.SetTableSelection()
                        End If
                        Me.Properties("Button").Value = 1
                        Me.Hide()
                    Case "ButtonCancel"
                        Me.Properties("Button").Value = 0
                        Me.Hide()
                    Case "ButtonNone"
                        Me.Properties("Button").Value = 2
                        Me.Hide()
                End Select
            End If
        End Sub

        Public ReadOnly Property Client() As BrowseMultiSelectClientItem
            Get
                Return Me.m_Client
            End Get
        End Property

        ''' <summary>
        ''' ShowAsTable must be set before this call, because it decides which client is created;
        ''' the table client is flagged through m_AsTable. The two CreateItem keys select the table
        ''' and the list client.
        ''' </summary>
        Public Sub SetBrowseInfo(ByVal List As Tools.ListItems, ByVal BusinessSolutionGUID As String)
            Dim clientItem As BusinessItem = Nothing
            If Me.m_ShowAsTable Then
                clientItem = Me.CreateItem("19d40a3b-78cb-43e8-9a50-d23d99ac23fe", False)
                CType(clientItem, BrowseMultiSelectClientItem).m_AsTable = True
            Else
                clientItem = Me.CreateItem("6a49d665-89fb-4dee-a5e6-bba2a4bac2ff", False)
            End If
            If clientItem IsNot Nothing Then
                Me.m_Client = CType(clientItem, BrowseMultiSelectClientItem)
                AddHandler Me.m_Client.ControlEvent, AddressOf Me.ClientControlEventHandler
            End If
            Me.m_Client.SetBrowseInfo(List, BusinessSolutionGUID)
        End Sub

        Private m_ShowAsTable As Boolean = False

        Public Property ShowAsTable() As Boolean
            Get
                Return Me.m_ShowAsTable
            End Get
            Set(ByVal Value As Boolean)
                Me.m_ShowAsTable = Value
            End Set
        End Property

#End Region 'Create Sub Business Items

    End Class


    ''' <summary>
    ''' Shows ListItems either in a List control or, with m_AsTable, in a TreeGrid whose rows it
    ''' fills itself; m_htListKeyTableInfo maps each row's numeric Key back to the list item's key.
    ''' </summary>
    Friend Class BrowseMultiSelectClientItem
        Inherits BusinessItem

        Private m_ListItems As ListItems
        Private m_BusinessSolutionGUID As String
        Private m_htListKeyTableInfo As New Hashtable
        ''' <summary>
        ''' Set by BrowseMultiSelectItem before layout; selects TGMain over ListMain.
        ''' </summary>
        Friend m_AsTable As Boolean = False

#Region " Layout "

        Protected Overrides Sub OnLayoutComplete()
            Me.Host.ShowStatusBar = False
            Me.Host.ShowToolBar = False

            Dim aControl As Forms.Control = Nothing

#Region " With Table "

            If Me.m_AsTable Then
                aControl = Me.Host("TGMain")
            Else

#End Region

                aControl = Me.Host("ListMain")

                Dim aList As List = CType(aControl, List)
                ' The list control takes the ListItems directly; only the table mode needs
                ' FillTable and SetTableSelection.
                aList.Value = Me.m_ListItems
                aList.Refresh()

            End If
            aControl.OriginalSize = New System.Drawing.Size(100, 50)
            aControl.SetFocus()
        End Sub

        Public Sub SetBrowseInfo(ByVal Li As ListItems, ByVal BusinessSolutionGUID As String)
            Me.m_ListItems = Li
            Me.m_BusinessSolutionGUID = BusinessSolutionGUID
        End Sub

        Protected Overrides Function GetAssignedBusinessSolutionGUID() As String
            Return Me.m_BusinessSolutionGUID
        End Function

#End Region 'Layout



        ' D1187, D0177, D0822 Multi Select: as table
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)


            If sender.Name = "TGMain" Then
                ' The grid's own data load is cancelled and FillTable builds the rows from the
                ' ListItems instead.
                If TypeOf e Is TreeGrid.RefreshingData Then
                    Dim aRefreshingDataEvent As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)
                    ' Don't let the TreeGrid refresh the data
                    aRefreshingDataEvent.Handled = True

                    ' Fill the table
                    Me.FillTable(aRefreshingDataEvent.Table)
                ElseIf TypeOf e Is TreeGrid.AfterRefreshingData Then
                    ' Create the filter / sort columns
                    Dim AsTG As TreeGrid = CType(sender, TreeGrid)

                    ' Columns are rebuilt after each refresh: a Checked picture column only in
                    ' multi-select mode, and a read-only Caption.
                    AsTG.Columns.Clear()

                    If m_ListItems.Type = ListItems.ListItemsType.MultiSelect Then
                        AsTG.Columns.AddAsPicture("Checked", "", "checked", "", True, "", False, True, True)
                    End If
                    AsTG.Columns.Add("Caption", "", "Medium", "", False, True, True)
                    AsTG.Columns("Caption").IsReadOnly = True
                ElseIf (e.Name = "SelectRow") OrElse (TypeOf e Is TreeGrid.DoubleClickRow) Then
                    ' In single-select mode, selecting or double-clicking a row marks its list
                    ' item selected at once; multi-select waits for SetTableSelection on OK.
                    If Not (m_ListItems.Type = ListItems.ListItemsType.MultiSelect) Then
                        Dim aTreeGrid As TreeGrid = CType(sender, TreeGrid)
                        Dim rowKey As Long = CLng(aTreeGrid.InnerTable.GetValue(aTreeGrid.InnerTable.CurrentRowIndex, "Key"))
                        Dim liKey As Object = m_htListKeyTableInfo(rowKey)
                        m_ListItems.GetItem(liKey).Selected = True
                    End If
                End If
            End If
        End Sub

        ' Multi Select: as table
        Private Sub FillTable(ByVal tb As Tools.Table)
            ' Clears and refills the grid's table from the ListItems. Row keys start at 2 because
            ' liKey is incremented before use, and items whose key is an empty string get no row.
            ' Example: keys A, "" and B give rows 2 for A and 3 for B.
            If tb Is Nothing Then
                tb = New Tools.Table
            Else
                tb.Clear()
            End If

            ' Columns are added only when missing, so a reused table keeps its schema.
            If Not tb.Columns("Key") Then
                tb.Columns.Add("Key", DataTypeEnum.tString)
            End If
            If Not tb.Columns("Checked") Then
                tb.Columns.Add("Checked", DataTypeEnum.tBoolean)
            End If
            If Not tb.Columns("Caption") Then
                tb.Columns.Add("Caption", DataTypeEnum.tString)
            End If

            m_htListKeyTableInfo.Clear()
            Dim liKey As Long = 1
            For i As Integer = 0 To m_ListItems.Count - 1
                Dim liItem As ListItem = m_ListItems(i)
                Dim addItem As Boolean = True
                If (TypeOf liItem.Key Is String) AndAlso (CStr(liItem.Key) = "") Then
                    addItem = False
                End If
                If addItem Then
                    tb.Rows.Add(1)
                    liKey += 1
                    m_htListKeyTableInfo(liKey) = liItem.Key
                    tb.SetValue(tb.RowCount - 1, "Key", liKey)
                    tb.SetValue(tb.RowCount - 1, "Checked", liItem.Selected)
                    tb.SetValue(tb.RowCount - 1, "Caption", liItem.CurrentCaption)

                    ' set the selected Row
                    If liItem.Selected Then
                        ' The last selected item becomes the current row.
                        tb.CurrentRowIndex = tb.RowCount - 1
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Copies each row's Checked value back to its list item. This runs only for the table in
        ''' multi-select mode, since single-select already set Selected when the row was chosen.
        ''' </summary>
        Friend Sub SetTableSelection()
            If m_AsTable AndAlso (m_ListItems.Type = ListItems.ListItemsType.MultiSelect) Then
                Dim tg As TreeGrid = CType(Me.Host("TGMain"), TreeGrid)
                For i As Integer = 0 To tg.InnerTable.RowCount - 1
                    Dim rowKey As Long = CLng(tg.InnerTable.GetValue(i, "Key"))
                    Dim liKey As Object = m_htListKeyTableInfo(rowKey)
                    m_ListItems.GetItem(liKey).Selected = CBool(tg.InnerTable.GetValue(i, "Checked"))
                Next
            End If
        End Sub

    End Class

End Namespace
