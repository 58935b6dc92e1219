' Lets a form host take part in the visual editor and persist its layout. Property edits arrive by
' name through OnEditPropertyChanged and are mapped onto form settings, button references and
' splitter feature masks. Shared handlers on the edit item pass edits and control events on to the
' selected control, and switch off edit mode on every listed host when the editor is hidden.
' OnGetLayout writes the host's settings and then either a pattern GUID or the container layouts
' to a binary stream, in a fixed field order that a reader must follow. SetLayout reads a layout
' back through OnSetLayout and then fills empty properties of a new business item from user
' settings.
Imports OblaTec.BW2Browser.Common.GlobalVariables

Imports System.ComponentModel
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports System.ComponentModel.Design.Serialization

Namespace Forms

    Partial Public Class FormHost
        Inherits Control
        Implements IScrollable


#Region "General"

        ''' <summary>
        ''' Applies one edited property, identified by its name string, to this host. An
        ''' ExtendedFormHost takes the form-window settings, while any other host takes its
        ''' ID-source and static-item settings. The splitter and navigator names in the second
        ''' Select apply to both kinds, so a name such as ShowToolBar can be handled by the first
        ''' Select and the navigator block is still checked afterwards.
        ''' </summary>
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, Name As String, NewValue As Object) 'Do not change name ! Inherited
            If TypeOf Me Is ExtendedFormHost Then
                Select Case Name
                    Case "AllowMaximize"
                        Me.AllowMaximize = NewValue
                    Case "AllowMinimize"
                        Me.AllowMinimize = NewValue
                    Case "AllowHide"
                        Me.AllowHide = NewValue
                    Case "AllowSizeVertical"
                        Me.AllowSizeVertical = NewValue
                    Case "AllowSizeHorizontal"
                        Me.AllowSizeHorizontal = NewValue
                    ' Only one dimension arrives per call, so the other one is taken from the
                    ' stored size. For example, an edit of Width to 800 with a stored size of
                    ' 600x400 gives 800x400. All four size cases are ignored while m_SetSize is
                    ' True.
                    Case "FormSize.Width"
                        If m_SetSize = False Then
                            Me.FormSize = New Size(NewValue, Me.m_FormSize.Height)
                        End If
                    Case "FormSize.Height"
                        If m_SetSize = False Then
                            Me.FormSize = New Size(Me.m_FormSize.Width, NewValue)
                        End If
                    Case "FormMinSize.Width"
                        If m_SetSize = False Then
                            Me.FormMinSize = New Size(NewValue, Me.m_FormMinSize.Height)
                        End If
                    Case "FormMinSize.Height"
                        If m_SetSize = False Then
                            Me.FormMinSize = New Size(Me.m_FormMinSize.Width, NewValue)
                        End If
                    Case "Style"
                        Me.Style = NewValue
                    Case "ShowMenu"
                        Me.ShowMenu = NewValue
                    Case "ShowToolBar"
                        Me.ShowToolBar = NewValue
                    Case "ShowStatusBar"
                        Me.ShowStatusBar = NewValue
                    Case "ShowActionHistoryBar"
                        Me.ShowActionHistoryBar = NewValue
                    Case "CaptionKey"
                        Me.CaptionKey = NewValue
                    ' The new value is a control GUID, which is resolved to the control itself.
                    ' The button edit properties are then rebuilt from the current OK, Cancel and
                    ' None buttons, so these references have to be set before the rebuild runs.
                    Case "ButtonOK"
                        'Must be sure that other buttons are already loaded
                        m_ButtonOK = GetControlByGUID(NewValue)
                        FillButtonsEditProperties(EditItem)
                    Case "ButtonCancel"
                        'Must be sure that other buttons are already loaded
                        m_ButtonCancel = GetControlByGUID(NewValue)
                        FillButtonsEditProperties(EditItem)
                    Case "ButtonNone"
                        m_ButtonNone = GetControlByGUID(NewValue)
                        FillButtonsEditProperties(EditItem)
                End Select
            Else
                Select Case Name
                    ' Nothing clears the ID source. Any other value must be a Control, otherwise
                    ' DirectCast throws.
                    Case "IDSource"
                        If NewValue Is Nothing Then
                            m_IDSourceControl = Nothing
                        Else
                            m_IDSourceControl = DirectCast(NewValue, Control)
                        End If
                    Case "IDSourceType"
                        m_IDSourceType = NewValue
                    Case "ShowToolBar"
                        Me.ShowToolBar = NewValue
                    Case "ShowStatusBar"
                        Me.ShowStatusBar = NewValue
                    Case "StaticItemGUID"
                        Me.m_StaticItemGUID = NewValue
                End Select
            End If


            ' Runs for every host type after the type-specific handling above.
            Select Case Name
                Case "ShowNavigator"
                    Me.ShowNavigator = NewValue


                ' Sets or clears only the Minimize bit of the layout mask and leaves the Maximize
                ' bit unchanged. For example, a mask of Minimize Or Maximize with False gives
                ' Maximize alone.
                Case "AllowVerticalSplitterMinimize"
                    If NewValue Then
                        Me.m_Layout_AllowedVerticalSplitterFeature = Me.m_Layout_AllowedVerticalSplitterFeature Or OblaTec.BW2Browser.Skin.SplitterFeature.Minimize
                    Else
                        Me.m_Layout_AllowedVerticalSplitterFeature = Me.m_Layout_AllowedVerticalSplitterFeature And Not OblaTec.BW2Browser.Skin.SplitterFeature.Minimize
                    End If
                    ' The current mask is overwritten with the layout mask, so it now matches the
                    ' edited value. Refresh then repaints the splitter with the new features.
                    Me.m_Current_AllowedVerticalSplitterFeature = Me.m_Layout_AllowedVerticalSplitterFeature
                    Me.m_VerticalSplitter.Refresh()
                Case "AllowHorizontalSplitterMinimize"
                    If NewValue Then
                        Me.m_Layout_AllowedHorizontalSplitterFeature = Me.m_Layout_AllowedHorizontalSplitterFeature Or OblaTec.BW2Browser.Skin.SplitterFeature.Minimize
                    Else
                        Me.m_Layout_AllowedHorizontalSplitterFeature = Me.m_Layout_AllowedHorizontalSplitterFeature And Not OblaTec.BW2Browser.Skin.SplitterFeature.Minimize
                    End If
                    Me.m_Current_AllowedHorizontalSplitterFeature = Me.m_Layout_AllowedHorizontalSplitterFeature
                    Me.m_HorizontalSplitter.Refresh()

                ' Same pattern as the Minimize cases, but for the Maximize bit. Again the current
                ' mask is copied from the layout mask.
                Case "AllowVerticalSplitterMaximize"
                    If NewValue Then
                        Me.m_Layout_AllowedVerticalSplitterFeature = Me.m_Layout_AllowedVerticalSplitterFeature Or OblaTec.BW2Browser.Skin.SplitterFeature.Maximize
                    Else
                        Me.m_Layout_AllowedVerticalSplitterFeature = Me.m_Layout_AllowedVerticalSplitterFeature And Not OblaTec.BW2Browser.Skin.SplitterFeature.Maximize
                    End If
                    Me.m_Current_AllowedVerticalSplitterFeature = Me.m_Layout_AllowedVerticalSplitterFeature
                    Me.m_VerticalSplitter.Refresh()


                Case "AllowHorizontalSplitterMaximize"
                    If NewValue Then
                        Me.m_Layout_AllowedHorizontalSplitterFeature = Me.m_Layout_AllowedHorizontalSplitterFeature Or OblaTec.BW2Browser.Skin.SplitterFeature.Maximize
                    Else
                        Me.m_Layout_AllowedHorizontalSplitterFeature = Me.m_Layout_AllowedHorizontalSplitterFeature And Not OblaTec.BW2Browser.Skin.SplitterFeature.Maximize
                    End If
                    Me.m_Current_AllowedHorizontalSplitterFeature = Me.m_Layout_AllowedHorizontalSplitterFeature
                    Me.m_HorizontalSplitter.Refresh()

            End Select


        End Sub
        ''' <summary>
        ''' Shared handler that runs when the editor's visibility changes. Only hiding it has an
        ''' effect: edit mode is switched off on every host in m_HostsToEdit.
        ''' </summary>
        Private Shared Sub m_EditItem_VisibleChanged(ByVal Visible As Boolean) Handles m_EditItem.VisibleChanged
            'Switch off editModes
            Dim a As DictionaryEntry
            Dim i As Integer
            If Visible = False Then
                ' The hosts are copied into an array before SetEditmode is called, so the second
                ' loop does not enumerate m_HostsToEdit while it is being used. With no hosts the
                ' array is empty, GetUpperBound returns -1 and nothing runs.
                Dim oForms(m_HostsToEdit.Count - 1) As Forms.FormHost

                For Each a In m_HostsToEdit
                    oForms(i) = a.Value
                    i += 1
                Next
                For i = 0 To oForms.GetUpperBound(0)
                    oForms(i).SetEditmode(False)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Passes a property edit on to the selected element unless m_NoPropertyRefresh is set. A
        ''' Page is tested first and receives the edit on each of its child controls, with the
        ''' EditItem argument. A Control or ControlContainer receives m_EditItem.CurrentItem
        ''' instead.
        ''' </summary>
        Private Shared Sub m_EditItem_CurrentPropertyChanged(EditItem As BusinessObjects.BusinessItem, sender As BusinessObjects.BusinessProperty, OldValue As Object) Handles m_EditItem.CurrentPropertyChanged
            If Not m_NoPropertyRefresh AndAlso Not m_SelectedControl Is Nothing Then
                If TypeOf m_SelectedControl Is Page Then
                    Dim oPage As Page = CType(m_SelectedControl, Page)
                    Dim a As Integer
                    ' ControlCount of 0 makes the loop run zero times, so an empty page ignores
                    ' the edit.
                    For a = 0 To oPage.ControlCount - 1
                        oPage.Control(a).EditPropertyChanged(EditItem, sender.Name, sender.Value)
                    Next
                ElseIf TypeOf m_SelectedControl Is Control Then

                    Dim oControl As Control = CType(m_SelectedControl, Control)
                    oControl.EditPropertyChanged(m_EditItem.CurrentItem, sender.Name, sender.Value)
                ElseIf TypeOf m_SelectedControl Is ControlContainer Then
                    Dim oContainer As ControlContainer = CType(m_SelectedControl, ControlContainer)
                    oContainer.EditPropertyChanged(m_EditItem.CurrentItem, sender.Name, sender.Value)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Passes a control event on to the selected element. That element must implement
        ''' Design.IEditable, otherwise DirectCast throws.
        ''' </summary>
        Private Shared Sub m_EditItem_CurrentControlEvent(sender As Control, e As ControlEventArg) Handles m_EditItem.CurrentControlEvent
            If Not m_SelectedControl Is Nothing Then
                Dim oControl As Design.IEditable = DirectCast(m_SelectedControl, Design.IEditable)
                oControl.EditControlEvent(m_EditItem.CurrentItem, sender, e)
            End If
        End Sub

        ''' <summary>
        ''' Drops the pattern reference and clears the host, so the next saved layout has no pattern
        ''' flag.
        ''' </summary>
        Friend Sub ResetPattern()
            Me.m_Pattern = Nothing
            Me.Clear()
        End Sub
        ''' <summary>
        ''' Does nothing for an unknown GUID. Otherwise it stores the pattern, clears the host and
        ''' rebuilds the host's style and containers from the pattern type.
        ''' </summary>
        Friend Sub LoadPattern(GUID As String)
            If Me.BusinessItem.Portal.PatternInfos.Exists(GUID) Then
                Me.m_Pattern = Me.BusinessItem.Portal.PatternInfos(GUID)
                Me.Clear()
                Dim oMemoryStream As New System.IO.MemoryStream(Me.m_Pattern.LoadLayout)
                Dim oReader As New IO.BinaryReader(oMemoryStream)

                Select Case Me.m_Pattern.m_Type
                    Case Infos.PatternInfo.PatternType.Layout
                        ' Layout patterns are rejected with an exception, because only container
                        ' patterns are loaded here.
                        Throw New System.Exception

                    Case Infos.PatternInfo.PatternType.HierarchalContainer
                        Me.Style = FormHostStyle.Chain
                        ' Builds a chain holding one container. That container is removed from
                        ' NotToSaves and then loads the pattern itself.
                        Me.m_ChainContainers.Add()
                        Me.m_ChainContainers.NotToSaves.Remove(Me.m_ChainContainers.Item(0))
                        Me.m_ChainContainers.Item(0).LoadPattern(GUID)

                    Case Infos.PatternInfo.PatternType.SingleContainer
                        Me.Style = FormHostStyle.SingleBox
                        ' A single-box host uses only container 0. It loads the pattern and is
                        ' refreshed to show it.
                        Me.m_Containers(0).LoadPattern(GUID)
                        Me.m_Containers(0).Refresh()

                End Select

                oReader.Close()
                oMemoryStream.Close()
            End If
        End Sub

        Friend Sub GetLayout(Writer As IO.BinaryWriter)
            Me.OnGetLayout(Writer)
        End Sub
        ''' <summary>
        ''' Field order is a fixed contract. Any change here must also be made in the reading code,
        ''' which consumes the same sequence of values.
        ''' </summary>
        Protected Overridable Sub OnGetLayout(Writer As IO.BinaryWriter)
            ' Written as an Int32 before all other fields.
            Writer.Write(19)
            Writer.Write(Me.m_Style)
            Writer.Write(Me.m_AllowMaximize)
            Writer.Write(Me.m_AllowMinimize)
            Writer.Write(Me.m_AllowHide)
            Writer.Write(Me.m_AllowSizeHorizontal)
            Writer.Write(Me.m_AllowSizeVertical)
            Writer.Write(Me.m_ShowToolBar)
            Writer.Write(Me.m_ShowMenu)
            Writer.Write(Me.m_ShowStatusBar)
            Writer.Write(False) 'Obsolete, always False
            ' The action history bar visibility is stored as a single byte, unlike the Boolean
            ' fields before it.
            Writer.Write(CByte(Me.m_ActionHistoryBarVisible))

            ' Missing text values are written as empty strings, so each string slot is always
            ' present in the stream.
            If Not Me.m_CaptionKey Is Nothing Then
                Writer.Write(Me.m_CaptionKey)
            Else
                Writer.Write("")
            End If
            Writer.Write(Me.m_FormSize.Width)
            Writer.Write(Me.m_FormSize.Height)
            Writer.Write(Me.m_FormMinSize.Width)
            Writer.Write(Me.m_FormMinSize.Height)

            ' Each button is stored by its control GUID. An empty string marks a button that is
            ' not set.
            If Me.m_ButtonOK Is Nothing Then
                Writer.Write("")
            Else
                Writer.Write(DirectCast(Me.m_ButtonOK, Control).GUID)
            End If

            If Me.m_ButtonCancel Is Nothing Then
                Writer.Write("")
            Else
                Writer.Write(DirectCast(Me.m_ButtonCancel, Control).GUID)
            End If

            If Me.m_ButtonNone Is Nothing Then
                Writer.Write("")
            Else
                Writer.Write(DirectCast(Me.m_ButtonNone, Control).GUID)
            End If

            ' A pattern is stored only as True plus its GUID. The container layouts are written
            ' only when no pattern is set.
            If Not Me.m_Pattern Is Nothing Then
                Writer.Write(True)
                Writer.Write(Me.m_Pattern.GUID)
            Else
                Writer.Write(False)

                ' Chain style writes the chain containers. Styles from 1 to 8 write each entry of
                ' m_Containers in index order. Any other style writes no container data.
                If Me.m_Style = FormHostStyle.Chain Then 'Pattern is hierarchal
                    Me.m_ChainContainers.GetLayoutStream(Writer)
                ElseIf Me.m_Style > 0 AndAlso Me.m_Style < 9 Then
                    Dim a As Integer
                    For a = 0 To Me.m_Containers.GetUpperBound(0)
                        Me.m_Containers(a).GetLayoutStream(Writer)
                    Next
                End If
            End If

            ' These five Booleans always follow, whatever was written for the pattern or
            ' containers.
            Writer.Write(Me.m_ShowNavigator)

            ' Each flag is True only when its bit is set in the layout mask. A vertical mask of
            ' Minimize alone writes True here and False for vertical Maximize below.
            Writer.Write((Me.m_Layout_AllowedVerticalSplitterFeature And OblaTec.BW2Browser.Skin.SplitterFeature.Minimize) = OblaTec.BW2Browser.Skin.SplitterFeature.Minimize)
            Writer.Write((Me.m_Layout_AllowedHorizontalSplitterFeature And OblaTec.BW2Browser.Skin.SplitterFeature.Minimize) = OblaTec.BW2Browser.Skin.SplitterFeature.Minimize)

            Writer.Write((Me.m_Layout_AllowedVerticalSplitterFeature And OblaTec.BW2Browser.Skin.SplitterFeature.Maximize) = OblaTec.BW2Browser.Skin.SplitterFeature.Maximize)
            Writer.Write((Me.m_Layout_AllowedHorizontalSplitterFeature And OblaTec.BW2Browser.Skin.SplitterFeature.Maximize) = OblaTec.BW2Browser.Skin.SplitterFeature.Maximize)

        End Sub

        ''' <summary>
        ''' Checks the required user setting version, applies the layout through OnSetLayout and
        ''' always updates the navigator at the end.
        ''' </summary>
        Public Sub SetLayout(Reader As IO.BinaryReader)
            Me.CheckRequiredUserSettingVersion()

            OnSetLayout(Reader)

            Try
                ' Defaults are only filled in for an item whose ID is 0.
                If Me.m_BusinessItem.ID = 0 Then
                    Dim oControl As KeyValuePair(Of String, Object)
                    For Each oControl In Me.ControlNames
                        If TypeOf oControl.Value Is InputControl Then
                            Dim oControlValue As InputControl = CType(oControl.Value, InputControl)
                            Dim oPropertyName As String = oControlValue.PropertyName
                            ' Three conditions must all hold: the bound property exists, the
                            ' control has AutoTrackDefaults set, and a user setting named
                            ' "PropertyDefault." plus the property name is present.
                            If Me.m_BusinessItem.Properties.Exists(oPropertyName) AndAlso oControlValue.AutoTrackDefaults AndAlso Me.UserSettings.KeyExists("PropertyDefault." + oPropertyName) Then
                                ' A property counts as unset when its display value is empty or,
                                ' for Booleans, when it is False. A stored True replaces False,
                                ' while a stored False changes nothing.
                                If Me.m_BusinessItem.Properties.Item(oPropertyName).DisplayValue("", "") = "" OrElse (Me.m_BusinessItem.Properties.Item(oPropertyName).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean AndAlso CBool(Me.m_BusinessItem.Properties(oPropertyName).Value) = False) Then
                                    With Me.m_BusinessItem.Properties.Item(oPropertyName)
                                        Try
                                            ' The user setting is read with the getter that
                                            ' matches the data type. Colors are stored as ARGB
                                            ' integers, and decimals are read as doubles. A failed
                                            ' read skips only this property.
                                            Select Case .DataType
                                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                                    .Value = Me.UserSettings.GetLong("PropertyDefault." + oPropertyName)
                                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                                    .Value = Me.UserSettings.GetBoolean("PropertyDefault." + oPropertyName)
                                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor
                                                    .Value = Color.FromArgb(Me.UserSettings.GetInteger("PropertyDefault." + oPropertyName))
                                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                                                    .Value = Me.UserSettings.GetDate("PropertyDefault." + oPropertyName)
                                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                                                    .Value = Me.UserSettings.GetDouble("PropertyDefault." + oPropertyName)
                                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                                                    .Value = Me.UserSettings.GetString("PropertyDefault." + oPropertyName)
                                            End Select
                                        Catch

                                        End Try
                                    End With
                                End If
                            End If
                        End If
                    Next
                    ' Marks the item unchanged so the filled-in defaults do not count as edits. If
                    ' anything above throws, the outer Catch skips this call.
                    Me.m_BusinessItem.MarkAsUnchanged()
                End If
            Catch
            End Try

            ' Runs whether or not the default handling above succeeded.
            Me.UpdateNavigator()
        End Sub

        ''' <summary>
        ''' Reports m_SettingLayout, which this file only reads.
        ''' </summary>
        Public ReadOnly Property IsSettingLayout As Boolean
            Get
                Return Me.m_SettingLayout
            End Get
        End Property
#End Region


    End Class

End Namespace
