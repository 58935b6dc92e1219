' Shows a list of tags as chips that wrap across lines to the right of a caption. A hosted text
' box lets the user type new tags, a drop-down offers suggestions, and a vertical scroll bar
' appears once the chips need more than MaxLines lines. Typing raises TextChanged events to the
' container. The handler either fills the event's Tags at once or calls AsyncGetTable, whose
' results come back through DataAvailable and ResolvedAsync; the shared counter m_seqno makes sure
' only the newest request is honoured. Adds and removes pass through cancelable TagAdding and
' TagRemoving events, and the list is then laid out again by UpdateAll. Every mouse and keyboard
' hit test reads m_TagMetric, which is index-aligned with m_Tags.
Option Explicit On
Option Strict On
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Web
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global.Mapping
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools

Namespace Controls
    ''' <summary>
    ''' The control keeps two parallel views of its data. m_Tags holds the items, and m_TagMetric
    ''' holds where each one is drawn. Most handlers look up a tag by its metric index i and then
    ''' read m_Tags(i), so the two arrays must be rebuilt together by CalcTabMetric after any change
    ''' to m_Tags.
    ''' </summary>
    <System.ComponentModel.DesignerCategory("TextControls")> Public Class TagInputControl : Inherits OblaTec.BW2Browser.Forms.Control : Implements OblaTec.BW2Browser.Forms.IPropertyControl, IAsyncGetTableConsumer
        ''' <summary>
        ''' The scroll bar's Value is the number of lines scrolled off the top, copied into
        ''' m_FirstVisibleLine. Its Max is the number of lines beyond MaxLines, and it is visible
        ''' only when CalcScrollVertical finds more lines than MaxLines.
        ''' </summary>
        Friend WithEvents m_ScrollV As ScrollBar
        ''' <summary>
        ''' The text box exists only while the control has focus: OnEnter creates it and OnLeave
        ''' releases it. That is why nearly every handler checks it for Nothing before use.
        ''' </summary>
        Private WithEvents m_Input As BW2TextBoxControl
        ''' <summary>
        ''' This is the host form captured in OnEnter. A move of the form closes the suggestion
        ''' list, and its Deactivate event is subscribed only while the tags drop-down is open.
        ''' </summary>
        Private WithEvents m_form As System.Windows.Forms.Form
        ''' <summary>
        ''' Each drop-down is set back to Nothing whenever it is hidden, so a Nothing reference is
        ''' the usual test for "not showing".
        ''' </summary>
        Private WithEvents m_SupportObjectDropDown, m_TagsDropDown As DropDown
        ''' <summary>
        ''' Holds the typed but not yet committed text while the text box does not exist. OnLeave
        ''' copies the box text here, OnEnter puts it back, OnRefresh draws it as plain text, and
        ''' DoAutoComplete submits it.
        ''' </summary>
        Private m_InputText As String = ""
        Private m_Tags As New List(Of TagInput)
        ''' <summary>
        ''' Holds the suggestions currently offered. Each drop-down list item's value is an index
        ''' into this list, and a value at or beyond Count stands for the appended "browse for more"
        ''' entry.
        ''' </summary>
        Private m_DropDownTagslist As New List(Of TagInput)
        Private m_CaptionKey As String = ""
        Private m_CurrentCaption As String = ""
        Private m_RenderingSubStyle As String = ""
        ''' <summary>
        ''' MinLines and MaxLines bound the control's height in lines. Their setters keep MinLines
        ''' strictly below MaxLines.
        ''' </summary>
        Private m_MinLines As Integer = 1
        Private m_MaxLines As Integer = 4
        ''' <summary>
        ''' Holds the height from the previous resize. OnResize subtracts it from the new height to
        ''' find how far the controls below must be shifted.
        ''' </summary>
        Private m_oldHeight As Integer = 18
        Private m_LineHeight As Integer = 20
        ''' <summary>
        ''' Holds the number of layout lines found by CalcTabMetric. It includes an extra line for
        ''' the text box when too little width is left after the last tag.
        ''' </summary>
        Private m_LinesCount As Integer = 1
        Private m_CaptionWidth As Integer = 90
        Private m_SupportObjectWidth As Integer = 26
        Private m_LeftOffset As Integer = 1
        Private m_RightOffset As Integer = 1
        Private m_UpperOffset As Integer = 1
        Private m_LowerOffset As Integer = 1
        Private m_MinInputWidth As Integer = 40
        ''' <summary>
        ''' Holds the number of lines scrolled off the top, mirrored from m_ScrollV.Value.
        ''' CalcScrollVertical resets it to 0 whenever the scroll bar is hidden.
        ''' </summary>
        Private m_FirstVisibleLine As Integer = 1
        ''' <summary>
        ''' The size of the skin's cross image. Its width sets how much of each tag's right edge
        ''' counts as the remove button.
        ''' </summary>
        Private m_CrossButtonSize As Size
        Private m_IsHoverButton As Boolean = False
        Private m_TagHeight As Integer = 18
        ''' <summary>
        ''' Holds the per-tag layout, where entry i describes m_Tags(i). It starts with one empty
        ''' entry until CalcTabMetric rebuilds it with one entry per tag.
        ''' </summary>
        Private m_TagMetric() As TagPosSize = New TagPosSize(0) {}
        ''' <summary>
        ''' Holds the GUID of the business object type chosen in the support-object drop-down. It is
        ''' passed along with every TextChanged so suggestions can be narrowed to that type.
        ''' </summary>
        Private m_SelectedSupportedObjectGUID As String = ""
        Private m_SupportObjectRect As Rectangle
        ''' <summary>
        ''' This list is parallel to m_SupportedBusinessObjects, so index k in both describes the
        ''' same object type. OnRefresh and the drop-down click handler both rely on that alignment.
        ''' </summary>
        Private m_SupportedBusinessObjectsGUID As New List(Of String)
        Private m_SupportedBusinessObjects As New List(Of SupportedBusinessObjectsStructure)
        ''' <summary>
        ''' Holds the area, in control coordinates, where the pending text or the text box
        ''' background is drawn. It is computed by CalcInputControlSize.
        ''' </summary>
        Private m_TextRect As Rectangle
        ''' <summary>
        ''' Holds the tag the popup menu was opened for. The remarks dialog and the object actions
        ''' read it after the menu closes.
        ''' </summary>
        Private m_ActionTag As TagInput
        ''' <summary>
        ''' Holds the tag whose tooltip is currently shown. OnMouseMove compares against it so the
        ''' QueryToolTip event is raised only when the hovered tag changes.
        ''' </summary>
        Private m_ToolTipItem As TagInput
        Private m_HoverTag As TagInput
        ''' <summary>
        ''' The selection anchor and keyboard cursor. Shift extends the selection from it, and the
        ''' arrow keys move it one tag at a time.
        ''' </summary>
        Private m_FirstSelectedTag As TagInput
        ''' <summary>
        ''' Lists the selected tags in the order they were added. Shift ranges started from the
        ''' right are stored anchor-first, in descending index order.
        ''' </summary>
        Private m_SelectedTags As New List(Of TagInput)
        Private m_SelectedDropDownItem As TagInput
        ''' <summary>
        ''' Set when the right button goes down and consumed, then reset, by OnMouseUp, which then
        ''' opens the item popup instead of changing the selection.
        ''' </summary>
        Private m_RightClickRowEnabled As Boolean = False
        Private m_AllowItemActions As Boolean = True
        Private m_AllowEditRemarks As Boolean = False
        ''' <summary>
        ''' Defaults to True, so the container's data provider read-only state feeds into the
        ''' ReadOnly property unless a host turns it off.
        ''' </summary>
        Private m_ReadOnlyByParent As Boolean = True
        ''' <summary>
        ''' Delays the form-deactivation check by 50 ms so that Form.ActiveForm already reflects the
        ''' newly activated window when ControlForm_Deactivated runs.
        ''' </summary>
        Private m_DeactivatedTimer As New System.Windows.Forms.Timer
        ''' <summary>
        ''' Set when Down on the last line clears the selection and returns to the text box. It
        ''' stops the next Down in the text box from being taken as a request for suggestions.
        ''' </summary>
        Private m_SelectedEndline As Boolean = False
        Private m_ShowSupportObjects As Boolean = False
        Private m_LeftInputOffset As Integer = 2
        Private m_SupportRemarks As Boolean = True
        Private m_LastAsyncRequestText As String = ""
        ''' <summary>
        ''' A counter shared with TextChanged. Marking an event as asynchronous stamps it with a new
        ''' value, and HideTagsDropDown increments it too. A result whose stamp no longer matches is
        ''' dropped by TextChanged.Valid. Access is under SyncLock because provider callbacks may
        ''' arrive on another thread.
        ''' </summary>
        Friend m_seqno As Long = 0 ' Async sequence number
        ''' <summary>
        ''' Re-entrancy guard for m_Input_TextChanged, because that handler can write m_Input.Text
        ''' itself, which raises TextChanged again.
        ''' </summary>
        Private m_textchanging As Boolean = False
        ''' <summary>
        ''' Set by Down in an empty-selection text box. On key up it makes m_Input_KeyUp request
        ''' suggestions when no drop-down is open yet.
        ''' </summary>
        Private m_pressedDown As Boolean = False
        ''' <summary>
        ''' Set when Enter is pressed over non-blank text while the user is not navigating the
        ''' drop-down. The TextChanged raised for it carries AutoSelect, so the first match is added
        ''' directly.
        ''' </summary>
        Private m_pressedEnter As Boolean = False
        ''' <summary>
        ''' Becomes True once Up or Down moves within the suggestion list, and stays True only
        ''' across Tab, Enter, Up and Down. With it set, Enter in OnKeyUp commits the highlighted
        ''' entry instead of auto-selecting.
        ''' </summary>
        Private m_navigate As Boolean = False
        ''' <summary>
        ''' The values are tested as bit flags with And in ShowDropDown, so they must stay distinct
        ''' powers of two.
        ''' </summary>
        Private Enum DropDownType As Integer
            SupportObjectDropDown = 1
            TagsDropDown = 2
        End Enum

        Private Structure SupportedBusinessObjectsStructure
            Friend Caption As String
            Friend Keys As String
        End Structure

        ''' <summary>
        ''' posX and posY are in control coordinates, after scrolling has been applied. nrLine is
        ''' the line number counted from 1, independent of scrolling. width may be clamped to the
        ''' available width.
        ''' </summary>
        Private Structure TagPosSize
            Public tag As TagInput
            Public nrLine, posX, posY, width As Integer
        End Structure
        ''' <summary>
        ''' Forces a synchronous auto-complete of any pending text when the control's chain is
        ''' deactivated. This way the typed text becomes a tag, or is cleared, before the control
        ''' loses its context.
        ''' </summary>
        Public Overrides Sub DeActivateChain()
            DoAutoComplete(True)
        End Sub

        ''' <summary>
        ''' Does nothing when the pending text is blank or only whitespace. Otherwise it raises an
        ''' auto-selecting TextChanged. With bForceSynchron set, AsyncGetTable runs the query
        ''' inline, and DataAvailable then clears the pending text immediately.
        ''' </summary>
        Public Sub DoAutoComplete(Optional ByVal bForceSynchron As Boolean = False)

            If Trim(m_InputText) <> "" Then
                Dim ev As New TextChanged(Me)

                ev.Text = m_InputText
                ev.AutoSelect = True
                ev.ForceSync = bForceSynchron
                ev.SupportedObjectGUID = SelectedSupportedObjectGUID

                Container.RaiseControlEvent(Me, ev)
            End If

        End Sub
        ''' <summary>
        ''' Creates the scroll bar through the application's control factory and takes the line
        ''' height and cross-button size from the skin. The deactivation timer is wired here but
        ''' only ever started by ControlForm_Deactivate.
        ''' </summary>
        Public Sub New(ByVal Container As ControlContainer)
            MyBase.New(Container)

            ' The height is always computed in OnResize from the line count, so the user may not
            ' size the control vertically.
            Me.IsSizeableVertical = False

            MyBase.EditItemGUID = "a2f90b10-7db2-49f6-8586-619dc630c496"
            CustomLayoutVersion = 1

            m_ScrollV = DirectCast(Me.Application.Controls.CreateInstance("ScrollBar", Me), ScrollBar)
            m_ScrollV.Visible = False
            m_ScrollV.Min = 0
            m_ScrollV.ValueStep = 1
            ' DisplaySize is expressed in lines, so it tracks MaxLines here and in every place
            ' MaxLines changes.
            m_ScrollV.DisplaySize = m_MaxLines

            ' Resets the layout to a single empty entry until the first CalcTabMetric call.
            ReDim m_TagMetric(0)

            m_LineHeight = Me.Skin.ControlSkin.ControlBaseHeight

            m_DeactivatedTimer.Interval = 50

            AddHandler m_DeactivatedTimer.Tick, AddressOf ControlForm_Deactivated
            m_CrossButtonSize = Me.Skin.ControlSkin.GetImage("TagCrossButton").Size
        End Sub

        ''' <summary>
        ''' Pushes the designer-editable settings into the edit item. The limits keep MinLines
        ''' within 1 to MaxLines and MaxLines at least MinLines, matching the rules the setters
        ''' enforce.
        ''' </summary>
        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
            EditItem.Properties.Item("CaptionKey").Value = CaptionKey
            EditItem.Properties.Item("CaptionWidth").Value = m_CaptionWidth
            EditItem.Properties.Item("MinLines").Value = m_MinLines
            EditItem.Properties.Item("MinLines").MinValue = "1"
            EditItem.Properties.Item("MinLines").MaxValue = CStr(m_MaxLines)

            EditItem.Properties.Item("MaxLines").Value = m_MaxLines
            EditItem.Properties.Item("MaxLines").MinValue = CStr(m_MinLines)

            EditItem.Properties.Item("MinInputWidth").Value = m_MinInputWidth
            EditItem.Properties.Item("AllowItemActions").Value = m_AllowItemActions
            EditItem.Properties.Item("SupportRemarks").Value = m_SupportRemarks

        End Sub

        ''' <summary>
        ''' Applies a designer edit through the public setters so their validation and redraw run.
        ''' The exception is CaptionWidth, which is stored directly and followed by a full Refresh.
        ''' </summary>
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)
            Select Case Name
                Case "CaptionKey" : CaptionKey = CType(NewValue, String)
                Case "CaptionWidth"
                    m_CaptionWidth = CInt(NewValue)
                    Refresh()
                Case "MinLines" : MinLines = CInt(NewValue)
                Case "MaxLines" : MaxLines = CInt(NewValue)
                Case "MinInputWidth" : MinInputWidth = CInt(NewValue)
                Case "AllowItemActions" : AllowItemActions = CBool(NewValue)
                Case "SupportRemarks" : SupportRemarks = CBool(NewValue)
            End Select
        End Sub

        ''' <summary>
        ''' Writes a version number followed by the fields, in the exact order OnSetLayoutStream
        ''' reads them back. A new field has to go at the end, with a higher version and a guarded
        ''' read. For example, a version 1 stream has no SupportRemarks, so readers keep the default
        ''' True.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            ' The literal is an Integer, so this writes a 4-byte Int32 that matches the ReadInt32
            ' on the reading side.
            Writer.Write(2)
            ' VB treats Nothing as equal to "", so this branch also covers a Nothing key.
            ' BinaryWriter.Write rejects a Nothing string.
            If m_CaptionKey = "" Then
                Writer.Write("")
            Else
                Writer.Write(m_CaptionKey)
            End If

            Writer.Write(m_CaptionWidth)
            Writer.Write(m_MinLines)
            Writer.Write(m_MaxLines)
            Writer.Write(m_MinInputWidth)
            Writer.Write(m_AllowItemActions)
            Writer.Write(m_SupportRemarks)

        End Sub

        ''' <summary>
        ''' Reads the stream that OnGetLayoutStream writes. The version prefix is read only when
        ''' CustomLayoutVersion is positive; with version 0 every field keeps its default.
        ''' Afterwards the caption is resolved again, the current height is recorded for the next
        ''' resize, and the scroll bar is resized to MaxLines.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            Dim ver As Integer
            If CustomLayoutVersion > 0 Then
                ver = Reader.ReadInt32()
            End If
            If ver > 0 Then
                m_CaptionKey = Reader.ReadString()

                m_CaptionWidth = Reader.ReadInt32()

                m_MinLines = Reader.ReadInt32()
                m_MaxLines = Reader.ReadInt32()
                m_MinInputWidth = Reader.ReadInt32()
                m_AllowItemActions = Reader.ReadBoolean()
                ' SupportRemarks was added in version 2 of the stream, so older layouts skip this
                ' read and keep the default.
                If ver >= 2 Then
                    m_SupportRemarks = Reader.ReadBoolean()
                End If

            End If
            SetCaption()

            m_oldHeight = Me.Size.Height
            If Not Me.m_ScrollV Is Nothing Then m_ScrollV.DisplaySize = m_MaxLines
            CustomLayoutVersion = 1

        End Sub

        ''' <summary>
        ''' The suggestion list is positioned relative to the container when it is opened, so it is
        ''' closed when the form moves, and focus goes back to the text box.
        ''' </summary>
        Private Sub m_FormMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_form.Move
            HideTagsDropDown()
            If Not m_Input Is Nothing Then
                If Not m_Input.Focused Then m_Input.Focus()
            End If
        End Sub

        ''' <summary>
        ''' Keeps the scroll bar pinned to the control's right edge.
        ''' </summary>
        Protected Overrides Sub OnMove(ByRef rPosition As System.Drawing.Point, ByRef rSize As System.Drawing.Size)
            m_ScrollV.Position = New Point(Me.Size.Width - m_ScrollV.Size.Width, 0)
        End Sub

        Protected Overrides Sub OnFocusSet()
            If Not m_Input Is Nothing Then
                m_Input.Focus()
            End If
        End Sub

        ''' <summary>
        ''' Hit-tests the pointer against each tag rectangle, with borders excluded, and stops at
        ''' the first hit. The rightmost m_CrossButtonSize.Width pixels of a tag count as its remove
        ''' button, but only when editable. For example, with posX 100, width 60 and a cross 12
        ''' wide, x between 148 and 160 hovers the button.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
            Dim pos As New Point(x, y)
            Dim hoverTag As TagInput = Nothing
            Dim indexHoverTag As Integer
            Dim senderSameAsHover As Boolean
            Dim resultTag As TagInput

            m_IsHoverButton = False
            If Not Me.m_TagMetric Is Nothing Then
                For indexHoverTag = 0 To m_TagMetric.GetUpperBound(0)
                    If pos.X > m_TagMetric(indexHoverTag).posX _
                        AndAlso pos.X < m_TagMetric(indexHoverTag).posX + m_TagMetric(indexHoverTag).width _
                        AndAlso pos.Y > m_TagMetric(indexHoverTag).posY AndAlso pos.Y < m_TagMetric(indexHoverTag).posY + m_TagHeight Then

                        If Not Me.ReadOnly AndAlso pos.X > m_TagMetric(indexHoverTag).posX + m_TagMetric(indexHoverTag).width - m_CrossButtonSize.Width _
                            AndAlso pos.X < m_TagMetric(indexHoverTag).posX + m_TagMetric(indexHoverTag).width _
                            AndAlso pos.Y > m_TagMetric(indexHoverTag).posY AndAlso pos.Y < m_TagMetric(indexHoverTag).posY + m_TagHeight Then
                            m_IsHoverButton = True
                        End If

                        ' Relies on m_TagMetric and m_Tags being index-aligned.
                        hoverTag = m_Tags(indexHoverTag)
                        Exit For
                    End If
                Next
            End If
            Dim isTag As Boolean = TypeOf hoverTag Is TagInput
            senderSameAsHover = hoverTag Is m_HoverTag
            ' Redraws on every move over a tag, so the cross-button highlight follows the pointer,
            ' and once more when the pointer leaves all tags.
            If isTag OrElse Not senderSameAsHover Then
                m_HoverTag = hoverTag
                InvalidateDisplay()
            End If

            resultTag = Nothing
            ' Over the remove button no tooltip is wanted, so the result is Nothing there and any
            ' tooltip is closed.
            If Not m_IsHoverButton Then resultTag = hoverTag
            If Not resultTag Is m_ToolTipItem Then

                'ToolTip
                m_ToolTipItem = resultTag
                If resultTag Is Nothing Then
                    Container.ToolTipTextDeActivate()
                Else
                    ' indexHoverTag still holds the matched index here because the loop exited at
                    ' the hit. The tooltip is anchored to that tag's rectangle.
                    ShowToolTip(resultTag.ItemID, resultTag.ItemBOID, resultTag.Text, Me.m_HoverTag.Remarks, New Rectangle(Me.m_TagMetric(indexHoverTag).posX, m_TagMetric(indexHoverTag).posY, m_TagMetric(indexHoverTag).width, m_TagHeight))
                End If
            ElseIf m_IsHoverButton Then
                Container.ToolTipTextDeActivate()
            End If
        End Sub

        ''' <summary>
        ''' Clears hover and tooltip state. It redraws only if a tag had been highlighted.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave()
            Dim redraw As Boolean
            m_IsHoverButton = False
            Container.ToolTipTextDeActivate()
            If Not m_HoverTag Is Nothing Then
                m_HoverTag = Nothing
                redraw = True
            End If
            m_ToolTipItem = Nothing

            If redraw Then
                InvalidateDisplay()
            End If
        End Sub

        ''' <summary>
        ''' Raises TagClicked when a tag body is pressed. A press on the cross of an editable
        ''' control does not count, because OnMouseUp handles removal. A right-button press is
        ''' remembered so that MouseUp opens the popup.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
            Dim pos As New Point(x, y)
            If Not m_HoverTag Is Nothing AndAlso Not m_TagMetric Is Nothing Then
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If pos.X > m_TagMetric(i).posX AndAlso pos.X < (m_TagMetric(i).posX + m_TagMetric(i).width) AndAlso pos.Y > m_TagMetric(i).posY AndAlso pos.Y < (m_TagMetric(i).posY + m_TagHeight) Then
                        Dim ev As New TagClicked(Buttons, m_HoverTag)
                        Dim isTagclicked As Boolean = False
                        If Not Me.ReadOnly Then
                            Dim rectCorss As New Rectangle(m_TagMetric(i).posX + m_TagMetric(i).width - m_CrossButtonSize.Width, m_TagMetric(i).posY, m_CrossButtonSize.Width, m_TagHeight)
                            If Not rectCorss.Contains(pos) Then isTagclicked = True
                        Else
                            isTagclicked = True
                        End If
                        If isTagclicked Then
                            Container.RaiseControlEvent(Me, ev)
                            Exit For
                        End If
                    End If
                Next i
            End If
            If Buttons = Windows.Forms.MouseButtons.Right Then
                m_RightClickRowEnabled = True
            End If
        End Sub

        ''' <summary>
        ''' Runs in priority order, and each case that applies ends the handling. First comes the
        ''' support-object button, then the remove cross, then the right-click popup or selection on
        ''' a tag, and finally a click on empty space, which returns to the text box.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
            Dim pos As New Point(x, y)
            ' show support objects
            If m_SupportedBusinessObjectsGUID.Count > 0 AndAlso x > m_SupportObjectRect.X AndAlso x < m_SupportObjectRect.X + m_SupportObjectRect.Width AndAlso y > m_SupportObjectRect.Y AndAlso y < m_SupportObjectRect.Y + m_SupportObjectRect.Height AndAlso Not Me.ReadOnly Then
                ShowDropDown(DropDownType.SupportObjectDropDown, m_SupportedBusinessObjectsGUID)
                Exit Sub
            End If

            ' remove operation
            If Not m_TagMetric Is Nothing AndAlso Not Me.ReadOnly Then
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If pos.X > m_TagMetric(i).posX AndAlso pos.X < (m_TagMetric(i).posX + m_TagMetric(i).width) AndAlso pos.Y > m_TagMetric(i).posY AndAlso pos.Y < (m_TagMetric(i).posY + m_TagHeight) _
                                        Then
                        Dim rectCorss As New Rectangle(m_TagMetric(i).posX + m_TagMetric(i).width - m_CrossButtonSize.Width, m_TagMetric(i).posY, m_CrossButtonSize.Width, m_TagHeight)
                        If rectCorss.Contains(pos) Then
                            ' Goes through OnRemoveTag so hosts can cancel. No neighbour is
                            ' selected, because the key argument defaults to Keys.None.
                            OnRemoveTag(m_Tags(i))
                            Exit Sub
                        End If
                    End If
                Next i
            End If

            ' An item popup needs a real item (ItemID not 0) and actions allowed. Every other
            ' click on a tag changes the selection.
            If m_RightClickRowEnabled AndAlso Not m_HoverTag Is Nothing AndAlso m_HoverTag.ItemID <> 0 AndAlso m_AllowItemActions Then
                ShowPopUpMenu(m_HoverTag)
            ElseIf Not m_HoverTag Is Nothing Then
                SelectTags()

                ' If the user has scrolled above the last lines, the text box's line is
                ' off-screen, so the box is hidden rather than shown in the wrong place.
                If m_FirstVisibleLine < (m_LinesCount - m_MaxLines) Then
                    If Not m_Input Is Nothing Then m_Input.Hide()
                Else
                    If Not m_Input Is Nothing AndAlso Not m_Input.Visible Then
                        m_Input.Show()
                    End If
                    If Not m_Input Is Nothing AndAlso Not m_Input.Focused Then
                        m_Input.Focus()
                    End If
                End If

                HideTagsDropDown()
            ElseIf m_HoverTag Is Nothing AndAlso Not m_Input Is Nothing Then
                ' A read-only control has no text box to return to.
                If Me.ReadOnly Then Exit Sub
                If Not Me.m_SelectedTags.Count() = 0 Then
                    m_SelectedTags.Clear()
                    InvalidateDisplay()
                End If

                ' set input visible at last line and focus
                If m_ScrollV.Visible Then m_ScrollV.Value = m_ScrollV.Max
                If Not m_Input Is Nothing AndAlso Not m_Input.Visible Then
                    m_Input.Show()

                End If

                ' Focus is not taken while the support-object list is open, because that would
                ' close it.
                If m_SupportObjectDropDown Is Nothing OrElse (Not m_SupportObjectDropDown Is Nothing AndAlso Not m_SupportObjectDropDown.Active) Then
                    If Not m_Input Is Nothing AndAlso Not m_Input.Focused Then
                        m_Input.Focus()
                    End If
                End If

            End If
            m_RightClickRowEnabled = False
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal x As Integer, ByVal y As Integer)
            MyBase.OnDoubleClick(x, y)
            Dim pos As New Point(x, y)
            If Not m_HoverTag Is Nothing AndAlso Not m_TagMetric Is Nothing Then
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If pos.X > m_TagMetric(i).posX AndAlso pos.X < (m_TagMetric(i).posX + m_TagMetric(i).width) AndAlso pos.Y > m_TagMetric(i).posY AndAlso pos.Y < (m_TagMetric(i).posY + m_TagHeight) Then
                        Dim ev As New TagDoubleClicked(m_HoverTag)
                        Dim isTagclicked As Boolean = False
                        If Not Me.ReadOnly Then
                            Dim rectCorss As New Rectangle(m_TagMetric(i).posX + m_TagMetric(i).width - m_CrossButtonSize.Width, m_TagMetric(i).posY, m_CrossButtonSize.Width, m_TagHeight)
                            If Not rectCorss.Contains(pos) Then isTagclicked = True
                        Else
                            isTagclicked = True
                        End If
                        If isTagclicked Then
                            Container.RaiseControlEvent(Me, ev)
                            Exit Sub
                        End If
                    End If
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Arrow keys move the tag selection only when the text box is empty, so caret movement in
        ''' typed text is left alone. Up and Down navigate lines only when no suggestion list is
        ''' active, since m_Input_KeyDown handles them then. Ctrl+A, Ctrl+C and Ctrl+V select, copy
        ''' and paste tags.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean)
            Dim key As Keys = CType(KeyCode, Keys)
            Dim hideDropDown As Boolean = False

            Select Case key
                Case Keys.Left
                    ' is m_Input empty
                    If Not m_Input Is Nothing AndAlso String.IsNullOrEmpty(m_Input.Text) Then
                        hideDropDown = True
                        GoToPreviousTag(ShiftPressed)
                    End If
                Case Keys.Right
                    ' is m_Input empty
                    If Not m_Input Is Nothing AndAlso String.IsNullOrEmpty(m_Input.Text) Then
                        hideDropDown = True
                        GoToNextTag(ShiftPressed)
                    End If
                Case Keys.Up
                    If Me.m_TagsDropDown Is Nothing OrElse Not Me.m_TagsDropDown.Active Then
                        GoToPreviousLine(ShiftPressed)
                    End If
                Case Keys.Down
                    If Me.m_TagsDropDown Is Nothing OrElse Not Me.m_TagsDropDown.Active Then
                        GoToNextLine(ShiftPressed)
                    End If
                Case Keys.A
                    If ControlPressed AndAlso m_Tags.Count > 0 Then
                        m_FirstSelectedTag = m_Tags(0)
                        m_SelectedTags.Clear()
                        m_SelectedTags.AddRange(m_Tags)
                        InvalidateDisplay()
                    End If
                Case Keys.C
                    If ControlPressed Then
                        AddTagsToClipBoard()
                    End If
                Case Keys.V
                    If ControlPressed Then
                        AddTagsFromClipBoard()
                    End If
            End Select

            ' With tags selected, SetInput hides or shows the text box depending on the scroll
            ' position.
            If Not m_SelectedTags.Count() = 0 Then
                SetInput()
            End If

            If hideDropDown Then
                HideTagsDropDown()
            End If
        End Sub

        ''' <summary>
        ''' Key-up actions: Tab or Enter commits the highlighted suggestion, Back or Delete removes
        ''' the selected tags, Escape resets, Home or End moves or extends the selection, and other
        ''' keys scroll back to the text box. Always returns False.
        ''' </summary>
        Protected Overrides Function OnKeyUp(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean

            If m_pressedDown Then
                m_pressedDown = False
            End If

            Dim key As Keys = CType(KeyCode, Keys)

            Select Case key
                Case Keys.Tab, Keys.Enter
                    ' Enter commits here only if it was not already turned into an auto-select in
                    ' m_Input_KeyUp, or if the user navigated the list. Tab always commits.
                    If key = Keys.Tab OrElse (key = Keys.Enter AndAlso (Not m_pressedEnter OrElse m_navigate)) Then
                        If Not m_TagsDropDown Is Nothing AndAlso Not Me.m_TagsDropDown.GetSelectedItemIndex = -1 Then
                            ' CreateListItem appends the browse entry after all tags, so an index
                            ' past the tag list selects it.
                            If m_TagsDropDown.GetSelectedItemIndex < m_DropDownTagslist.Count Then
                                OnAddTag(m_DropDownTagslist(m_TagsDropDown.GetSelectedItemIndex()))
                            Else
                                ShowBrowseForMore()
                            End If
                            HideTagsDropDown()

                            If m_Input.Text <> "" Then m_Input.Clear()
                            If Not m_Input.Focused Then m_Input.Focus()
                        End If
                    End If

                ' The selected tags are removed first, then focus returns to the text box so
                ' typing can continue.
                Case Keys.Back, Keys.Delete
                    OnRemoveTags(key)
                    If Not m_Input.Visible Then
                        m_Input.Show()
                    End If
                    If Not m_Input.Focused Then m_Input.Focus()

                Case Keys.Escape
                    HideTagsDropDown()
                    m_Input.Clear()

                    If m_SelectedTags.Count > 0 Then
                        m_SelectedTags.Clear()
                        InvalidateDisplay()
                    End If

                    If Not m_Input.Focused Then m_Input.Focus()

                ' Acts only while tags are selected. It skips the case where the first tag is
                ' already the sole selection. Shift selects from the first tag through the anchor;
                ' otherwise only the first tag is selected. For example, with A, B, C, D and the
                ' anchor on C, Shift+Home selects A, B, C.
                Case Keys.Home
                    If m_SelectedTags.Count > 0 Then
                        If Not m_Tags Is Nothing AndAlso m_Tags.Count > 0 Then
                            If m_SelectedTags.Count = 0 OrElse m_SelectedTags.Count > 1 OrElse (m_SelectedTags.Count = 1 AndAlso Not m_SelectedTags(0).Equals(m_Tags(0))) Then
                                m_SelectedTags.Clear()
                                If ShiftPressed AndAlso Not m_FirstSelectedTag Is Nothing Then
                                    Dim index As Integer = m_Tags.LastIndexOf(m_FirstSelectedTag)
                                    For i As Integer = 0 To index
                                        m_SelectedTags.Add(m_Tags(i))
                                    Next i
                                Else
                                    m_SelectedTags.Add(CType(m_Tags(0), TagInput))
                                End If

                                If m_ScrollV.Visible Then
                                    m_ScrollV.Value = 0
                                    If Not m_Input Is Nothing Then SetInput()
                                End If
                                InvalidateDisplay()
                            End If
                        End If
                    End If

                ' With Shift, selects from the anchor through the last tag; for example, anchor B
                ' among A, B, C, D gives B, C, D. Without Shift, clears the selection and returns
                ' to the text box. Either way the view scrolls to the bottom line.
                Case Keys.End
                    If m_SelectedTags.Count > 0 Then
                        If ShiftPressed AndAlso Not m_FirstSelectedTag Is Nothing Then
                            Dim index As Integer = m_Tags.LastIndexOf(m_FirstSelectedTag)
                            m_SelectedTags.Clear()
                            For i As Integer = index To m_Tags.Count - 1
                                m_SelectedTags.Add(m_Tags(i))
                            Next i
                            InvalidateDisplay()
                        Else
                            If m_SelectedTags.Count <> 0 Then
                                m_SelectedTags.Clear()
                                InvalidateDisplay()
                            End If
                            If Not m_Input Is Nothing Then
                                If Not m_Input.Visible Then
                                    m_Input.Show()
                                End If
                                If Not m_Input.Focused Then
                                    m_Input.Focus()
                                End If
                            End If
                        End If
                        If m_ScrollV.Visible Then m_ScrollV.Value = m_ScrollV.Max
                    End If

                ' Any other key typed while scrolled up brings the text box line back into view.
                ' The arrow keys are excluded because they navigate instead.
                Case Else
                    If m_ScrollV.Visible AndAlso Not m_Input Is Nothing AndAlso Not m_Input.Visible _
                    AndAlso key <> Keys.Left AndAlso key <> Keys.Right _
                    AndAlso key <> Keys.Up AndAlso key <> Keys.Down Then
                        m_ScrollV.Value = m_ScrollV.Max
                        m_Input.Show()
                    End If
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Runs on the GUI thread through TextChanged.Resolve once an asynchronous lookup has
        ''' filled the event. With AutoSelect, the first result is added as a tag; otherwise the
        ''' results are shown or the list is closed. Exceptions are swallowed so a late or failed
        ''' result cannot break the UI.
        ''' </summary>
        Friend Sub ResolvedAsync(ByVal textChanged As TextChanged)
            Try
                ' Doing AutoNavigate ?
                If textChanged.AutoSelect AndAlso textChanged.Tags.Count > 0 Then
                    OnAddTag(textChanged.Tags(0))
                    HideTagsDropDown()

                Else

                    'Display dropdown with found tags
                    If Not textChanged.Tags Is Nothing AndAlso textChanged.Tags.Count > 0 AndAlso textChanged.ShowDropDown Then
                        m_DropDownTagslist = textChanged.Tags
                        ShowDropDown(DropDownType.TagsDropDown, textChanged.Tags, textChanged.ResultsCount, textChanged.ShowBrowseForMore)
                    Else
                        HideTagsDropDown()
                        m_DropDownTagslist.Clear()
                    End If
                End If

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' On release of Down with no list open, suggestions are requested for the current text. On
        ''' release of Enter, the text-change path runs again while m_pressedEnter is still True, so
        ''' its TextChanged carries AutoSelect; the flag is cleared afterwards.
        ''' </summary>
        Private Sub m_Input_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_Input.KeyUp
            If m_pressedDown Then
                m_pressedDown = False
                If Me.m_TagsDropDown Is Nothing Then
                    Dim textChanged As New TextChanged(Me)
                    textChanged.Text = m_Input.Text()
                    textChanged.SupportedObjectGUID = SelectedSupportedObjectGUID
                    Container.RaiseControlEvent(Me, textChanged)
                    Return
                End If
            End If
            ' Process enter key
            If m_pressedEnter Then
                m_Input_TextChanged(m_Input, e)
                m_pressedEnter = False
            End If
        End Sub

        ''' <summary>
        ''' Every edit of the text clears the tag selection and asks the container for suggestions.
        ''' If the handler switched the event to asynchronous, results arrive later through
        ''' ResolvedAsync. Otherwise the list is shown, or closed with the text box synced to the
        ''' possibly rewritten text. Emptying the text box closes the list.
        ''' </summary>
        Private Sub m_Input_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Input.TextChanged
            ' Ignore recursive calls
            If m_textchanging Then Return
            m_textchanging = True
            Try
                m_SelectedDropDownItem = Nothing
                If Not String.IsNullOrEmpty(m_Input.Text()) Then

                    If Not m_SelectedTags.Count() = 0 Then
                        m_SelectedTags.Clear()
                        InvalidateDisplay()
                    End If
                    Try
                        Dim textChanged As New TextChanged(Me)
                        textChanged.Text = m_Input.Text
                        textChanged.AutoSelect = m_pressedEnter
                        If m_SupportedBusinessObjectsGUID.Count > 0 AndAlso Not m_SelectedSupportedObjectGUID Is Nothing Then
                            textChanged.SupportedObjectGUID = m_SelectedSupportedObjectGUID
                        End If

                        Container.RaiseControlEvent(Me, textChanged)
                        ' ResolveAsync means the handler called AsyncGetTable. Tags are still
                        ' empty here and are delivered later on the GUI thread.
                        If textChanged.ResolveAsync Then Return
                        'Display dropdown with found tags
                        If Not textChanged.Tags Is Nothing AndAlso textChanged.Tags.Count > 0 AndAlso textChanged.ShowDropDown Then
                            m_DropDownTagslist = textChanged.Tags
                            ShowDropDown(DropDownType.TagsDropDown, textChanged.Tags, textChanged.ResultsCount, textChanged.ShowBrowseForMore)
                        Else
                            HideTagsDropDown()
                            ' The handler may rewrite Text, for example clearing it after adding a
                            ' tag. Writing it back raises TextChanged again, which the
                            ' m_textchanging guard ignores.
                            If Not m_Input Is Nothing AndAlso m_Input.Text <> textChanged.Text Then m_Input.Text = textChanged.Text
                            If Not m_Input.Focused Then m_Input.Focus()
                            m_DropDownTagslist.Clear()
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    HideTagsDropDown()
                    m_DropDownTagslist.Clear()
                End If
            Finally
                m_textchanging = False
            End Try
        End Sub

        ''' <summary>
        ''' Every key press resets the Down and Enter flags. Any key other than Tab, Enter, Up or
        ''' Down ends drop-down navigation, so Enter then auto-selects again instead of committing
        ''' the highlighted entry.
        ''' </summary>
        Private Sub m_Input_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_Input.KeyDown
            Dim key As Keys = e.KeyCode

            'reset
            m_pressedDown = False
            m_pressedEnter = False

            Select Case key
                Case Keys.Tab, Keys.Enter, Keys.Up, Keys.Down
                Case Else
                    m_navigate = False
            End Select
            ' Down requests suggestions only when no tags are selected and the previous Down did
            ' not just leave the last line.
            If m_SelectedTags.Count = 0 AndAlso key = Keys.Down AndAlso Not m_SelectedEndline Then
                m_pressedDown = True
            Else
                m_SelectedEndline = False
            End If
            If key = Keys.Enter AndAlso Trim(m_Input.Text) <> "" AndAlso Not m_navigate Then
                m_pressedEnter = True
            End If

            ' move dropdown
            If Not m_TagsDropDown Is Nothing Then
                Select Case key
                    Case Keys.Up
                        If Not m_TagsDropDown Is Nothing AndAlso m_TagsDropDown.Active Then
                            m_TagsDropDown.MoveToPreviousItem()
                            If m_TagsDropDown.GetSelectedItemIndex < m_DropDownTagslist.Count Then
                                m_SelectedDropDownItem = m_DropDownTagslist(m_TagsDropDown.GetSelectedItemIndex())
                            End If
                        End If
                        m_navigate = True
                        e.Handled = True
                        Return
                    Case Keys.Down
                        If Not m_TagsDropDown Is Nothing AndAlso m_TagsDropDown.Active Then
                            m_TagsDropDown.MoveToNextItem()
                            If m_TagsDropDown.GetSelectedItemIndex < m_DropDownTagslist.Count Then
                                m_SelectedDropDownItem = m_DropDownTagslist(m_TagsDropDown.GetSelectedItemIndex())
                            End If
                        End If
                        m_navigate = True
                        e.Handled = True
                        Return

                End Select
            End If

            'ctrl-v
            If key = Keys.V AndAlso e.Control AndAlso Clipboard.ContainsData(GetType(TagInput).FullName) Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If

        End Sub

        ''' <summary>
        ''' The value is the index that CreateListItem gave the object type, which is also its index
        ''' in the GUID list. Pending text is looked up again for the new type, so the suggestions
        ''' match the new choice.
        ''' </summary>
        Private Sub m_SupportObjectDropDown_Click(ByVal sender As DropDown, ByVal Value As Object) Handles m_SupportObjectDropDown.Click
            If Not Value Is Nothing Then
                m_SelectedSupportedObjectGUID = m_SupportedBusinessObjectsGUID.Item(CInt(Value))
                If Not m_Input Is Nothing AndAlso Not String.IsNullOrEmpty(m_Input.Text) Then
                    Dim textChanged As New TextChanged(Me)

                    textChanged.Text = m_Input.Text
                    textChanged.SupportedObjectGUID = m_SelectedSupportedObjectGUID
                    Container.RaiseControlEvent(Me, textChanged)

                    If Not textChanged.Tags Is Nothing AndAlso textChanged.Tags.Count > 0 AndAlso textChanged.ShowDropDown Then
                        m_DropDownTagslist = textChanged.Tags
                        ShowDropDown(DropDownType.TagsDropDown, textChanged.Tags, textChanged.ResultsCount, textChanged.ShowBrowseForMore)
                    Else
                        HideTagsDropDown()
                    End If
                End If
                InvalidateDisplay()
                If Not m_Input Is Nothing AndAlso Not m_Input.Focused Then
                    m_Input.Focus()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Values below the tag count pick a suggestion. The appended browse entry has a larger
        ''' value and opens BrowseForMore instead.
        ''' </summary>
        Private Sub m_TagsDropDown_Click(ByVal sender As DropDown, ByVal Value As Object) Handles m_TagsDropDown.Click
            If Not Value Is Nothing Then
                Dim i As Integer = CInt(Value)
                If i < m_DropDownTagslist.Count Then
                    OnAddTag(m_DropDownTagslist(i))
                    If Not m_Input Is Nothing AndAlso m_Input.Visible Then
                        m_Input.Clear()
                        If Not m_Input.Focused Then
                            m_Input.Focus()
                        End If
                    End If
                Else
                    ShowBrowseForMore()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The scroll value becomes the first visible line. The layout is recomputed because
        ''' CalcTabMetric shifts posY by the scrolled lines.
        ''' </summary>
        Private Sub m_ScrollV_Change() Handles m_ScrollV.Change
            m_FirstVisibleLine = m_ScrollV.Value
            CalcTabMetric()
            InvalidateDisplay()
        End Sub

        Private Sub m_ScrollV_Scroll() Handles m_ScrollV.Scroll
            m_ScrollV_Change()
        End Sub

        ''' <summary>
        ''' Called by the provider with the TextChanged passed as the custom object. Results from
        ''' outdated requests are dropped by Valid. The container converts the table in the
        ''' AsyncDataAvailable event. If it handled an auto-select, the text is cleared and the
        ''' layout refreshed so the new tag shows.
        ''' </summary>
        Public Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Tools.Table) Implements IAsyncGetTableConsumer.DataAvailable
            Dim tc As TextChanged = CType(customObject, TextChanged)
            If tc.Valid Then
                m_LastAsyncRequestText = tc.Text
                Dim e As New AsyncDataAvailable(tc, t)
                Container.RaiseControlEvent(Me, e)
                If tc.AutoSelect AndAlso tc.Handled Then
                    m_InputText = ""
                    HideTagsDropDown()
                    If Not m_Input Is Nothing Then
                        m_Input.Text = ""
                        UpdateAll()
                        If Not m_Input.Focused Then m_Input.Focus()
                    End If
                ElseIf tc.AutoSelect AndAlso tc.ForceSync Then
                    m_InputText = ""
                    HideTagsDropDown()
                    HideInput()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Failed lookups are ignored, so the suggestion list simply stays as it was.
        ''' </summary>
        Public Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As System.Exception, ByRef retry As Boolean) Implements IAsyncGetTableConsumer.DataRequestFailed
        End Sub

        Public Event Disposed1 As IAsyncGetTableConsumer.DisposedEventHandler Implements IAsyncGetTableConsumer.Disposed

        Private m_bgGetter As AsyncGetTableProvider = Nothing
        Private m_suspendModify As Boolean = False
        Private m_setModify As Boolean = False
        Private m_readOnly As Boolean = False

        ''' <summary>
        ''' The provider is created lazily and started on first use, with an extra wait time of 500.
        ''' OnDispose stops it.
        ''' </summary>
        Public ReadOnly Property AsyncGetTableProvider() As AsyncGetTableProvider
            <System.Diagnostics.DebuggerStepThrough()> Get
                If m_bgGetter Is Nothing Then
                    m_bgGetter = New AsyncGetTableProvider(Portal.CurrentInstance)
                    m_bgGetter.ExtraWaitTime = 500
                    m_bgGetter.Start()
                End If
                Return m_bgGetter
            End Get
        End Property

        ''' <summary>
        ''' Resetting before each request means only the latest request of this control gets an
        ''' answer.
        ''' </summary>
        Public Sub AsyncGetTable(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object)
            ' --- A control ppropably only needs one request at a time (only listen to most recent request)
            Me.AsyncGetTableProvider.Reset()
            Me.AsyncGetTableProvider.GetTable(consumer, sql, customObj)
        End Sub

        ''' <summary>
        ''' A forced-synchronous event is answered inline by GetTable and DataAvailable. Otherwise
        ''' setting ResolveAsync stamps the event with a new sequence number, which makes any
        ''' earlier pending result invalid.
        ''' </summary>
        Public Sub AsyncGetTable(ByVal ev As TextChanged, ByVal sql As String)
            If ev.ForceSync Then
                Dim t As Tools.Table = GetTable(sql)
                DataAvailable(Me.AsyncGetTableProvider, ev, t)
                Return
            End If
            Me.AsyncGetTableProvider.Reset()
            ev.ResolveAsync = True
            Me.AsyncGetTableProvider.GetTable(Me, sql, ev)
        End Sub

        ''' <summary>
        ''' Starts a batch. While suspended, SetTagCollectionModified only records that a change
        ''' happened, and AddTag or RemoveTag skip relayout. The flag is a plain Boolean, so batches
        ''' do not nest.
        ''' </summary>
        Public Sub SuspendModify()
            m_suspendModify = True
        End Sub

        ''' <summary>
        ''' Ends a batch. A deferred change raises a single TagCollectionModified, unless
        ''' RaiseModifyIfRequired is False, and the layout is refreshed once through UpdateAfterAdd,
        ''' even after removals.
        ''' </summary>
        Public Sub ResumeModify(Optional ByVal RaiseModifyIfRequired As Boolean = True)
            m_suspendModify = False
            If m_setModify Then
                m_setModify = False
                Modified = True
                If RaiseModifyIfRequired Then
                    SetTagCollectionModified()
                End If
            End If
            UpdateAfterAdd()
        End Sub

        ''' <summary>
        ''' Marks the control modified and notifies the container. Inside a batch, it only records
        ''' the change for ResumeModify.
        ''' </summary>
        Private Sub SetTagCollectionModified()
            If m_suspendModify Then
                m_setModify = True
                Return
            End If
            Modified = True
            Dim ev As New TagCollectionModified
            Container.RaiseControlEvent(Me, ev)
        End Sub

        ''' <summary>
        ''' Builds tags straight from the portal cache without TagAdding events. Zero ids and ids
        ''' the cache cannot map to a business object are skipped. The explicit
        ''' SetTagCollectionModified inside the batch means one modification event fires even if no
        ''' tag was added, for example with ids {0}.
        ''' </summary>
        Public Sub AddTagsFromIDs(ByVal ids() As Long, Optional ByVal fmt As String = "Long")
            SuspendModify()
            Dim currentPortal As Portal = Me.Application.Portal
            For i As Integer = 0 To ids.GetUpperBound(0)
                If ids(i) <> 0 Then
                    Dim boid As Long = currentPortal.Cache.GetItemBOID(ids(i))
                    Dim tag As New TagInput
                    If boid <> 0 Then
                        Dim boi As Infos.BusinessObjectInfo = currentPortal.ConfigurationInfo.BusinessObjectInfos(boid)
                        tag.ItemID = ids(i)
                        tag.IconKey = boi.PictureKey
                        tag.ItemBOID = boid
                        tag.Text = currentPortal.Cache.GetItemText(tag.ItemID, fmt).Trim()
                        AddTag(tag)
                    End If
                End If
            Next i
            SetTagCollectionModified()
            ResumeModify(True)
        End Sub

        ''' <summary>
        ''' The effective read-only state combines the control's own flag, focusability, Enabled,
        ''' and optionally the parent data provider. The setter stores only the own flag, then hides
        ''' or restores input based on the combined result, which can stay True after assigning
        ''' False.
        ''' </summary>
        Public Property [ReadOnly]() As Boolean
            Get
                Return m_readOnly OrElse Not CanReceiveFocus OrElse Not Enabled OrElse (ReadOnlyByParent AndAlso Container.ControlDataProvider.ReadOnly)
            End Get
            Set(ByVal value As Boolean)
                m_readOnly = value
                If Me.ReadOnly Then
                    HideTagsDropDown()
                    HideInput()
                Else
                    SetInput()
                End If
                InvalidateDisplay()
            End Set
        End Property

        Public Property ReadOnlyByParent() As Boolean
            Get
                Return m_ReadOnlyByParent
            End Get
            Set(ByVal value As Boolean)
                m_ReadOnlyByParent = value
                ' Assigning the stored flag again re-runs the setter, so input visibility and
                ' drawing follow the new parent rule.
                Me.ReadOnly = m_readOnly
            End Set
        End Property

        ''' <summary>
        ''' Clearing Modified also discards any change recorded during a suspended batch, so
        ''' ResumeModify will not re-raise it.
        ''' </summary>
        Public Overrides Property Modified() As Boolean
            Get
                Return MyBase.Modified
            End Get
            Set(ByVal value As Boolean)
                If Not value Then
                    m_setModify = False
                End If
                MyBase.Modified = value
            End Set
        End Property

        Protected Overrides Sub OnRefresh(ByVal Draw As OblaTec.BW2Browser.Forms.Drawing)
            Dim tagState As ControlState
            Dim hoverButton As Boolean
            Dim readonlyState As Boolean = Me.ReadOnly
            Dim state As ControlState = ControlState.Normal
            If Not Enabled Then
                state = state Or ControlState.Disabled
            End If
            If readonlyState Then
                state = state Or ControlState.ROnly
            End If
            Dim lineHeight As Integer = m_LineHeight + m_UpperOffset
            Dim captionHeight As Integer = lineHeight
            If m_CaptionWidth > 0 AndAlso m_CurrentCaption <> "" AndAlso m_CaptionWidth > 2 Then
                Dim captionRect As New Rectangle(0, 0, m_CaptionWidth - 2, m_MinLines * lineHeight)
                ' Measures the caption wrapped into the caption width minus 2, within MinLines
                ' lines, to decide its height and vertical alignment.
                captionHeight = CInt(Draw.GetGraphics().MeasureString(m_CurrentCaption, Me.Skin.ControlSkin.Font, New SizeF(captionRect.Width, captionRect.Height)).Height) - 2
                Dim verticalAlignment As TextAlignment = TextAlignment.Left
                ' A one-line control, or a caption shorter than a line, gets a single line height.
                ' A caption that fills MinLines lines is given the full control height instead.
                If m_MinLines = 1 Then
                    captionHeight = lineHeight
                    verticalAlignment = TextAlignment.Right
                ElseIf captionHeight < lineHeight Then
                    captionHeight = lineHeight
                    captionRect.Height = captionHeight
                    verticalAlignment = TextAlignment.Right
                ElseIf captionHeight + 2 >= m_MinLines * lineHeight Then
                    captionRect.Height = Size.Height
                    captionHeight = m_MinLines * lineHeight
                    verticalAlignment = TextAlignment.Right
                End If
                Me.Skin.ControlSkin.DrawCaption(Draw, captionRect, m_CurrentCaption, state, CType(0, CaptionState), New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, CType(verticalAlignment, Global.OblaTec.BW2Browser.Skin.TextAlignment), StringTrimming.EllipsisCharacter))
            End If
            Me.Skin.ControlSkin.DrawInputControl(Draw, New Rectangle(New Point(m_CaptionWidth, 0), New Size(Size.Width - m_CaptionWidth, Size.Height)), captionHeight, state, ControlCaption.RichtextControl)
            If Not Container.Editmode Then
                Dim inputVisible As Boolean
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If m_TagMetric(i).nrLine > m_FirstVisibleLine Then
                        tagState = ControlState.Normal
                        hoverButton = False
                        If Not m_HoverTag Is Nothing AndAlso m_Tags(i).Equals(m_HoverTag) Then
                            tagState = ControlState.Hover
                        End If
                        If Not m_HoverTag Is Nothing AndAlso m_Tags(i).Equals(m_HoverTag) AndAlso m_IsHoverButton AndAlso Not readonlyState Then
                            hoverButton = True
                        End If
                        If m_SelectedTags.Count <> 0 AndAlso m_SelectedTags.IndexOf(m_Tags(i)) <> -1 Then
                            tagState = tagState Or ControlState.Enabled
                        End If
                        If readonlyState Then
                            tagState = tagState Or ControlState.ROnly
                        End If
                        Dim tagRect As New Rectangle(m_TagMetric(i).posX, m_TagMetric(i).posY, m_TagMetric(i).width, m_TagHeight)
                        Dim hasRemarks As Boolean = False
                        If Not String.IsNullOrEmpty(m_Tags(i).Remarks) Then
                            hasRemarks = True
                        End If
                        Me.Skin.ControlSkin.DrawTag(Draw, tagRect, m_Tags(i).Text, m_Tags(i).IconKey, m_Tags(i).SecondIconKey, tagState, m_RenderingSubStyle, hasRemarks, hoverButton)
                        Me.Skin.ControlSkin.DrawTagBorder(Draw, tagRect, tagState)
                    End If
                Next i
                inputVisible = True
                ' The text box line is the last line, so it is hidden while scrolled above the
                ' bottom. For example, with 6 lines and MaxLines 4, the bottom value is 2, so
                ' FirstVisibleLine 1 hides it.
                If m_FirstVisibleLine <= m_LinesCount - 1 - m_MaxLines Then
                    inputVisible = False
                End If
                If Container.Editmode OrElse (state And (ControlState.Disabled Or ControlState.ROnly)) <> 0 Then
                    inputVisible = False
                End If
                ' The support-object button is drawn only together with a visible input, and only
                ' after focus has enabled it.
                If m_SupportedBusinessObjectsGUID.Count > 0 Then
                    If inputVisible AndAlso m_ShowSupportObjects Then
                        Me.Skin.ControlSkin.DrawTagBorder(Draw, m_SupportObjectRect, ControlState.Normal)
                        Dim index As Integer = m_SupportedBusinessObjectsGUID.IndexOf(m_SelectedSupportedObjectGUID)
                        If index <> -1 Then
                            Dim imageKey As String = m_SupportedBusinessObjects(index).Keys
                            Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(m_SupportObjectRect.X + 2, m_SupportObjectRect.Y, m_SupportObjectRect.Width - 10, m_SupportObjectRect.Height), imageKey, ControlState.Normal, New IconInfo(IconAlignment.Center, IconAlignment.Center))
                        End If
                        Me.Skin.ControlSkin.DrawImage(Draw, New Rectangle(m_SupportObjectRect.Right - 10, m_SupportObjectRect.Top, 10, m_SupportObjectRect.Height), "DropDownToolBarButton", state, New IconInfo(IconAlignment.Left, IconAlignment.Center))
                    End If
                End If
                ' Without a text box, meaning the control has no focus, uncommitted text is drawn
                ' as plain text where the box would be.
                If Not String.IsNullOrEmpty(m_InputText) AndAlso m_Input Is Nothing Then
                    If inputVisible Then
                        Me.Skin.ControlSkin.DrawText(Draw, New Rectangle(m_TextRect.X + m_LeftInputOffset, m_TextRect.Y, m_TextRect.Width, m_TextRect.Height), m_InputText, ControlState.Normal, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter))
                    End If
                End If
                If Not m_Input Is Nothing AndAlso m_Input.Visible Then
                    Me.Skin.ControlSkin.DrawInput(Draw, New Rectangle(m_TextRect.X, m_TextRect.Y, m_TextRect.Width - m_TextRect.X, m_TextRect.Height), ControlState.Focus, ControlType.Default)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the layout, keeps the view at the bottom, and then clamps the height to
        ''' between MinLines and MaxLines lines. For example, with line height 20, upper offset 1,
        ''' lower offset 1 and 3 lines, the height is 20*3+1*3+1 = 64. Controls below move by the
        ''' height difference.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef rPosition As System.Drawing.Point, ByRef rSize As System.Drawing.Size)
            UpdateAll()
            Dim offsetY As Integer
            If m_ScrollV.Visible Then
                If m_ScrollV.Value = m_ScrollV.Max Then
                    m_ScrollV.Value += 1
                Else
                    m_ScrollV.Value = m_ScrollV.Max
                End If
            End If
            SetInput()
            If Container.Editmode Then
                rSize.Height = m_LineHeight * m_MinLines + m_UpperOffset * m_MinLines + m_LowerOffset
            ElseIf m_LinesCount < m_MinLines Then
                rSize.Height = m_LineHeight * m_MinLines + m_UpperOffset * m_MinLines + m_LowerOffset
            ElseIf m_LinesCount > m_MaxLines Then
                rSize.Height = m_LineHeight * m_MaxLines + m_UpperOffset * m_MaxLines + m_LowerOffset
            Else
                rSize.Height = m_LineHeight * m_LinesCount + m_UpperOffset * m_LinesCount + m_LowerOffset
            End If
            ' The change from the previous height is applied to the controls underneath so they
            ' keep their distance from this control.
            offsetY = rSize.Height - m_oldHeight
            If offsetY <> 0 Then
                ControlsMove(offsetY)
            End If
            ' The scroll bar is 16 pixels wide and spans the full new height.
            m_ScrollV.Size = New Size(16, rSize.Height)
            m_ScrollV.Position = New Point(Size.Width - m_ScrollV.Size.Width, 0)
            m_oldHeight = rSize.Height
        End Sub

        ''' <summary>
        ''' Edit mode shows only the frame, so input and suggestions are closed and the height falls
        ''' back to MinLines.
        ''' </summary>
        Protected Overrides Sub OnEnterEditmode()
            MyBase.OnEnterEditmode()
            HideInput()
            HideTagsDropDown()
            Me.OnResize(Position, Size)
        End Sub

        Protected Overrides Sub OnLeaveEditmode()
            MyBase.OnLeaveEditmode()
            Me.OnResize(Position, Size)
        End Sub

        Protected Overrides Sub OnCheckReadOnly()
            MyBase.OnCheckReadOnly()
            Me.OnResize(Position, Size)
        End Sub

        ''' <summary>
        ''' A read-only control refuses focus. Otherwise a fresh text box is created on every entry,
        ''' filled with any pending text, sized by CalcInputControlSize and handed to the container.
        ''' The support-object button becomes visible from here on.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByRef cancel As Boolean)
            m_form = Container.Host.GetForm
            If Me.ReadOnly Then
                cancel = True
                Exit Sub
            End If
            If Not m_Input Is Nothing Then
                m_Input.Dispose()
            End If
            m_Input = New BW2TextBoxControl
            m_Input.Name = Name
            m_Input.BackColor = Me.Skin.ControlSkin.InputBackColor
            m_Input.BorderStyle = System.Windows.Forms.BorderStyle.None
            m_Input.TabStop = False
            m_Input.Font = Me.Skin.ControlSkin.Font
            ' If scrolled above the last lines, the box starts hidden because its line is not in
            ' view.
            If m_FirstVisibleLine < (m_LinesCount - m_MaxLines) Then
                m_Input.Hide()
            End If
            If Not String.IsNullOrEmpty(m_InputText) Then
                m_Input.AppendText(m_InputText)
            End If
            CalcInputControlSize()
            m_ShowSupportObjects = True
            Container.AddBox(m_Input)
        End Sub

        ''' <summary>
        ''' Keeps the typed text in m_InputText, removes the box from the container and leaves its
        ''' disposal to DisposeControlLater. The support-object button stays visible only while
        ''' pending text remains.
        ''' </summary>
        Protected Overrides Sub OnLeave(ByRef cancel As Boolean)
            If Not m_Input Is Nothing Then
                m_InputText = m_Input.Text
                Container.RemoveBox(m_Input)
                m_Input.Hide()
                OblaTec.BW2Browser.Application.CurrentInstance.DisposeControlLater(m_Input)
                m_Input = Nothing
            End If
            If String.IsNullOrEmpty(m_InputText) Then
                m_ShowSupportObjects = False
            End If
            HideTagsDropDown()
            InvalidateDisplay()
        End Sub

        ''' <summary>
        ''' Releases the text box, the open suggestion list and its form subscription, the timer and
        ''' the background provider, and empties all lists before the base cleanup.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If Not m_Input Is Nothing Then
                m_Input.Dispose()
                m_Input = Nothing
            End If
            If Not m_TagsDropDown Is Nothing Then
                m_TagsDropDown.Hide()
                m_TagsDropDown = Nothing
                If Not m_form Is Nothing Then RemoveHandler m_form.Deactivate, AddressOf ControlForm_Deactivate
            End If
            m_Tags.Clear()
            m_DropDownTagslist.Clear()
            m_SelectedTags.Clear()
            m_FirstSelectedTag = Nothing
            m_SelectedDropDownItem = Nothing
            m_SupportedBusinessObjectsGUID.Clear()
            m_SupportedBusinessObjects.Clear()
            If Not m_DeactivatedTimer Is Nothing Then
                m_DeactivatedTimer.Dispose()
            End If
            If Not m_bgGetter Is Nothing Then
                m_bgGetter.Reset()
                m_bgGetter.Stop()
                m_bgGetter = Nothing
            End If
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' The remarks keys open the remarks dialog. Any item whose full key has ObjectActions as
        ''' its second dot-separated part, as in Name.ObjectActions.Key, runs that action on the
        ''' popup's tag.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            Select Case sender.Key
                Case "AddRemarks", "ModifyRemarks"
                    AddEditRemarks()
                    Exit Sub
            End Select
            Dim parts() As String = Split(sender.FullKey, ".")
            If Not parts Is Nothing AndAlso parts.GetUpperBound(0) >= 1 AndAlso String.Equals(parts(1), "objectactions", StringComparison.InvariantCultureIgnoreCase) Then
                SelectedAction(sender.Key)
            End If
        End Sub

        ''' <summary>
        ''' Opens a dialog item prefilled with the tag's remarks. On OK it stores the new remarks
        ''' and marks the tag modified, then raises RemarksModified and a collection change. Remarks
        ''' change the tag width through GetTagWidth's hasRemarks argument, so the layout is redone
        ''' and the control may grow by one tag height.
        ''' </summary>
        Private Sub AddEditRemarks()
            Dim remarksItem As BusinessObjects.BusinessItem = Container.BusinessItem.CreateItem("431ecdf8-4869-4bf0-8982-2b77e25f45a2", False)
            If Not m_ActionTag Is Nothing AndAlso Not String.IsNullOrEmpty(m_ActionTag.Remarks) Then
                remarksItem.Properties.Item("Remarks").Value = m_ActionTag.Remarks
            End If
            If remarksItem.ShowDialog() = BusinessObjects.BusinessItem.BW2DialogResult.OK Then
                m_ActionTag.Remarks = CStr(remarksItem.Properties.Item("Remarks").Value)
                m_ActionTag.Modified = True
                Dim ev As New RemarksModified(m_ActionTag)
                Container.RaiseControlEvent(Me, ev)
                SetTagCollectionModified()
                UpdateAll()
                If Me.Size.Height < m_LinesCount * m_TagHeight AndAlso m_LinesCount <= m_MaxLines Then
                    Me.Size = New Size(Me.Size.Width, Me.Size.Height + m_TagHeight)
                End If
                If Not m_Input Is Nothing AndAlso Not m_Input.Visible Then
                    m_Input.Show()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs the named object action on the popup's tag. The tag is passed as Element and as the
        ''' related item, under an hourglass. Errors go to the portal trace instead of propagating.
        ''' </summary>
        Private Sub SelectedAction(ByVal Name As String)
            Try
                Me.Application.Hourglass()
                Dim tag As TagInput = m_ActionTag
                Dim aci As New BusinessObjects.ActionCallerInfo
                aci.ActionName = Name
                aci.CallingObject = Me
                aci("Element") = tag
                aci.SetRelatedItem(tag.ItemID, tag.ItemBOID)
                DoAction(tag.ItemID, Name, aci, False)
                aci.RaiseActionDone()
            Catch ex As Exception
                Me.Application.Portal.Trace.BW2Trace(ex, Me)
            Finally
                Me.Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Event argument for text changes. The control fills Text, AutoSelect and the object type,
        ''' and the handler returns Tags and drop-down options or switches to asynchronous
        ''' resolution. The sequence stamp ties an asynchronous event to the control's counter so
        ''' late answers can be recognised.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TextChanged : Inherits Forms.ControlEventArg
            Private m_Tags As New List(Of TagInput)
            Private m_ShowBrowseForMore As Boolean = False
            Private m_SupportedObjectGUID As String = ""
            Private m_ResolvedAsync As Boolean = False
            Private m_tagcontrol As TagInputControl
            Private m_seqno As Long = 0
            Public ResultsCount As Integer = 0
            Public Text As String
            Public AutoSelect As Boolean = False
            Public ForceSync As Boolean = False
            Private m_ShowDropDown As Boolean = True

            Public Sub New(ByVal c As TagInputControl)
                MyBase.New("TextChanged", Nothing)
                m_tagcontrol = c
            End Sub
            Public Property Tags() As List(Of TagInput)
                Get
                    Return m_Tags
                End Get
                Set(ByVal Value As List(Of TagInput))
                    m_Tags = Value
                End Set
            End Property
            Public ReadOnly Property Control() As TagInputControl
                Get
                    Return m_tagcontrol
                End Get
            End Property
            ''' <summary>
            ''' Setting this, to either value, increments the control's counter and stamps this
            ''' event with it. Any previously stamped event therefore becomes invalid.
            ''' </summary>
            Public Property ResolveAsync() As Boolean
                Get
                    Return m_ResolvedAsync
                End Get
                Set(ByVal value As Boolean)
                    m_ResolvedAsync = value
                    SyncLock m_tagcontrol
                        m_tagcontrol.m_seqno += 1
                        m_seqno = m_tagcontrol.m_seqno
                    End SyncLock
                End Set
            End Property
            ''' <summary>
            ''' Forced synchronous events are always valid. Otherwise the event is valid only while
            ''' the control is alive and no newer request or HideTagsDropDown has moved the counter
            ''' on. For example, an event stamped 5 is rejected once typing stamps another event 6.
            ''' </summary>
            Public Function Valid() As Boolean
                If ForceSync Then Return True
                SyncLock m_tagcontrol
                    If m_tagcontrol.Disposed Then Return False
                    Return m_tagcontrol.m_seqno = m_seqno
                End SyncLock
            End Function
            ''' <summary>
            ''' Marshals the result to the GUI thread through Application.Invoke before the control
            ''' is touched.
            ''' </summary>
            Public Sub Resolve()
                ' --- Execute code in GUI thread
                m_tagcontrol.Application.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ResolvedNow), Nothing)
            End Sub
            Private Sub ResolvedNow()
                m_tagcontrol.ResolvedAsync(Me)
            End Sub
            Public Property ShowBrowseForMore() As Boolean
                Get
                    Return m_ShowBrowseForMore
                End Get
                Set(ByVal Value As Boolean)
                    m_ShowBrowseForMore = Value
                End Set
            End Property

            Public Property SupportedObjectGUID() As String
                Get
                    Return m_SupportedObjectGUID
                End Get
                Set(ByVal Value As String)
                    m_SupportedObjectGUID = Value
                End Set
            End Property

            ''' <summary>
            ''' Defaults to True. A handler can set it False to deliver tags without opening the
            ''' list.
            ''' </summary>
            Public Property ShowDropDown() As Boolean
                Get
                    Return m_ShowDropDown
                End Get
                Set(ByVal value As Boolean)
                    m_ShowDropDown = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Raised whenever the tag list changes, once per batch when modification is suspended.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagCollectionModified : Inherits Forms.ControlEventArg
            Public Sub New()
                MyBase.New("TagCollectionModified", Nothing)
            End Sub
        End Class

        ''' <summary>
        ''' Carries the finished asynchronous table together with the originating TextChanged so the
        ''' handler can fill its Tags or mark it handled.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class AsyncDataAvailable : Inherits Forms.ControlEventArg
            Private m_ev As TextChanged
            Private m_t As Table
            Sub New(ByVal ev As TextChanged, ByVal t As Table)
                MyBase.New("AsyncDataAvailable", Nothing)
                m_ev = ev
                m_t = t
            End Sub
            Public ReadOnly Property [Event]() As TextChanged
                Get
                    Return m_ev
                End Get
            End Property
            Public ReadOnly Property Table() As Table
                Get
                    Return m_t
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Raised before a tag is added from the UI. Cancel blocks the addition; Cancel together
        ''' with BrowseForMore opens the browse event instead.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagAdding : Inherits Forms.ControlEventArg

            Private m_Tag As TagInput
            Private m_Cancel As Boolean = False
            Private m_BrowseForMore As Boolean = False

            Public Sub New(ByVal tag As TagInput)
                MyBase.New("TagAdding", Nothing)
                m_Tag = tag
            End Sub
            Public Property Cancel() As Boolean
                Get
                    Return m_Cancel
                End Get
                Set(ByVal Value As Boolean)
                    m_Cancel = Value
                End Set
            End Property
            Public Property BrowseForMore() As Boolean
                Get
                    Return m_BrowseForMore
                End Get
                Set(ByVal Value As Boolean)
                    m_BrowseForMore = Value
                End Set
            End Property
            Public ReadOnly Property Tag() As TagInput
                Get
                    Return m_Tag
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Raised before a tag is removed from the UI. Cancel keeps the tag.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagRemoving : Inherits Forms.ControlEventArg
            Private m_Tag As TagInput
            Private m_Cancel As Boolean = False
            Public Sub New(ByVal tag As TagInput)
                MyBase.New("TagRemoving", Nothing)
                m_Tag = tag
            End Sub
            Public ReadOnly Property Tag() As TagInput
                Get
                    Return m_Tag
                End Get
            End Property
            Public Property Cancel() As Boolean
                Get
                    Return m_Cancel
                End Get
                Set(ByVal Value As Boolean)
                    m_Cancel = Value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Raised when a tag body is pressed. It carries the mouse button.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagClicked : Inherits Forms.ControlEventArg

            Private m_Tag As TagInput
            Private m_MouseButton As MouseButtons

            Public Sub New(ByVal mouseButton As MouseButtons, ByVal tag As TagInput)
                MyBase.New("TagClicked", Nothing)
                m_Tag = tag
                m_MouseButton = mouseButton
            End Sub
            Public ReadOnly Property Tag() As TagInput
                Get
                    Return m_Tag
                End Get
            End Property
            Public ReadOnly Property MouseButton() As MouseButtons
                Get
                    Return m_MouseButton
                End Get
            End Property
        End Class

        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagDoubleClicked : Inherits Forms.ControlEventArg

            Private m_Tag As TagInput

            Public Sub New(ByVal tag As TagInput)
                MyBase.New("TagDoubleClicked", Nothing)
                m_Tag = tag
            End Sub
            Public ReadOnly Property Tag() As TagInput
                Get
                    Return m_Tag
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Raised by Ctrl+C with the selected tags and their text form. A handler that sets Handled
        ''' takes over the clipboard entirely.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagCopy : Inherits Forms.ControlEventArg

            Private m_TagsTextRepresentation As String
            Private m_Tags As New List(Of TagInput)

            Public Sub New()
                MyBase.New("TagCopy", Nothing)
            End Sub
            Public Property Tags() As List(Of TagInput)
                Get
                    Return m_Tags
                End Get
                Set(ByVal Value As List(Of TagInput))
                    m_Tags = Value
                End Set
            End Property
            Public Property TagsTextRepresentation() As String
                Get
                    Return m_TagsTextRepresentation
                End Get
                Set(ByVal Value As String)
                    m_TagsTextRepresentation = Value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Raised by Ctrl+V with the tags read from the clipboard. A handler may replace Tags or
        ''' set Handled to stop the control from adding them.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class TagPaste : Inherits Forms.ControlEventArg

            Private m_Tags As List(Of TagInput)

            Public Sub New()
                MyBase.New("TagPaste", Nothing)
            End Sub
            Public Property Tags() As List(Of TagInput)
                Get
                    Return m_Tags
                End Get
                Set(ByVal Value As List(Of TagInput))
                    m_Tags = Value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Raised before the item popup is shown, so the host can add its own entries to MenuBar.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class OnShowPopUpMenu : Inherits Forms.ControlEventArg
            Private m_Position As Point
            Private m_MenuBar As MenuBar
            Private m_MenuItem As MenuItem
            Private m_tag As TagInput
            Public Sub New(ByVal tag As TagInput)
                MyBase.New("ShowPopUp", Nothing)
                m_tag = tag
            End Sub
            Public Property MenuItem() As MenuItem
                Get
                    Return m_MenuItem
                End Get
                Set(ByVal Value As MenuItem)
                    m_MenuItem = Value
                End Set
            End Property
            Public Property MenuBar() As MenuBar
                Get
                    Return m_MenuBar
                End Get
                Set(ByVal Value As MenuBar)
                    m_MenuBar = Value
                End Set
            End Property
            Public ReadOnly Property Tag() As TagInput
                Get
                    Return m_tag
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Raised to let the host offer a wider search. Every tag returned in Tags is then added
        ''' through OnAddTag, so TagAdding still applies.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class BrowseForMore : Inherits Forms.ControlEventArg
            Private m_SupporterObjectGUID As String
            Private m_Text As String
            Private m_Tags As New List(Of TagInput)

            Public Sub New()
                MyBase.New("BrowseForMore", Nothing)
            End Sub
            Public Property SupportedObjectGUID() As String
                Get
                    Return m_SupporterObjectGUID
                End Get
                Set(ByVal Value As String)
                    m_SupporterObjectGUID = Value
                End Set
            End Property
            Public Property Text() As String
                Get
                    Return m_Text
                End Get
                Set(ByVal Value As String)
                    m_Text = Value
                End Set
            End Property
            Public Property Tags() As List(Of TagInput)
                Get
                    Return m_Tags
                End Get
                Set(ByVal Value As List(Of TagInput))
                    m_Tags = Value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Raised before a tooltip appears. Text arrives prefilled with the tag text plus remarks,
        ''' Cancel suppresses the tooltip, and an emptied Text falls back to the tag text.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class QueryToolTip : Inherits Forms.ControlEventArg
            Private m_Text As String
            Private m_Cancel As Boolean = False
            Private m_ItemID As Long
            Private m_BOID As Long
            Private m_RemarksText As String

            Public Sub New(ByVal ItemID As Long, ByVal BOID As Long)
                MyBase.New("QueryToolTip", Nothing)
                m_ItemID = ItemID
                m_BOID = BOID
            End Sub
            Public Property Text() As String
                Get
                    Return m_Text
                End Get
                Set(ByVal Value As String)
                    m_Text = Value
                End Set
            End Property
            Public Property Cancel() As Boolean
                Get
                    Return m_Cancel
                End Get
                Set(ByVal Value As Boolean)
                    m_Cancel = Value
                End Set
            End Property
            Public ReadOnly Property ItemID() As Long
                Get
                    Return m_ItemID
                End Get
            End Property
            Public ReadOnly Property BOID() As Long
                Get
                    Return m_BOID
                End Get
            End Property
            Public Property RemarksText() As String
                Get
                    Return m_RemarksText
                End Get
                Set(ByVal value As String)
                    m_RemarksText = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Raised after the remarks dialog stores new remarks on a tag.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Class RemarksModified : Inherits Forms.ControlEventArg
            Private m_Tag As TagInput
            Public Sub New(ByVal tag As TagInput)
                MyBase.New("RemarksModified", Nothing)
                m_Tag = tag
            End Sub
            Public ReadOnly Property Tag() As TagInput
                Get
                    Return m_Tag
                End Get
            End Property
        End Class


        ''' <summary>
        ''' Forwards the action to InvokeAction.
        ''' </summary>
        Private Sub DoAction(ByVal ID As Long, ByVal ActionName As String, ByVal aci As BusinessObjects.ActionCallerInfo, Optional ByVal InvokingMultiple As Boolean = False)
            InvokeAction(ActionName, ID, aci)
        End Sub

        ''' <summary>
        ''' Inside ExecuteAsInteractive, opens the related item using the open style declared for
        ''' the action on its business object, or Normal. It then invokes the action. If the item
        ''' did not end up shown in a visible form, it is saved when needed and closed. On failure
        ''' the item is closed and the error is raised again.
        ''' </summary>
        Private Sub InvokeAction(ByVal Key As String, ByVal ID As Long, ByVal aci As BusinessObjects.ActionCallerInfo)
            Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(i)
                                                                             Dim BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
                                                                             Try
                                                                                 Dim os As OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle = OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal
                                                                                 Dim bo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Nothing
                                                                                 If aci.RelatedItemBOID <> 0 Then
                                                                                     bo = Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(aci.RelatedItemBOID)
                                                                                     If bo.ActionInfos.KeyExists(Key) Then
                                                                                         os = bo.ActionInfos(Key).OpenStyle
                                                                                     End If
                                                                                 End If
                                                                                 BItem = Container.BusinessItem.OpenItem(ID, os, bo)
                                                                                 If BItem Is Nothing Then Exit Sub
                                                                                 InvokeActionInternal(BItem, Key, ID, aci)
                                                                                 If Not (BItem.Visible AndAlso BItem.Host.GetForm IsNot Nothing AndAlso BItem.Host.GetForm.Visible) AndAlso Not BItem.IsClosed Then
                                                                                     If BItem.NeedsSave Then
                                                                                         BItem.SaveAndClose()
                                                                                     Else
                                                                                         BItem.Close()
                                                                                     End If
                                                                                 End If
                                                                             Catch ex As Exception
                                                                                 CloseBItem(BItem)
                                                                                 Throw ex
                                                                             End Try
                                                                         End Sub, Me)
        End Sub

        ''' <summary>
        ''' Attaches the caller info before invoking. Send-email actions need their menu item, which
        ''' is looked up first under ObjectActions and then under the additional-emails submenu.
        ''' </summary>
        Private Sub InvokeActionInternal(ByVal BItem As BusinessObjects.BusinessItem, ByVal Key As String, ByVal ID As Long, ByVal aci As BusinessObjects.ActionCallerInfo)
            BItem.ActionCallerInfo = aci
            If BItem.Actions.Exists(Key) Then
                Dim ai As BusinessObjects.ObjectActions.ObjectAction = BItem.Actions(Key)
                If ai.Type = Infos.ActionInfo.ActionType.CreateItem OrElse ai.Type = Infos.ActionInfo.ActionType.SendEmail Then
                    If ai.Type = Infos.ActionInfo.ActionType.SendEmail Then
                        Dim mi As MenuItem = MenuItem.Item(Me.Name & ".ObjectActions." & Key)
                        If mi Is Nothing Then
                            mi = MenuItem.Item(Me.Name & ".ObjectActions.SendEmail:AdditionalEmails." & Key)
                        End If
                        ai.Invoke(mi)
                    Else
                        ai.Invoke()
                    End If
                Else
                    ai.Invoke()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Close errors are ignored. The ByRef parameter lets the caller's reference be cleared as
        ''' well.
        ''' </summary>
        Private Sub CloseBItem(ByRef BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            If BItem Is Nothing Then Exit Sub
            Try
                BItem.Close()
            Catch
            Finally
                BItem = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' OnRefresh draws the caption itself, so the host must not draw it.
        ''' </summary>
        Public ReadOnly Property AutoDrawCaption() As Boolean Implements Forms.IPropertyControl.AutoDrawCaption
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Resolves the new key into display text and repaints only when that text actually
        ''' changed.
        ''' </summary>
        Public Property CaptionKey() As String Implements Forms.IPropertyControl.CaptionKey
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_CaptionKey
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As String)
                If Value <> m_CaptionKey Then
                    Dim tmp As String = m_CurrentCaption
                    m_CaptionKey = Value
                    SetCaption()
                    If tmp <> m_CurrentCaption Then
                        Refresh()
                    End If
                End If
            End Set
        End Property

        Public Property CaptionWidth() As Integer Implements Forms.IPropertyControl.CaptionWidth
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_CaptionWidth
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Integer)
                m_CaptionWidth = Value
                InvalidateDisplay()
            End Set
        End Property

        Public Property CurrentCaption() As String Implements Forms.IPropertyControl.CurrentCaption
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_CurrentCaption
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As String)
                m_CurrentCaption = Value
                InvalidateDisplay()
            End Set
        End Property

        Public ReadOnly Property ConfiguredPropertyName() As String Implements Forms.IPropertyControl.ConfiguredPropertyName
            Get
                Return ""
            End Get
        End Property

        Public Property PropertyName() As String Implements Forms.IPropertyControl.PropertyName
            Get
                Return ""
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        ''' <summary>
        ''' Values not below MaxLines are ignored; for example, with MaxLines 4, setting 4 has no
        ''' effect. The size set here omits the offsets, and OnResize recalculates the exact height.
        ''' </summary>
        Public Property MinLines() As Integer
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_MinLines
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Integer)
                If Value < m_MaxLines Then
                    m_MinLines = Value
                    Me.Size = New System.Drawing.Size(Me.Size.Width, m_LineHeight * m_MinLines)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Values must exceed both MinLines and 1. Otherwise the assignment is ignored.
        ''' </summary>
        Public Property MaxLines() As Integer
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_MaxLines
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Integer)
                If Value > m_MinLines AndAlso Value > 1 Then
                    m_MaxLines = Value
                    If Not Me.m_ScrollV Is Nothing Then m_ScrollV.DisplaySize = m_MaxLines
                End If
            End Set
        End Property

        Public Property SupportRemarks() As Boolean
            Get
                Return m_SupportRemarks
            End Get
            Set(ByVal value As Boolean)
                m_SupportRemarks = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the live list. Changes made through it raise no events and need a relayout
        ''' through AddTag, RemoveTag or a resize to show.
        ''' </summary>
        Public ReadOnly Property Tags() As List(Of TagInput)
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_Tags
            End Get
        End Property

        ''' <summary>
        ''' GUIDs that are not among the supported object types are ignored.
        ''' </summary>
        Public Property SelectedSupportedObjectGUID() As String
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_SelectedSupportedObjectGUID
            End Get
            Set(ByVal value As String)
                If m_SupportedBusinessObjectsGUID.IndexOf(value) >= 0 Then
                    m_SelectedSupportedObjectGUID = value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Public Property MinInputWidth() As Integer
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_MinInputWidth
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Integer)
                m_MinInputWidth = Value
            End Set
        End Property

        Public Property RenderingSubStyle() As String
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_RenderingSubStyle
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As String)
                m_RenderingSubStyle = Value
                InvalidateDisplay()
            End Set
        End Property

        Public Property AllowItemActions() As Boolean
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_AllowItemActions
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Boolean)
                m_AllowItemActions = Value
            End Set
        End Property

        Public Property AllowEditRemarks() As Boolean
            <System.Diagnostics.DebuggerStepThrough()> Get
                Return m_AllowEditRemarks
            End Get
            <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Boolean)
                m_AllowEditRemarks = Value
            End Set
        End Property

        ''' <summary>
        ''' Remembers the tag for later menu handling and lets the host populate the popup. It then
        ''' offers Add or Modify remarks depending on whether the tag has remarks (or removes both
        ''' when remarks are off or read-only), followed by the object actions. The popup appears
        ''' only if something was added; errors are swallowed.
        ''' </summary>
        Private Sub ShowPopUpMenu(ByVal tag As TagInput)
            m_ActionTag = tag
            Dim mi As MenuItem = Me.MenuItem
            Dim popupBar As New MenuBar
            Try
                Dim ev As New OnShowPopUpMenu(tag)
                ev.MenuBar = popupBar
                ev.MenuItem = mi

                Container.RaiseControlEvent(Me, ev)

                If m_SupportRemarks AndAlso Not Me.ReadOnly Then
                    AddMenuItem()
                    If mi.KeyExists("AddRemarks") Then
                        popupBar.Add(mi.Item("AddRemarks"))
                        popupBar.AddSeparator()
                    ElseIf mi.KeyExists("ModifyRemarks") Then
                        popupBar.Add(mi.Item("ModifyRemarks"))
                        popupBar.AddSeparator()
                    End If
                Else
                    If Me.MenuItem.KeyExists("AddRemarks") Then
                        mi.Item("AddRemarks").Remove()
                    End If
                    If Me.MenuItem.KeyExists("ModifyRemarks") Then
                        mi.Item("ModifyRemarks").Remove()
                    End If
                End If

                If FillActions() AndAlso Me.MenuItem.KeyExists("ObjectActions") Then
                    Dim items As MenuItem()
                    items = Me.MenuItem.Item("ObjectActions").GetChildren()
                    If items.Length > 0 Then
                        popupBar.Add(items)
                    End If
                End If

                If popupBar.Count > 0 Then
                    popupBar.ShowPopUp()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Switches the control's menu between AddRemarks and ModifyRemarks, so the entry matches
        ''' whether the popup tag already has remarks.
        ''' </summary>
        Private Sub AddMenuItem()
            Dim mi As MenuItem = MenuItem
            If Not m_ActionTag Is Nothing AndAlso Not String.IsNullOrEmpty(m_ActionTag.Remarks) Then
                If Not MenuItem.KeyExists("ModifyRemarks") Then
                    mi.Add("ModifyRemarks", "ModifyRemarks", "remarks", "")
                    If Me.MenuItem.KeyExists("AddRemarks") Then
                        mi.Item("AddRemarks").Remove()
                    End If
                End If
            Else
                If Not MenuItem.KeyExists("AddRemarks") Then
                    mi.Add("AddRemarks", "AddRemarks", "remarks", "")
                    If Me.MenuItem.KeyExists("ModifyRemarks") Then
                        mi.Item("ModifyRemarks").Remove()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Makes sure the ObjectActions submenu exists and empties it before it is filled for
        ''' another tag.
        ''' </summary>
        Private Sub ClearActions()
            Dim mi As MenuItem
            If Me.MenuItem.KeyExists("ObjectActions") Then
                mi = Me.MenuItem.Item("ObjectActions")
            Else
                mi = Me.MenuItem.Add("ObjectActions", "TagInputControlObjectActions")
            End If

            mi.Clear()
        End Sub

        ''' <summary>
        ''' Fills ObjectActions for the hovered tag. It returns True whenever the tag has a business
        ''' object id, even if its info could not be loaded and no actions were added.
        ''' </summary>
        Private Function FillActions() As Boolean
            ClearActions()
            Dim tag As TagInput = m_HoverTag
            Dim boi As Infos.BusinessObjectInfo = Nothing
            If tag.ItemBOID <> 0 Then
                Try
                    boi = Me.Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos(tag.ItemBOID)
                Catch ex As Exception
                End Try
                If Not boi Is Nothing Then
                    AddObjectActions(boi, tag.ItemID)
                End If
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' The item is opened only to enumerate its actions, and the Finally block always closes
        ''' it. Errors just leave the submenu without actions.
        ''' </summary>
        Private Sub AddObjectActions(ByVal BOInfo As Infos.BusinessObjectInfo, ByVal ID As Long)
            Dim mi As MenuItem
            If Me.MenuItem.KeyExists("ObjectActions") Then
                mi = Me.MenuItem.Item("ObjectActions")
            Else
                mi = Me.MenuItem.Add("ObjectActions", "TagInputControlObjectActions")
            End If

            Dim bItem As BusinessObjects.BusinessItem = Nothing
            Try

                bItem = Me.Container.BusinessItem.OpenItem(ID, BusinessObjects.BusinessItem.OpenStyle.Normal)
                BusinessObjects.ObjectActions.AddObjectActions(bItem, BOInfo, ID, mi, New Hashtable, New BusinessObjects.ObjectActions.ObjectActionsRequestContext(False, False, True), Me, Nothing, Nothing)
            Catch ex As Exception
                ' Ignore errors, just don't add object actions
            Finally
                If Not bItem Is Nothing Then
                    bItem.Close()
                    bItem = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Falls back to the raw key as caption text when the lookup fails.
        ''' </summary>
        Private Sub SetCaption()
            Try
                m_CurrentCaption = GetCaptionByKey(m_CaptionKey)
            Catch
                m_CurrentCaption = m_CaptionKey
            End Try
        End Sub

        ''' <summary>
        ''' Shifts by offsetY every container control whose top lies below this control's top and
        ''' whose horizontal span overlaps this control. The strict comparison excludes the control
        ''' itself. For example, a control at Y 120 under a grown control at Y 100 moves down by the
        ''' growth.
        ''' </summary>
        Private Sub ControlsMove(ByVal offsetY As Integer)
            Dim left As Integer = Position.X
            Dim right As Integer = Position.X + Size.Width
            Dim offsetH As Integer = Position.Y
            Dim ctrl As Forms.Control
            For i As Integer = 0 To Container.ControlCount - 1
                ctrl = Container(i)
                If Not ctrl Is Nothing Then
                    If (ctrl.Position.Y > offsetH AndAlso ctrl.Position.X <= right) AndAlso ((ctrl.Position.X + ctrl.Size.Width) >= left) Then
                        ctrl.Position = New System.Drawing.Point(ctrl.Position.X, ctrl.Position.Y + offsetY)
                    End If
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Adds a tag only if no TagAdding handler cancels it. Handler exceptions are swallowed.
        ''' </summary>
        Private Sub OnAddTag(ByVal newTag As TagInput)
            Dim e As New TagAdding(newTag)
            Try
                Container.RaiseControlEvent(Me, e)
                If Not e.Cancel Then
                    AddTag(newTag)
                Else
                    If e.BrowseForMore Then
                        ShowBrowseForMore()
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Adds all tags in one batch, so the container sees a single modification and the layout
        ''' runs once at the end.
        ''' </summary>
        Private Sub AddTags(ByVal tags As List(Of TagInput))
            If tags Is Nothing OrElse tags.Count = 0 Then Exit Sub

            SuspendModify()
            For i As Integer = 0 To tags.Count - 1
                AddTag(tags(i))
            Next
            SetTagCollectionModified()
            ResumeModify(True)
        End Sub

        ''' <summary>
        ''' Recomputes the layout and scrolls to the bottom, where the new tag and the input are. It
        ''' grows the height by one tag height while the lines still fit within MaxLines, or jumps
        ''' to the full MaxLines height once the content exceeds it. For example, with height 40 and
        ''' three 18-pixel lines needing 54, the height becomes 58.
        ''' </summary>
        Private Sub UpdateAfterAdd()
            UpdateAll()

            If m_ScrollV.Visible Then
                If m_FirstVisibleLine = 0 Then
                    m_ScrollV.Value = m_ScrollV.Max + 1
                Else
                    m_ScrollV.Value = m_ScrollV.Max
                End If
            End If

            If Me.Size.Height < m_LinesCount * m_TagHeight AndAlso m_LinesCount <= m_MaxLines Then
                Me.Size = New Size(Me.Size.Width, Me.Size.Height + m_TagHeight)
            ElseIf m_LinesCount >= m_MaxLines AndAlso Me.Size.Height < (m_MaxLines * (m_TagHeight + m_UpperOffset) + m_LowerOffset) Then
                Me.Size = New Size(Me.Size.Width, (m_MaxLines * (m_TagHeight + m_UpperOffset) + m_LowerOffset))
            Else
                InvalidateDisplay()
            End If
        End Sub

        ''' <summary>
        ''' Public path that skips TagAdding. The change is reported at once, and the relayout is
        ''' deferred when a batch is open.
        ''' </summary>
        Public Sub AddTag(ByVal newTag As TagInput)
            m_Tags.Add(newTag)
            SetTagCollectionModified()
            If Not m_suspendModify Then
                UpdateAfterAdd()
            End If
        End Sub

        ''' <summary>
        ''' Walks the selection backwards because each removal also drops the tag from
        ''' m_SelectedTags. Passing the key lets the last removal select a neighbouring tag. The
        ''' batch and the final UpdateAfterRemove keep it to one event and one relayout.
        ''' </summary>
        Private Sub OnRemoveTags(ByVal key As Keys)
            Dim i As Integer = m_SelectedTags.Count() - 1
            If i >= 0 Then
                SuspendModify()
                For index As Integer = i To 0 Step -1
                    OnRemoveTag(m_SelectedTags(index), key)
                Next
                ResumeModify()
                UpdateAfterRemove()
            End If
        End Sub

        ''' <summary>
        ''' The neighbour is chosen before removing, because SelectNextActiveTag needs the tag's
        ''' index in m_Tags.
        ''' </summary>
        Private Sub OnRemoveTag(ByVal tag As TagInput, Optional ByVal key As Keys = Keys.None)
            Dim e As New TagRemoving(tag)
            Try
                Container.RaiseControlEvent(Me, e)
                If Not e.Cancel Then
                    SelectNextActiveTag(tag, key)
                    RemoveTag(tag)
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Public path that skips TagRemoving. Removing a tag that is not in the list is a no-op
        ''' for the list.
        ''' </summary>
        Public Sub RemoveTag(ByVal tag As TagInput)
            m_Tags.Remove(tag)
            If Not m_suspendModify Then
                UpdateAfterRemove()
            End If
        End Sub

        ''' <summary>
        ''' Reports the change, relayouts and shrinks the height by one tag height if it exceeds
        ''' what the remaining lines need, but never below one line. It then closes suggestions and
        ''' either scrolls to the bottom or refocuses the text box.
        ''' </summary>
        Private Sub UpdateAfterRemove()
            SetTagCollectionModified()
            UpdateAll()
            If Not Me.Size.Height = (m_LineHeight * m_MinLines + m_UpperOffset * m_MinLines + m_LowerOffset) Then
                If Me.Size.Height > m_LinesCount * (m_TagHeight + m_UpperOffset) + m_LowerOffset _
                 AndAlso Me.Size.Height > m_LineHeight + m_UpperOffset + m_LowerOffset Then
                    Me.Size = New Size(Me.Size.Width, Me.Size.Height - m_TagHeight)
                End If
            End If
            InvalidateDisplay()
            HideTagsDropDown()

            If m_ScrollV.Visible Then
                m_ScrollV.Value = m_ScrollV.Max
                SetInput()
            Else
                If Not m_Input Is Nothing AndAlso Not m_Input.Visible Then m_Input.Show()
                If Not m_Input Is Nothing AndAlso Not m_Input.Focused Then m_Input.Focus()
            End If
        End Sub

        ''' <summary>
        ''' A plain click selects only the clicked tag and makes it the anchor, and Ctrl toggles it
        ''' and moves the anchor. Shift replaces the selection with the range from the anchor to the
        ''' click, stored anchor-first without moving the anchor; for example, anchor 4 and a click
        ''' on 1 give 4, 3, 2, 1. Ctrl+Shift adds that range to the existing selection.
        ''' </summary>
        Private Sub SelectTags()
            Dim modifiers As Keys = System.Windows.Forms.Control.ModifierKeys
            ' Ctrl + Shift
            If (modifiers And Keys.Shift) = Keys.Shift AndAlso (modifiers And Keys.Control) = Keys.Control Then
                If m_SelectedTags.Count = 0 Then
                    m_SelectedTags.Add(m_HoverTag)
                    Exit Sub
                End If
                Dim i As Integer = m_Tags.IndexOf(m_HoverTag)
                Dim j As Integer = (-1)
                If Not m_FirstSelectedTag Is Nothing Then
                    j = m_Tags.IndexOf(m_FirstSelectedTag)
                End If
                If j < i AndAlso j <> (-1) Then
                    For k As Integer = j To i
                        m_SelectedTags.Add(m_Tags(k))
                    Next k
                    Exit Sub
                End If
                If i < j AndAlso j <> (-1) Then
                    m_SelectedTags.Add(m_Tags(j))
                    For l As Integer = j - 1 To i Step -1
                        m_SelectedTags.Add(m_Tags(l))
                    Next l
                    Exit Sub
                End If
                ' Shift
            ElseIf (modifiers And Keys.Shift) = Keys.Shift Then
                If m_SelectedTags.Count = 0 Then
                    m_SelectedTags.Add(m_HoverTag)
                    Exit Sub
                End If
                Dim k As Integer = m_Tags.IndexOf(m_HoverTag)
                Dim l As Integer = (-1)
                If Not m_FirstSelectedTag Is Nothing Then
                    l = m_Tags.IndexOf(m_FirstSelectedTag)
                End If
                If l < k AndAlso l <> (-1) Then
                    m_SelectedTags.Clear()
                    For m As Integer = l To k
                        m_SelectedTags.Add(m_Tags(m))
                    Next m
                    Exit Sub
                End If
                If k < l AndAlso l <> (-1) Then
                    m_SelectedTags.Clear()
                    m_SelectedTags.Add(m_Tags(l))
                    For n As Integer = l - 1 To k Step -1
                        m_SelectedTags.Add(m_Tags(n))
                    Next n
                    Exit Sub
                End If
            ElseIf (modifiers And Keys.Control) = Keys.Control Then
                If m_SelectedTags.IndexOf(m_HoverTag) = (-1) Then
                    m_SelectedTags.Add(m_HoverTag)
                Else
                    m_SelectedTags.Remove(m_HoverTag)
                End If
                m_FirstSelectedTag = m_HoverTag
            Else
                m_SelectedTags.Clear()
                m_SelectedTags.Add(m_HoverTag)
                m_FirstSelectedTag = m_HoverTag
            End If
        End Sub

        ''' <summary>
        ''' Runs only for keyboard removal, and only when the removed tag was the last one selected.
        ''' Back then selects the previous tag, or the next one when removing the first tag; Delete
        ''' selects the next tag, or the previous one when removing the last. For example, deleting
        ''' B from A, B, C selects C.
        ''' </summary>
        Private Sub SelectNextActiveTag(ByVal selectedTag As TagInput, ByVal key As Keys)
            If key = Keys.None Then Exit Sub
            m_SelectedTags.Remove(selectedTag)
            If m_SelectedTags.Count > 0 Then Exit Sub

            Dim i As Integer = 0
            While (i < m_Tags.Count)
                If (Not selectedTag Is Nothing AndAlso selectedTag.Equals(m_Tags(i))) Then
                    Exit While
                Else
                    i += 1
                    Continue While
                End If
            End While
            If (m_Tags.Count <= 1) OrElse (selectedTag Is Nothing) Then
                Exit Sub
            End If
            If key = Keys.Back Then
                If i = 0 AndAlso (i + 1) < m_Tags.Count Then
                    m_SelectedTags.Add(CType(m_Tags.Item((i + 1)), TagInput))
                Else
                    m_SelectedTags.Add(CType(m_Tags.Item((i - 1)), TagInput))
                End If
            ElseIf key = Keys.Delete Then
                If i = (m_Tags.Count - 1) AndAlso i > 0 Then
                    m_SelectedTags.Add(CType(m_Tags.Item((i - 1)), TagInput))
                Else
                    m_SelectedTags.Add(CType(m_Tags.Item((i + 1)), TagInput))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Passes the current text and object type to the host. Tags it returns are added one by
        ''' one through OnAddTag, and errors are swallowed.
        ''' </summary>
        Private Sub ShowBrowseForMore()
            Try
                Dim ev As New BrowseForMore
                ev.Text = m_Input.Text
                ev.SupportedObjectGUID = m_SelectedSupportedObjectGUID
                Container.RaiseControlEvent(Me, ev)
                If Not ev.Tags Is Nothing Then
                    For i As Integer = 0 To ev.Tags.Count - 1
                        OnAddTag(ev.Tags(i))
                    Next i
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Lets the host adjust or cancel the tooltip text. An empty result still shows the plain
        ''' tag text.
        ''' </summary>
        Private Sub ShowToolTip(ByVal itemID As Long, ByVal BOID As Long, ByVal tagText As String, ByVal remarks As String, ByVal rect As Rectangle)
            Try
                Dim tooltipText As String
                Dim ev As New QueryToolTip(itemID, BOID)

                ev.RemarksText = remarks

                If remarks <> "" Then
                    ev.Text = tagText & vbNewLine & remarks
                Else
                    ev.Text = tagText
                End If
                Container.RaiseControlEvent(Me, ev)
                If Not ev.Cancel Then
                    tooltipText = ev.Text
                    If Not String.IsNullOrEmpty(tooltipText) Then
                        Container.ToolTipTextActivate(tooltipText)
                    Else
                        Container.ToolTipTextActivate(tagText)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The support-object list toggles: a second call while it is open closes it. Its selection
        ''' is the current object type if that entry is enabled, or else the first enabled entry.
        ''' The tags list replaces any open one and is shown only while the host form is active.
        ''' Opening it subscribes to form deactivation so it closes when another window takes over.
        ''' </summary>
        Private Sub ShowDropDown(ByVal typeDropDown As DropDownType, ByVal tags As Object, Optional ByVal resultCount As Integer = 0, Optional ByVal showLine As Boolean = False)
            ' Hide tooltip
            Container.ToolTipTextDeActivate(True)
            If (typeDropDown And DropDownType.SupportObjectDropDown) = DropDownType.SupportObjectDropDown Then
                ' show business objects
                Dim width As Integer = m_SupportObjectRect.Width + 130
                Dim rl As New Rectangle(Me.PositionInContainer.X + m_SupportObjectRect.X, Me.PositionInContainer.Y + m_SupportObjectRect.Y, width, m_SupportObjectRect.Height)
                If Not m_SupportObjectDropDown Is Nothing AndAlso m_SupportObjectDropDown.Active() = True Then
                    m_SupportObjectDropDown.Hide()
                    m_SupportObjectDropDown = Nothing
                    Exit Sub
                End If
                m_SupportObjectDropDown = New DropDown()
                Dim l As ListItems = CreateListItem(m_SupportedBusinessObjects)
                ' set selected item
                Dim gi As Integer
                Dim guidIndex As Integer
                ' gi starts at 0, so an unknown GUID (guidIndex -1) falls to the first-enabled
                ' loop.
                If m_SelectedSupportedObjectGUID Is Nothing Then
                    gi = -1
                Else
                    guidIndex = Me.m_SupportedBusinessObjectsGUID.IndexOf(m_SelectedSupportedObjectGUID)
                    If guidIndex <> -1 Then
                        gi = l.GetItemIndex(guidIndex)
                    End If
                End If
                If gi <> -1 AndAlso guidIndex <> -1 Then
                    If l.Item(gi).Enabled Then
                        l.GetItem(gi).Selected = True
                    End If
                Else
                    For si As Integer = 0 To l.Count - 1
                        Dim itm As ListItem = l.Item(si)
                        If itm.Enabled Then
                            itm.Selected = True
                            Exit For
                        End If
                    Next
                End If
                If l.Count() = 0 Then Exit Sub
                m_SupportObjectDropDown.ShowListDropDown(Container, rl, l, True)
            ElseIf (typeDropDown And DropDownType.TagsDropDown) = DropDownType.TagsDropDown Then
                If Not m_TagsDropDown Is Nothing Then
                    HideTagsDropDown()
                Else
                    m_SelectedDropDownItem = Nothing
                End If
                Dim activForm As System.Windows.Forms.Form = System.Windows.Forms.Form.ActiveForm
                ' show tags
                If m_DropDownTagslist.Count > 0 Then
                    Dim rpl As New Rectangle(Me.PositionInContainer.X + m_CaptionWidth, Me.PositionInContainer.Y, Me.Size.Width - m_CaptionWidth, Me.Size.Height)
                    Dim l As ListItems = CreateListItem(tags, resultCount, showLine)
                    m_TagsDropDown = New DropDown()
                    ' Opening the list while another form is active would show it over that form,
                    ' so it is created but left unshown.
                    If Not m_TagsDropDown Is Nothing AndAlso Not activForm Is Nothing AndAlso activForm.Equals(m_form) Then
                        SetSelectedDropDownItem(l)
                        ' show
                        If l.Count() <> 0 Then
                            m_TagsDropDown.ShowListDropDown(Container, rpl, l, False)
                            AddHandler m_form.Deactivate, AddressOf ControlForm_Deactivate
                        End If
                    End If
                End If
                If Not m_Input Is Nothing AndAlso Not m_Input.Focused AndAlso Not activForm Is Nothing AndAlso activForm.Equals(m_form) Then
                    m_Input.Focus()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The order matters. The metric sets the line count, the line count decides scroll bar
        ''' visibility, and the input and support-object rectangles are then placed after the last
        ''' tag. Nothing is computed in edit mode.
        ''' </summary>
        Private Sub UpdateAll()
            If Container.Editmode Then Exit Sub
            CalcTabMetric()
            CalcScrollVertical()
            CalcInputControlSize()
            CalcSupportObjectRect()
        End Sub
        ''' <summary>
        ''' Places the text box after the last tag on the last visible line. If the remaining width
        ''' is below MinInputWidth (catchLineScrool), it goes at the start of that line, past the
        ''' caption. The box position is in container coordinates, which adds the control's
        ''' container position and the page rows area. m_TextRect keeps the matching area in control
        ''' coordinates for drawing.
        ''' </summary>
        Private Sub CalcInputControlSize()
            Const MARGIN As Integer = 2
            Dim r As Rectangle, catchLineScrool As Boolean
            Dim countSupportObjOffset, WidthScrool As Integer
            If Not m_Input Is Nothing Then
                r = Me.Rect()
                catchLineScrool = False
                countSupportObjOffset = 0
                If m_SupportedBusinessObjectsGUID.Count > 0 Then
                    countSupportObjOffset = m_SupportObjectWidth + (MARGIN * 2) - m_LeftOffset
                End If
                If m_ScrollV.Visible() Then
                    WidthScrool = m_ScrollV.Size().Width
                End If
                ' The input sits on the last layout line, but never below the last visible one,
                ' hence the clamp to MaxLines.
                Dim positionY As Integer = m_LinesCount
                If (m_TagMetric.GetUpperBound(0) > (-1)) AndAlso (m_MinInputWidth >= (Me.Size().Width() - WidthScrool - (m_TagMetric(m_TagMetric.GetUpperBound(0)).posX + m_TagMetric(m_TagMetric.GetUpperBound(0)).width))) Then
                    catchLineScrool = True
                End If
                If positionY > m_MaxLines Then
                    positionY = m_MaxLines
                End If
                r.Y = (m_LineHeight - m_Input.Height()) \ 2 + m_UpperOffset + ((positionY - 1) * (m_LineHeight + m_UpperOffset))
                If (m_SupportedBusinessObjectsGUID.Count = 0) AndAlso catchLineScrool = False AndAlso positionY > 1 Then
                    r.X += MARGIN
                    r.Width -= MARGIN
                ElseIf (m_SupportedBusinessObjectsGUID.Count = 0) AndAlso catchLineScrool = True Then
                    r.X += m_LeftOffset
                    r.Width -= m_LeftOffset
                ElseIf (m_SupportedBusinessObjectsGUID.Count = 0) AndAlso m_LinesCount = 1 AndAlso m_TagMetric.GetUpperBound(0) > (-1) Then
                    r.X += MARGIN
                    r.Width -= MARGIN
                End If
                If m_ScrollV.Visible Then
                    r.Width -= countSupportObjOffset + MARGIN + m_LeftInputOffset + m_RightOffset + m_ScrollV.Size().Width
                Else
                    r.Width -= countSupportObjOffset + MARGIN + m_LeftInputOffset + m_RightOffset
                End If
                ' After the last tag the box starts past its right edge plus margins; on a fresh
                ' line it starts after the caption.
                If (m_TagMetric.GetUpperBound(0) > (-1)) AndAlso Not catchLineScrool Then
                    r.X += countSupportObjOffset + MARGIN + m_LeftInputOffset + m_TagMetric(m_TagMetric.GetUpperBound(0)).posX + m_TagMetric(m_TagMetric.GetUpperBound(0)).width
                    r.Width -= (m_TagMetric(m_TagMetric.GetUpperBound(0)).posX + m_TagMetric(m_TagMetric.GetUpperBound(0)).width)
                Else
                    r.X += m_CaptionWidth + (countSupportObjOffset + MARGIN) + m_LeftInputOffset
                    r.Width -= m_CaptionWidth
                End If
                ' Clipping to the container keeps the box inside the visible page.
                r.Intersect(Container.GetRectangle())
                m_Input.Size = New Size(r.Width, r.Height)
                m_Input.Location = New Point(r.X, Me.PositionInContainer.Y + Me.Container.PageRowsAreaHeight() + (m_LineHeight - m_Input.Height) \ 2 + m_UpperOffset + ((positionY - 1) * (m_LineHeight + m_UpperOffset)))
                If (m_MinLines = 1) AndAlso (m_SupportedBusinessObjectsGUID.Count = 0) AndAlso (m_Tags.Count = 0) Then
                    m_TextRect = New Rectangle(New Point(m_CaptionWidth, 0), Me.Size)
                ElseIf (m_MinLines = 1) AndAlso (m_LinesCount = 1) Then
                    m_TextRect = New Rectangle(New Point(r.X - Me.PositionInContainer.X - (MARGIN * 2), 0), Me.Size)
                Else
                    Dim positionY1 As Integer = m_UpperOffset + ((positionY - 1) * (m_LineHeight + m_UpperOffset))
                    m_TextRect = New Rectangle(New Point(r.X - Me.PositionInContainer.X - (MARGIN * 2), positionY1), New Size(r.Width + (MARGIN * 2), m_TagHeight))
                End If
            End If

        End Sub
        ''' <summary>
        ''' Shows the scroll bar only when lines exceed MaxLines, with Max as the surplus; for
        ''' example, 6 lines with MaxLines 4 give Max 2. With no scroll bar the view returns to the
        ''' top.
        ''' </summary>
        Private Sub CalcScrollVertical()
            If m_LinesCount > m_MaxLines Then
                m_ScrollV.Visible = True
            Else
                m_ScrollV.Visible = False
            End If
            If m_ScrollV.Visible Then
                m_ScrollV.Max = m_LinesCount - m_MaxLines
            Else
                m_FirstVisibleLine = 0
            End If
        End Sub

        Private Sub CalcTabMetric()
            Dim gr As Graphics = Container.CreateGraphics
            If gr Is Nothing Then Exit Sub
            Try
                ' With no tags this creates an empty array with upper bound -1, which the callers
                ' test before reading the last entry.
                ReDim m_TagMetric(m_Tags.Count - 1)
                Dim enoughWidth As Boolean = True
                m_LinesCount = 1

                Dim SizeW As Integer = 0
                If m_ScrollV.Visible Then
                    SizeW = m_ScrollV.Size().Width
                End If

                Dim readonlyState As Boolean = Me.ReadOnly

                Dim posY As Integer = m_UpperOffset

                For i As Integer = 0 To m_Tags.Count - 1
                    m_TagMetric(i).tag = m_Tags(i)
                    Dim skinState As ControlState = ControlState.Normal
                    Dim hasRemarks As Boolean = False
                    If Not String.IsNullOrEmpty(m_Tags(i).Remarks()) Then
                        hasRemarks = True
                    End If
                    If readonlyState Then skinState = skinState Or ControlState.ROnly

                    Dim text As String = m_Tags(i).Text()
                    m_TagMetric(i).width = Skin.ControlSkin.GetTagWidth(gr, text, m_Tags(i).IconKey, m_Tags(i).SecondIconKey, skinState, m_RenderingSubStyle, hasRemarks)

                    If m_TagMetric(i).width >= (Me.Size.Width - m_CaptionWidth - SizeW) Then
                        m_TagMetric(i).width = (Me.Size.Width - m_CaptionWidth - m_LeftOffset - m_RightOffset - SizeW)
                    End If

                    If i = 0 Then
                        m_TagMetric(0).posX = m_CaptionWidth + m_LeftOffset
                    Else
                        m_TagMetric(i).posX = m_TagMetric(i - 1).posX + m_TagMetric(i - 1).width + m_LeftOffset
                    End If

                    Dim maxWidth As Integer = Me.Size.Width() - SizeW
                    If (m_TagMetric(i).posX + m_TagMetric(i).width) > maxWidth Then
                        ' If even the first tag wrapped, the first line is empty, so every tag is
                        ' moved back up by one line afterwards.
                        If i = 0 Then enoughWidth = False
                        m_TagMetric(i).posX = m_CaptionWidth + m_LeftOffset
                        posY += (m_TagHeight + m_UpperOffset)
                        m_LinesCount += 1
                    End If

                    m_TagMetric(i).posY = posY
                    m_TagMetric(i).nrLine = m_LinesCount
                Next i

                If Not enoughWidth Then
                    For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                        m_TagMetric(i).posY -= (m_TagHeight + m_UpperOffset)
                    Next i
                    m_LinesCount -= 1
                End If

                If m_TagMetric.GetUpperBound(0) > (-1) Then
                    ' When the space left after the last tag is at most MinInputWidth, the text
                    ' box needs a line of its own, which is counted here.
                    If m_MinInputWidth >= (Me.Size().Width() - SizeW - (m_TagMetric(m_TagMetric.GetUpperBound(0)).posX + m_TagMetric(m_TagMetric.GetUpperBound(0)).width)) Then
                        m_LinesCount += 1
                    End If
                End If

                ' Scrolling moves every tag up by the scrolled lines, so line FirstVisibleLine + 1
                ' is drawn at the top.
                If m_FirstVisibleLine > 0 AndAlso m_FirstVisibleLine <= (m_LinesCount - m_MaxLines) Then
                    ' shift tags
                    For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                        m_TagMetric(i).posY -= (m_FirstVisibleLine * (m_TagHeight + m_UpperOffset))
                    Next i
                End If
            Finally
                ' dispose graphics
                gr.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Places the support-object button after the last tag on the last visible line, at that
        ''' line's start when little room remains, or after the caption when there are no tags. The
        ''' rule mirrors the one used to place the text box.
        ''' </summary>
        Private Sub CalcSupportObjectRect()
            If m_TagMetric.GetUpperBound(0) > (-1) Then
                Dim widthScrool As Integer = 0
                If m_ScrollV.Visible Then
                    widthScrool = m_ScrollV.Size().Width
                End If
                Dim si As Integer = Me.m_LinesCount
                Dim catchLineScrool As Boolean
                If m_MinInputWidth >= (Size().Width() - widthScrool - (m_TagMetric(m_TagMetric.GetUpperBound(0)).posX + m_TagMetric(m_TagMetric.GetUpperBound(0)).width)) Then
                    catchLineScrool = True
                End If
                If si > m_MaxLines Then
                    si = m_MaxLines
                End If
                Dim positioY As Integer = m_UpperOffset + ((si - 1) * (m_LineHeight + m_UpperOffset))
                Dim positioX As Integer
                If catchLineScrool Then
                    positioX = m_CaptionWidth + m_LeftOffset
                Else
                    positioX = m_TagMetric(m_TagMetric.GetUpperBound(0)).posX + m_TagMetric(m_TagMetric.GetUpperBound(0)).width + m_LeftOffset
                End If
                m_SupportObjectRect = New Rectangle(positioX, positioY, m_SupportObjectWidth, m_LineHeight)
            Else
                m_SupportObjectRect = New Rectangle(m_CaptionWidth + m_LeftOffset, m_UpperOffset, m_SupportObjectWidth, m_LineHeight)
            End If
        End Sub

        ''' <summary>
        ''' Right arrow. With nothing selected it selects the first tag. Otherwise it moves the
        ''' anchor one tag to the right, extending the selection with Shift or shrinking it when the
        ''' next tag is already selected. Leaving the last tag without Shift clears the selection,
        ''' which returns to the text box. The view scrolls when the target's line is off-screen.
        ''' </summary>
        Private Sub GoToNextTag(ByVal shiftPressed As Boolean)
            Dim targetPosTag As Integer = (-1)
            Dim firstSelectedTag As TagInput = Nothing
            If m_SelectedTags.Count() <> 0 Then
                firstSelectedTag = m_FirstSelectedTag
            End If
            If Not shiftPressed Then
                m_SelectedTags.Clear()
            End If
            If Not firstSelectedTag Is Nothing Then
                targetPosTag = 1 + m_Tags.LastIndexOf(firstSelectedTag)
                If (targetPosTag > (m_Tags.Count - 1)) Then
                    firstSelectedTag = Nothing
                Else
                    If Me.m_ScrollV.Visible Then
                        Dim fLineIndex As Integer = (-1)
                        For j As Integer = 0 To m_TagMetric.GetUpperBound(0)
                            If m_TagMetric(j).tag.Equals(firstSelectedTag) Then
                                fLineIndex = m_TagMetric(j).nrLine
                                ' fLineIndex stays set only when the anchor is the last tag on its
                                ' line, meaning the next move crosses a line and may need to
                                ' scroll by one.
                                If ((j + 1) > m_TagMetric.GetUpperBound(0)) OrElse (m_TagMetric(j + 1).nrLine <> fLineIndex) Then
                                    Exit For
                                Else
                                    fLineIndex = -1
                                    Exit For
                                End If
                            End If
                        Next
                        If targetPosTag = 0 Then
                            m_ScrollV.Value = 0
                        ElseIf (m_FirstVisibleLine >= m_TagMetric(targetPosTag).nrLine) OrElse (m_TagMetric(targetPosTag).nrLine > (m_FirstVisibleLine + m_MaxLines)) Then
                            m_ScrollV.Value = m_TagMetric(targetPosTag).nrLine - 1
                        ElseIf m_MaxLines <= fLineIndex Then
                            m_ScrollV.Value += 1
                        End If
                    End If
                    ' When the target is already selected, the user reversed direction under
                    ' Shift, so the previous anchor drops out of the selection.
                    If m_SelectedTags.IndexOf(m_Tags(targetPosTag)) = (-1) Then
                        m_SelectedTags.Add(m_Tags(targetPosTag))
                    Else
                        m_SelectedTags.Remove(firstSelectedTag)
                    End If
                    m_FirstSelectedTag = m_Tags(targetPosTag)
                End If
                InvalidateDisplay()
            Else
                If m_Input Is Nothing Then Exit Sub
                If String.IsNullOrEmpty(m_Input.Text()) AndAlso Not m_Tags Is Nothing AndAlso m_Tags.Count > 0 Then
                    If m_ScrollV.Visible Then
                        m_ScrollV.Value = 0
                    End If
                    m_SelectedTags.Add(m_Tags(0))
                    m_FirstSelectedTag = m_Tags(0)
                    InvalidateDisplay()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Left arrow. With nothing selected it selects the last tag. Otherwise it steps the anchor
        ''' left, wrapping from the first tag to the last without Shift and stopping there with
        ''' Shift. Selection and scroll adjustments mirror GoToNextTag.
        ''' </summary>
        Private Sub GoToPreviousTag(ByVal shiftPressed As Boolean)
            Dim targetPosTag As Integer = (-1)
            Dim firstSelectedTag As TagInput = Nothing
            If m_SelectedTags.Count() <> 0 Then
                firstSelectedTag = m_FirstSelectedTag
            End If
            If m_SelectedTags.Count = 0 Then
                targetPosTag = m_Tags.Count() - 1
            Else
                targetPosTag = m_Tags.LastIndexOf(firstSelectedTag) - 1
                If targetPosTag < 0 AndAlso Not shiftPressed Then
                    targetPosTag = m_Tags.Count() - 1
                End If
            End If
            If targetPosTag > (-1) Then
                If Not shiftPressed Then
                    m_SelectedTags.Clear()
                End If
                If Me.m_ScrollV.Visible Then
                    Dim fLineIndex As Integer = (-1)
                    For j As Integer = 0 To m_TagMetric.GetUpperBound(0)
                        If m_TagMetric(j).tag.Equals(firstSelectedTag) Then
                            fLineIndex = m_TagMetric(j).nrLine
                            ' fLineIndex stays set only when the anchor opens its line, meaning
                            ' the step left goes to the previous line and may need to scroll up.
                            If ((j - 1) <= 0) OrElse (m_TagMetric(j - 1).nrLine <> fLineIndex) Then
                                Exit For
                            Else
                                fLineIndex = -1
                                Exit For
                            End If
                        End If
                    Next
                    If targetPosTag = m_TagMetric.GetUpperBound(0) Then
                        m_ScrollV.Value = m_ScrollV.Max
                    ElseIf m_FirstVisibleLine = (fLineIndex - 1) Then
                        m_ScrollV.Value -= 1
                    ElseIf (m_FirstVisibleLine >= m_TagMetric(targetPosTag).nrLine) OrElse (m_TagMetric(targetPosTag).nrLine > (m_FirstVisibleLine + m_MaxLines)) Then
                        m_ScrollV.Value = m_TagMetric(targetPosTag).nrLine - 1
                    End If
                End If
                If m_SelectedTags.IndexOf(m_Tags(targetPosTag)) = (-1) Then
                    m_SelectedTags.Add(m_Tags(targetPosTag))
                Else
                    m_SelectedTags.Remove(firstSelectedTag)
                End If
                m_FirstSelectedTag = m_Tags(targetPosTag)
                InvalidateDisplay()
            End If
        End Sub

        Private Sub GoToNextLine(ByVal shiftPressed As Boolean)
            Dim targetPosTag As Integer = (-1)
            If m_TagsDropDown Is Nothing AndAlso m_SelectedTags.Count() <> 0 Then
                Dim selectedTag As TagInput = m_SelectedTags.Item(m_SelectedTags.Count() - 1)
                If shiftPressed Then
                    selectedTag = m_FirstSelectedTag
                End If
                Dim indexSelectedTag As Integer = m_Tags.LastIndexOf(selectedTag)
                If (indexSelectedTag < 0) Then
                    Exit Sub
                End If
                Dim currentLine As Integer = m_TagMetric(indexSelectedTag).nrLine
                Dim totalLine As Integer = m_TagMetric(m_TagMetric.GetUpperBound(0)).nrLine
                If currentLine < totalLine Then
                    Dim posSelectTagCurrentLine As Integer = 0
                    Dim posNextLine As Integer
                    If Not shiftPressed Then
                        m_SelectedTags.Clear()
                    End If
                    For j As Integer = 0 To m_TagMetric.GetUpperBound(0)
                        If m_TagMetric(j).nrLine = currentLine Then
                            posSelectTagCurrentLine += 1
                        End If
                        If m_TagMetric(j).tag.Equals(selectedTag) Then
                            Exit For
                        End If
                    Next
                    posNextLine = 0
                    For j As Integer = 0 To m_TagMetric.GetUpperBound(0)
                        If m_TagMetric(j).nrLine = (currentLine + 1) Then
                            posNextLine += 1
                        ElseIf m_TagMetric(j).nrLine > (currentLine + 1) Then
                            Exit For
                        End If
                    Next
                    ' The target's position is counted from 1 within the next line, then turned
                    ' into an index into m_TagMetric by the following loop.
                    If posSelectTagCurrentLine <= posNextLine Then
                        targetPosTag = posSelectTagCurrentLine
                    Else
                        targetPosTag = posNextLine
                    End If
                    Dim itPosNextLine As Integer = 0
                    For j As Integer = 0 To m_TagMetric.GetUpperBound(0)
                        If m_TagMetric(j).nrLine = (currentLine + 1) Then
                            itPosNextLine += 1
                        End If
                        If itPosNextLine = targetPosTag Then
                            targetPosTag = j
                            Exit For
                        End If
                    Next
                    If targetPosTag > (-1) Then
                        If shiftPressed Then
                            Dim posSelectTagCurrentLineSelectList As Integer = m_SelectedTags.LastIndexOf(m_Tags(indexSelectedTag))
                            Dim posNextLineSelectList As Integer = m_SelectedTags.LastIndexOf(m_Tags(targetPosTag))
                            If posSelectTagCurrentLineSelectList <> (-1) AndAlso posNextLineSelectList <> (-1) Then
                                For k As Integer = indexSelectedTag To (targetPosTag - 1)
                                    m_SelectedTags.Remove(m_Tags(k))
                                Next k
                            Else
                                For k As Integer = indexSelectedTag + 1 To targetPosTag
                                    m_SelectedTags.Add(m_Tags(k))
                                Next k
                            End If
                        Else
                            m_SelectedTags.Add(CType(m_TagMetric(targetPosTag).tag, TagInput))
                        End If

                        m_FirstSelectedTag = m_TagMetric(targetPosTag).tag

                        If m_ScrollV.Visible Then
                            If currentLine < m_FirstVisibleLine AndAlso m_FirstVisibleLine > m_MaxLines Then
                                m_ScrollV.Value = m_MaxLines - m_FirstVisibleLine + currentLine + 1
                            ElseIf currentLine < m_FirstVisibleLine Then
                                m_ScrollV.Value = currentLine
                            ElseIf (currentLine <= m_FirstVisibleLine) OrElse (currentLine >= (m_FirstVisibleLine + m_MaxLines)) Then
                                If (m_MaxLines <= currentLine) Then
                                    m_ScrollV.Value += 1
                                End If
                            End If
                        End If
                        InvalidateDisplay()
                    End If
                ElseIf Not Me.m_ScrollV Is Nothing AndAlso Me.m_ScrollV.Visible AndAlso Me.m_ScrollV.Value < Me.m_ScrollV.Max Then
                    m_ScrollV.Value = m_ScrollV.Max
                ElseIf Not m_SelectedTags.Count() = 0 AndAlso Not shiftPressed Then
                    ' Remembered so the text box's next Down does not immediately request
                    ' suggestions.
                    m_SelectedEndline = True
                    m_SelectedTags.Clear()
                    InvalidateDisplay()
                    If Not m_Input.Focused Then m_Input.Focus()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the text box in step with the scroll position: it is hidden, with focus given to
        ''' the control, while scrolled above the last lines, and shown and focused otherwise. A
        ''' read-only control always hides it.
        ''' </summary>
        Private Sub SetInput()
            If Not m_Input Is Nothing Then
                If Me.ReadOnly Then
                    m_Input.Hide()
                    Exit Sub
                End If
                If Not m_Input.Focused Then m_Input.Focus()
                If m_ScrollV.Visible Then
                    If (m_FirstVisibleLine < (m_LinesCount - m_MaxLines)) Then
                        m_Input.Hide()
                        SetFocus()
                    Else
                        If Not m_Input.Visible Then
                            m_Input.Show()
                        End If
                        If Not m_Input.Focused Then
                            m_Input.Focus()
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Also clears the text, so a hidden box holds no leftover input.
        ''' </summary>
        Private Sub HideInput()
            If Not m_Input Is Nothing Then
                m_Input.Clear()
                m_Input.Hide()
            End If
        End Sub

        ''' <summary>
        ''' Incrementing the counter marks every pending asynchronous suggestion as outdated, even
        ''' when no list is open, so closing the list also discards late answers. The Deactivate
        ''' subscription added when the list opened is removed with it.
        ''' </summary>
        Private Sub HideTagsDropDown(Optional ByVal setFocusOnContainer As Boolean = True)
            'Invalidate async request
            SyncLock Me
                m_seqno += 1
            End SyncLock
            If Not m_TagsDropDown Is Nothing Then
                m_TagsDropDown.Hide(setFocusOnContainer)
                m_TagsDropDown = Nothing
                RemoveHandler m_form.Deactivate, AddressOf ControlForm_Deactivate
            End If
        End Sub

        ''' <summary>
        ''' Up arrow. Mirrors GoToNextLine toward the previous line: it picks the same position
        ''' within that line, clamped to its tag count, and adds or trims the Shift range. It does
        ''' nothing on the first line.
        ''' </summary>
        Private Sub GoToPreviousLine(ByVal shiftPressed As Boolean)
            Dim targetPosTag As Integer = (-1)
            If m_TagsDropDown Is Nothing AndAlso m_SelectedTags.Count() <> 0 Then
                Dim selectedTag As TagInput = m_SelectedTags.Item(m_SelectedTags.Count() - 1)
                If shiftPressed Then
                    selectedTag = m_FirstSelectedTag
                End If
                Dim indexSelectedTag As Integer = m_Tags.LastIndexOf(selectedTag)
                If (indexSelectedTag < 0) Then
                    Exit Sub
                End If

                Dim currenLine As Integer = m_TagMetric(indexSelectedTag).nrLine
                If (currenLine <= 1) Then
                    Exit Sub
                End If

                If Not shiftPressed Then
                    m_SelectedTags.Clear()
                End If
                Dim posSelectTagCurrentLine As Integer = 0
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If (m_TagMetric(i).nrLine = currenLine) Then
                        posSelectTagCurrentLine += 1
                    End If
                    If (m_TagMetric(i).tag.Equals(selectedTag)) Then
                        Exit For
                    End If
                Next
                Dim posNewLine As Integer = 0
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If (m_TagMetric(i).nrLine + 1) = currenLine Then
                        posNewLine += 1
                    Else
                        If (m_TagMetric(i).nrLine + 1) > currenLine Then
                            Exit For
                        End If
                    End If
                Next
                If posSelectTagCurrentLine <= posNewLine Then
                    targetPosTag = posSelectTagCurrentLine
                Else
                    targetPosTag = posNewLine
                End If
                Dim itPosNewLine As Integer = 0
                For i As Integer = 0 To m_TagMetric.GetUpperBound(0)
                    If (m_TagMetric(i).nrLine + 1) = currenLine Then
                        itPosNewLine += 1
                    End If
                    If itPosNewLine = targetPosTag Then
                        targetPosTag = i
                        Exit For
                    End If
                Next
                If targetPosTag <= (-1) Then
                    Exit Sub
                End If
                If shiftPressed Then
                    Dim posSelectTagCurrentLineSelectList As Integer = m_SelectedTags.LastIndexOf(m_Tags(targetPosTag))
                    Dim posNextLineSelectList As Integer = m_SelectedTags.LastIndexOf(m_Tags(indexSelectedTag))
                    If (posSelectTagCurrentLineSelectList <> (-1) AndAlso posNextLineSelectList <> (-1)) Then
                        For i As Integer = targetPosTag + 1 To indexSelectedTag
                            m_SelectedTags.Remove(m_Tags(i))
                        Next
                    Else
                        m_SelectedTags.Remove(m_Tags(indexSelectedTag))
                        For i As Integer = targetPosTag To indexSelectedTag
                            m_SelectedTags.Add(m_Tags(i))
                        Next
                    End If
                Else
                    m_SelectedTags.Add(CType(m_TagMetric(targetPosTag).tag, TagInput))
                End If
                m_FirstSelectedTag = m_Tags(targetPosTag)
                If m_ScrollV.Visible Then
                    ' Scrolls up when the target line is at or above the first visible line, or
                    ' below the visible window.
                    If m_FirstVisibleLine >= (currenLine - 1) OrElse (currenLine - 1) >= (m_FirstVisibleLine + m_MaxLines) Then
                        If (m_FirstVisibleLine = currenLine - 1) Then
                            m_ScrollV.Value -= 1
                        Else
                            If (m_FirstVisibleLine >= (currenLine - 1) OrElse (currenLine - 1) >= (m_FirstVisibleLine + m_MaxLines)) Then
                                m_ScrollV.Value = currenLine - m_MaxLines - 1
                            End If
                        End If
                    End If
                End If
                InvalidateDisplay()
            End If
        End Sub

        ''' <summary>
        ''' After the list is rebuilt, keeps highlighting the previously highlighted suggestion if
        ''' an enabled entry with the same text, icon, item id and business object id exists.
        ''' Otherwise it highlights the first enabled entry. List item i is taken to match
        ''' m_DropDownTagslist(i).
        ''' </summary>
        Private Sub SetSelectedDropDownItem(ByVal l As ListItems)
            Dim findSelectedDropDownItem As Boolean = False
            If Not m_SelectedDropDownItem Is Nothing Then
                For i As Integer = 0 To m_DropDownTagslist.Count() - 1
                    Dim tag As TagInput = CType(m_DropDownTagslist.Item(i), TagInput)
                    If tag.Text = m_SelectedDropDownItem.Text _
                    AndAlso tag.IconKey = m_SelectedDropDownItem.IconKey _
                    AndAlso tag.ItemID = m_SelectedDropDownItem.ItemID _
                    AndAlso tag.ItemBOID = m_SelectedDropDownItem.ItemBOID _
                    AndAlso l.Item(i).Enabled Then
                        m_SelectedDropDownItem = tag
                        l.Item(i).Selected = True
                        findSelectedDropDownItem = True
                        Exit For
                    End If
                Next
            End If
            ' not found
            If Not findSelectedDropDownItem Then
                For i As Integer = 0 To m_DropDownTagslist.Count() - 1
                    If l.Item(i).Enabled Then
                        m_SelectedDropDownItem = CType(m_DropDownTagslist.Item(i), TagInput)
                        l.Item(i).Selected = True
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Offers the host the selected tags and their text joined with semicolons; for example, A
        ''' and B become "A;B". If the host does not handle it, the clipboard receives the
        ''' serialisable tag structures under the TagInput type name plus the plain text.
        ''' </summary>
        Private Sub AddTagsToClipBoard()
            If m_SelectedTags.Count > 0 Then
                Dim tagCopy As New TagCopy
                Dim txt As String = ""
                For i As Integer = 0 To m_SelectedTags.Count - 1
                    If i = m_SelectedTags.Count - 1 Then
                        txt &= m_SelectedTags.Item(i).Text
                    Else
                        txt = txt & m_SelectedTags.Item(i).Text & ";"
                    End If
                Next i
                tagCopy.Tags.AddRange(m_SelectedTags)
                tagCopy.TagsTextRepresentation = txt
                Container.RaiseControlEvent(Me, tagCopy)
                If Not tagCopy.Handled Then
                    Dim s As String = GetType(TagInput).FullName
                    Dim l As New List(Of TagInputClipboardStructure)

                    For i As Integer = 0 To tagCopy.Tags.Count - 1
                        l.Add(tagCopy.Tags(i).GetClipboardStructure())
                    Next
                    Dim db As New DataObject(s, l)
                    If Not String.IsNullOrEmpty(tagCopy.TagsTextRepresentation) Then
                        db.SetText(tagCopy.TagsTextRepresentation)
                    End If
                    Clipboard.SetDataObject(db)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads tag structures stored under the TagInput type name and rebuilds the tags. Unless
        ''' the host handles TagPaste, they are added as one batch. Clipboard content without that
        ''' format is ignored.
        ''' </summary>
        Private Sub AddTagsFromClipBoard()
            Dim s As String = GetType(TagInput).FullName
            Dim a As IDataObject = Clipboard.GetDataObject()
            Dim l As List(Of TagInputClipboardStructure)
            Dim tags As New List(Of TagInput)
            Dim tagPaste As TagPaste

            If a.GetDataPresent(s) Then
                l = CType(a.GetData(s), List(Of TagInputClipboardStructure))
                For i As Integer = 0 To l.Count - 1
                    tags.Add(New TagInput(l.Item(i)))
                Next
                tagPaste = New TagPaste
                tagPaste.Tags = tags
                Container.RaiseControlEvent(Me, tagPaste)
                If Not tagPaste.Handled Then
                    AddTags(tagPaste.Tags)
                End If
                l.Clear()
                tags.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Builds drop-down entries whose values are indexes into the source list, which the click
        ''' handlers map straight back. The optional browse entry gets Count + 1, so it always falls
        ''' outside the tag indexes; for example, three tags give values 0, 1, 2 and browse 4.
        ''' </summary>
        Private Function CreateListItem(ByVal obj As Object, Optional ByVal resultCount As Integer = 0, Optional ByVal showLine As Boolean = False) As ListItems
            Dim l As New ListItems(False)
            If TypeOf obj Is List(Of TagInput) Then
                Dim items As List(Of TagInput) = DirectCast(obj, List(Of TagInput))
                Dim cnt As Integer = items.Count()
                Dim itm As ListItem
                Dim indexTag As Integer = 0
                While (indexTag < cnt)
                    If CType(items.Item(indexTag), TagInput).IsSeparator Then
                        l.AddSeparator()
                    Else
                        itm = New ListItem(indexTag, CType(items.Item(indexTag), TagInput).Text, CType(items.Item(indexTag), TagInput).IconKey, l)

                        itm.Tag = CType(items.Item(indexTag), TagInput)
                        l.Add(itm)
                    End If
                    indexTag += 1
                End While
                If showLine Then
                    If items.Count() > 0 Then
                        l.AddSeparator()
                    End If
                    itm = New ListItem(indexTag + 1, "Browse for more results (found " & CStr(resultCount) & ")...", "", l)
                    l.Add(itm)
                End If
            ElseIf TypeOf obj Is List(Of SupportedBusinessObjectsStructure) Then
                Dim objects As List(Of SupportedBusinessObjectsStructure) = DirectCast(obj, List(Of SupportedBusinessObjectsStructure))
                Dim item As ListItem
                Dim j As Integer = 0
                While j < objects.Count
                    item = New ListItem(j, objects(j).Caption, objects(j).Keys, l)
                    item.Tag = objects(j)
                    l.Add(item)
                    j += 1
                End While
            End If
            Return l
        End Function

        ''' <summary>
        ''' Only starts the short timer. The real check runs after the activation change has
        ''' settled.
        ''' </summary>
        Private Sub ControlForm_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                m_DeactivatedTimer.Start()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' If another form, or none, is active, the suggestion list is closed without moving focus
        ''' to the container. When no form is active at all, focus goes back to the text box.
        ''' </summary>
        Private Sub ControlForm_Deactivated(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                m_DeactivatedTimer.Stop()
                Dim currentForm As System.Windows.Forms.Form = System.Windows.Forms.Form.ActiveForm
                If currentForm Is Nothing OrElse Not currentForm.Equals(m_form) Then
                    HideTagsDropDown(False)
                    If currentForm Is Nothing AndAlso Not m_Input Is Nothing AndAlso Not m_Input.Focused Then
                        m_Input.Focus()
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

End Namespace
