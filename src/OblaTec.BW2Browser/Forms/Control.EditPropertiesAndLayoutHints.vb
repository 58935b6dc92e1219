' Exposes the control's layout and behaviour settings to a property editor, applies edits back,
' and converts between layout hints, glue points and rectangles. FillEditProperties writes fields
' into named EditItem properties and EditPropertyChanged reads the same names back into the same
' fields, so a property name must match in both methods. Names the base class does not handle go
' to the overridable OnFillEditProperties and OnEditPropertyChanged hooks, which is where
' subclasses add their own properties. Layout hints are semicolon-separated tokens:
' CalculateLayoutHint derives one from the control's current edges, LayoutHintCompress and
' LayoutHintUncompress map common forms to short codes, ValidateLayoutHint applies a hint to the
' bounds, and AddGlue expands a hint into GlueInfo entries.
#Region "Imports"

Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.Global

Imports System.ComponentModel

#End Region

Namespace Forms

    Partial Public Class Control
        Implements IEditable, IntelliSensePropertyProvider

#Region "Properties"

#Region "DefaultProperties"
#End Region

#Region "Properties changed by User"

        ''' <summary>
        ''' Holds the text shown and edited as the "ContextHelpKey" property; in this class it is
        ''' only copied to and from the editor.
        ''' </summary>
        Private m_ContextHelpKey As String

#End Region

#Region "Container properties"
#End Region

#End Region

#Region "Public interface"

#Region "IEditable"
        ''' <summary>
        ''' Does nothing when EditItem is Nothing. An ExtendedFormHost gets only the subclass hook.
        ''' Every other control gets geometry first, then the hook, then the common properties, so a
        ''' common property name written by the hook is overwritten afterwards.
        ''' </summary>
        Friend Sub FillEditProperties(ByRef EditItem As BusinessItem) Implements IEditable.FillEditProperties
            If EditItem IsNot Nothing Then
                If TypeOf Me Is ExtendedFormHost Then
                    OnFillEditProperties(EditItem)
                Else

#Region "Control-Properties"
                    EditItem.Properties("Name").Value = m_Name
                    EditItem.Properties("Position.x").Value = m_Position.X
                    EditItem.Properties("Position.y").Value = m_Position.Y
                    EditItem.Properties("Size.Width").Value = m_Size.Width
                    EditItem.Properties("Size.Height").Value = m_Size.Height

#End Region

#Region "Overrideable Properties"
                    ' The hook is skipped for the business object with this GUID. Exceptions from
                    ' the hook are traced and swallowed, so the common properties below are still
                    ' filled.
                    If EditItem.BusinessObject.GUID <> "87f7912c-60f2-403f-8b34-522c020584de" Then
                        Try
                            OnFillEditProperties(EditItem)
                        Catch ex As Exception
                            TraceError(ex)
                        End Try
                    End If

#End Region

#Region "Common Properties"

#Region "Anchors"
                    EditItem.Properties("AnchorLeft").Value = m_Anchor.Left
                    EditItem.Properties("AnchorTop").Value = m_Anchor.Top
                    EditItem.Properties("AnchorRight").Value = m_Anchor.Right
                    EditItem.Properties("AnchorBottom").Value = m_Anchor.Bottom

                    EditItem.Properties("AnchorRelativeLeft").Value = m_Anchor.LeftRelative
                    EditItem.Properties("AnchorRelativeTop").Value = m_Anchor.TopRelative
                    EditItem.Properties("AnchorRelativeRight").Value = m_Anchor.RightRelative
                    EditItem.Properties("AnchorRelativeBottom").Value = m_Anchor.BottomRelative

#End Region

#Region "??"
                    EditItem.Properties("DefaultEnabled").Value = m_DefaultEnabled
                    EditItem.Properties("DefaultVisible").Value = m_DefaultVisible

                    EditItem.Properties("TabStop").Value = m_TabStop
                    EditItem.Properties("TabIndex").Value = m_TabIndex

#End Region

                    EditItem.Properties("AvailablePlattform").Value = m_AvailablePlattform
                    EditItem.Properties("AvailableWeb").Value = m_AvailableWeb

                    ' A Nothing layout hint is shown as an empty string.
                    EditItem.Properties("LayoutHint").Value = If(m_LayoutHint, "")

                    EditItem.Properties("ContextHelpKey").Value = m_ContextHelpKey

                    ' Editor names Tag1 to Tag3 map to m_Tags indices 0 to 2.
                    For i As Integer = 1 To 3
                        EditItem.Properties("Tag" & i).Value = m_Tags(i - 1)
                    Next

                    ' The cast requires EditItem to be an EditControlItem; otherwise DirectCast
                    ' throws before any security or hotkey value is set.
                    DirectCast(EditItem, EditControlItem).SetSecurityTable(m_Protector.m_Roles.GetTable)
                    EditItem.Properties("SecurityEnabled").Value = m_Protector.m_Roles.Active
                    EditItem.Properties("HotKey").Value = m_HotKey.GetString

#End Region

                End If
            End If
        End Sub

        ''' <summary>
        ''' Calls the hook directly, without the base properties, the ExtendedFormHost and GUID
        ''' checks, or the exception trapping that FillEditProperties applies.
        ''' </summary>
        Public Sub RaiseOnFillEditProperties(EditItem As BusinessItem)
            OnFillEditProperties(EditItem)
        End Sub

        Protected Overridable Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
        End Sub

        ''' <summary>
        ''' Only forwards to the overridable hook; the base implementation ignores control events.
        ''' </summary>
        Friend Sub EditControlEvent(ByRef EditItem As BusinessItem, sender As Control, e As ControlEventArg) Implements IEditable.EditControlEvent

            OnEditControlEvent(EditItem, sender, e)

        End Sub

        Protected Overridable Sub OnEditControlEvent(ByRef EditItem As BusinessItem, sender As Control, e As ControlEventArg)
        End Sub

        Friend Sub EditPropertyChanged(ByRef EditItem As BusinessItem, Name As String, NewValue As Object) Implements IEditable.EditPropertyChanged

            ' Any name starting with "Tag" must have an integer suffix for CInt. "Tag2" stores
            ' into index 1, while "Tag0" or "Tag4" fail the range test and reach the Select,
            ' ending in OnEditPropertyChanged.
            If Name.StartsWith("Tag") AndAlso CInt(Name.Substring(3)) > 0 AndAlso CInt(Name.Substring(3)) <= 3 Then
                m_Tags(CInt(Name.Substring(3)) - 1) = CStr(NewValue)
            Else
                Select Case Name
                    Case "Name"
                        ' The rename runs through ExecuteAsInteractive on the container's business
                        ' item. The editor value is then rewritten from m_Name, so it shows
                        ' whatever name was actually stored.
                        Me.Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(interactive) Me.Name = CStr(NewValue), Me)
                        EditItem.Properties("Name").Value = m_Name

                    Case "Position.x"
                        ' Position and Size go through their property setters rather than the
                        ' fields, replacing one coordinate and keeping the other.
                        Position = New Point(CInt(NewValue), m_Position.Y)

                    Case "Position.y"
                        Position = New Point(m_Position.X, CInt(NewValue))

                    Case "Size.Width"
                        Size = New Size(CInt(NewValue), m_Size.Height)
                    Case "Size.Height"
                        Size = New Size(m_Size.Width, CInt(NewValue))

                    ' Anchor flags only update the fields; nothing is refreshed or re-laid out
                    ' until the next resize.
                    Case "AnchorLeft"
                        m_Anchor.Left = CBool(NewValue)
                    Case "AnchorTop"
                        m_Anchor.Top = CBool(NewValue)
                    Case "AnchorRight"
                        m_Anchor.Right = CBool(NewValue)
                    Case "AnchorBottom"
                        m_Anchor.Bottom = CBool(NewValue)

                    Case "AnchorRelativeLeft"
                        m_Anchor.LeftRelative = CBool(NewValue)
                    Case "AnchorRelativeTop"
                        m_Anchor.TopRelative = CBool(NewValue)
                    Case "AnchorRelativeRight"
                        m_Anchor.RightRelative = CBool(NewValue)
                    Case "AnchorRelativeBottom"
                        m_Anchor.BottomRelative = CBool(NewValue)

                    ' Only the flags that affect drawing call Refresh: DefaultEnabled,
                    ' AvailablePlattform, AvailableWeb and SecurityEnabled.
                    Case "DefaultEnabled"
                        m_DefaultEnabled = CBool(NewValue)
                        Me.Refresh()

                    Case "DefaultVisible"
                        m_DefaultVisible = CBool(NewValue)

                    Case "TabStop"
                        m_TabStop = CBool(NewValue)

                    Case "TabIndex"
                        m_TabIndex = CInt(NewValue)

                    Case "AvailablePlattform"
                        m_AvailablePlattform = CBool(NewValue)

                        Me.Refresh()
                    Case "AvailableWeb"
                        m_AvailableWeb = CBool(NewValue)
                        Me.Refresh()


                    Case "SecurityEnabled"
                        m_Protector.m_Roles.Active = CBool(NewValue)
                        Me.Refresh()

                    Case "ContextHelpKey"
                        m_ContextHelpKey = CStr(NewValue)

                    Case "HotKey"
                        ' The text is parsed into the hotkey and written back in the hotkey's own
                        ' string form, so the editor shows the normalized value.
                        m_HotKey.SetString(CStr(NewValue))

                        EditItem.Properties("HotKey").Value = m_HotKey.GetString

                    Case "LayoutHint"
                        m_LayoutHint = CStr(NewValue)
                        ' ContainerResize re-applies the layout so the new hint takes effect
                        ' immediately.
                        ContainerResize()


                    Case Else
                        ' Names the base class does not know are passed to the subclass hook;
                        ' exceptions are traced instead of reaching the editor.
                        Try
                            OnEditPropertyChanged(EditItem, Name, NewValue)
                        Catch ex As Exception
                            TraceError(ex)
                        End Try

                End Select
            End If

        End Sub

        ''' <summary>
        ''' Override to apply edits to properties that the subclass added in OnFillEditProperties.
        ''' </summary>
        Protected Overridable Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, Name As String, NewValue As Object)
        End Sub
#End Region

        Friend Sub SetSecurityTable(tb As OblaTec.BW2Browser.Tools.Table)
            m_Protector.m_Roles.SetTable(tb)
        End Sub

        ''' <summary>
        ''' The base default is 250 by 20; subclasses override this to give their own preferred
        ''' size.
        ''' </summary>
        Public Overridable Function GetPreferredSize() As System.Drawing.Size
            Return New Size(250, 20)
        End Function

        ''' <summary>
        ''' Returns False and changes nothing when the hint is empty; a Nothing hint also compares
        ''' equal to "". Otherwise it computes the hinted rectangle, commits it to m_Position and
        ''' m_Size, and raises the move and resize callbacks only for the parts that changed. It
        ''' returns True even when nothing moved.
        ''' </summary>
        Public Function ValidateLayoutHint() As Boolean
            If m_LayoutHint <> "" Then
                Dim rpOld As Rectangle = Me.Rect
                Dim rpNew As Rectangle = rpOld
                Dim ContainerRect As Rectangle = m_Container.GetRectangle
                ' With anchors active, only the height is taken from the anchor result. In edit
                ' mode the current height is kept, and at run time the height never drops below
                ' OriginalSize; the horizontal placement is left to ValidateRect.
                If m_Anchor.Active Then
                    rpNew = Rect
                    Dim rpAnchor As Rectangle = m_Anchor.GetRect(Name & ".ContainerResize", ContainerRect, rpOld)
                    If Container.Editmode Then
                        rpAnchor.Height = Me.Rect.Height
                    End If
                    If Not Container.Editmode Then
                        If rpAnchor.Height < Me.OriginalSize.Height Then
                            rpAnchor.Height = Me.OriginalSize.Height
                        End If
                    End If
                    rpOld.Height = rpAnchor.Height
                End If
                ValidateRect(rpOld, ContainerRect, m_LayoutHint)
                ' rpNew still holds the bounds from before, so this detects whether ValidateRect
                ' or the anchor height changed anything.
                If Not rpOld.Equals(rpNew) Then
                    m_Position = rpOld.Location
                    m_Size = rpOld.Size
                    If Not m_Size.Equals(rpNew.Size) Then
                        BeforeOnResize(m_Position, m_Size)
                    End If
                    If Not m_Position.Equals(rpNew.Location) Then
                        BeforeOnMove(m_Position, m_Size)
                    End If
                    If Not rpNew.Equals(rpOld) Then
                        ' Both the old area and the new bounds are invalidated, so the display is
                        ' repainted where the control was and where it is now.
                        InvalidateDisplay(rpNew)
                        InvalidateDisplay(Me.Rect)
                    End If
                End If
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Returns half of the space left after dl. At level 0, the first 90 pixels count fully and
        ''' only the remainder is halved. For example, m=300 and dl=10 give 90+(290-90)\2=190 at
        ''' level 0, but 145 at level 1. With m=100 and dl=10, the remainder is 90, which is not
        ''' above 90, so the result is 45.
        ''' </summary>
        Private Shared Function GetInnerOffset(ByVal m As Integer, ByVal dl As Integer, ByVal level As Integer) As Integer

            If level = 0 AndAlso m - dl > 90 Then
                Return 90 + (m - dl - 90) \ 2
            Else
                Return (m - dl) \ 2
            End If

        End Function

        ''' <summary>
        ''' Walks the hint tokens left to right, moving ap(0) for the left edge until "X2" switches
        ''' to ap(1). Each valid token adds a GlueInfo keyed by the tokens seen so far, joined with
        ''' ";". level rises per valid token, relX carries the previous glue's X, and Radius halves
        ''' after each named position.
        ''' </summary>
        Public Shared Sub AddGlue(ByVal htGlue As SortedList, ByVal rp As Rectangle, ByVal LayoutHint As String, ByVal offset As Integer, ByVal prio As Integer, ByVal level0 As Integer)
            If LayoutHint <> "" Then
                Dim Radius As Integer = DefaultDL
                Dim level As Integer = level0
                Dim rpOrig As Rectangle = rp
                Dim ap() As Point = {New Point(rp.Left, rp.Top), New Point(rp.Right, rp.Bottom)}
                Dim pointCount As Integer = 0
                Dim relX As Integer = rp.Left
                Dim Tag As String = ""
                Dim DisplayText As String = ""
                ' Invalid tokens are still appended to Tag even though they add no glue, so later
                ' keys include them.
                For Each entry As String In Split(LayoutHint, ";")
                    If Tag.Length > 0 Then Tag &= ";"
                    Tag &= entry
                    DisplayText = entry
                    Dim absX As Integer = -1
                    Dim invalid As Boolean = False
                    Dim halfWidth As Integer = rp.Width \ 2
                    Dim rightWidth As Integer = rp.Width - halfWidth
                    Select Case entry
                        Case "L"
                            ' Named positions overwrite the X coordinate; the numeric and percent
                            ' tokens below add to whatever X the preceding token set.
                            ap(pointCount).X = rp.X
                            Radius \= 2
                        Case "LI"
                            ap(pointCount).X = rp.X + GetInnerOffset(halfWidth, Radius, level)
                            Radius \= 2
                        Case "LM"
                            ap(pointCount).X = rp.X + GetInnerOffset(halfWidth, Radius, 1)
                            Radius \= 2
                        Case "LR"
                            ' LR and RL sit Radius pixels left and right of the centre, leaving a
                            ' gap of twice Radius between the two halves.
                            ap(pointCount).X = rp.X + halfWidth - Radius
                            Radius \= 2
                        Case "RL"
                            ap(pointCount).X = rp.X + halfWidth + Radius
                            Radius \= 2
                        Case "RI"
                            ap(pointCount).X = rp.Right - rightWidth + Radius + GetInnerOffset(rightWidth, Radius, level)
                            Radius \= 2
                        Case "RM"
                            ap(pointCount).X = rp.Right - rightWidth + Radius + GetInnerOffset(rightWidth, Radius, 1)
                            Radius \= 2
                        Case "R"
                            ap(pointCount).X = rp.Right
                            Radius \= 2
                        ' "X2" adds no glue itself. It resets the rectangle, level, Radius and key
                        ' prefix so the second point's glue is built independently.
                        Case "X2"
                            pointCount = 1
                            rp = rpOrig
                            level = level0
                            Radius = DefaultDL
                            Tag = ""

                            invalid = True
                        Case Else

                            If entry.EndsWith("%") Then

                                ' The percentage is of the width and rounded to the nearest pixel
                                ' by adding 50. For example, "25%" with width 400 gives
                                ' (25*400+50)\100=100, which is added to the current X and clamped
                                ' at rp.Right.
                                Dim offsetX As Integer = ((CInt(entry.Substring(0, entry.Length - 1)) * rp.Width) + 50) \ 100

                                ap(pointCount).X += offsetX
                                If ap(pointCount).X >= rp.Right Then
                                    ap(pointCount).X = rp.Right
                                End If
                            ElseIf IsNumeric(entry) Then
                                ' Pixel offsets mark the glue as absolute; percentage offsets
                                ' leave absX at -1, so Abs is False for them.
                                absX = 1
                                Dim offsetX As Integer = CInt(entry)

                                ap(pointCount).X += offsetX
                                If ap(pointCount).X >= rp.Right Then
                                    ap(pointCount).X = rp.Right
                                End If
                            Else
                                invalid = True
                            End If
                    End Select

                    If Not invalid Then
                        Dim px As Integer = ap(pointCount).X
                        ' An existing key is kept, so the first call that adds a given tag path
                        ' decides its glue.
                        If Not htGlue.ContainsKey(Tag) Then

                            Dim glue As New GlueInfo
                            glue.Abs = absX <> -1
                            glue.Radius = Radius
                            glue.X = px
                            glue.Tag = Tag
                            glue.DisplayText = DisplayText
                            glue.RelativeX = relX
                            glue.Level = level
                            glue.PaintOffset = offset
                            glue.Priority = prio

                            htGlue.Item(Tag) = glue
                        End If
                        level += 1
                        relX = px
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Tries the named positions in a fixed order, and the first one within d of x wins.
        ''' Otherwise it builds a prefix plus offset. Left-anchored offsets are measured from the
        ''' left edge, or from centre plus d with "RL;" once x passes it. Right-anchored offsets are
        ''' measured from the right edge, or from centre minus d with "LR;", and are negative when x
        ''' lies left of the reference. For example, with rp from 0 to 400 and x=350 not near any
        ''' named point, the absolute right form is "R;-50".
        ''' </summary>
        Public Function CalculateLayoutHint(ByVal x As Integer, ByVal rp As Rectangle, ByVal anchorLeft As Boolean, ByVal relative As Boolean, ByVal AltPressed As Boolean) As String
            Dim halfWidth As Integer = (rp.Width * 50) \ 100
            Dim rightWidth As Integer = rp.Width - halfWidth
            Dim d As Integer = DefaultDL
            If IsNear(x, rp.Left, d, AltPressed) Then
                Return "L"
            ElseIf IsNear(x, rp.Right, d, AltPressed) Then
                Return "R"
            ElseIf IsNear(x, rp.Left + halfWidth - d, d, AltPressed) Then
                Return "LR"
            ElseIf IsNear(x, rp.Left + halfWidth + d, d, AltPressed) Then
                Return "RL"
            ElseIf IsNear(x, rp.Left + GetInnerOffset(halfWidth, d, 0), d, AltPressed) Then
                Return "LI"
            ElseIf IsNear(x, rp.Right - (rightWidth - d) + GetInnerOffset(rightWidth, d, 0), d, AltPressed) Then
                Return "RI"
            ElseIf IsNear(x, rp.Left + GetInnerOffset(halfWidth, d, 1), d, AltPressed) Then
                Return "LM"
            ElseIf IsNear(x, rp.Right - (rightWidth - d) + GetInnerOffset(rightWidth, d, 1), d, AltPressed) Then
                Return "RM"

            ElseIf anchorLeft Then
                Dim prefix As String = "L;"
                If x >= rp.Left + halfWidth + d Then
                    x = x - (halfWidth + d)
                    prefix = "RL;"
                End If

                If relative Then
                    ' Percentages here truncate by integer division, whereas AddGlue rounds when
                    ' turning them back into pixels.
                    Return prefix & (((x - rp.Left) * 100) \ rp.Width) & "%"
                Else
                    Return prefix & (x - rp.Left)
                End If

            Else
                Dim prefix As String = "R;"
                Dim r As Integer = rp.Right
                If x < rp.Left + halfWidth + d Then
                    r = rp.Left + halfWidth - d
                    prefix = "LR;"
                End If

                If relative Then
                    Return prefix & (((x - r) * 100) \ rp.Width) & "%"
                Else
                    Return prefix & (x - r)
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds a hint for each edge and joins them with "X2", which is the form AddGlue expects.
        ''' The right edge is treated as left-anchored unless it has a right anchor. It is nudged 2
        ''' pixels when it lies inside the container, and the result is compressed to a short code
        ''' where one exists.
        ''' </summary>
        Public Function CalculateLayoutHint(ByVal AltPressed As Boolean) As String
            Dim rp As Rectangle = Me.Rect
            Dim ContainerRect As Rectangle = m_Container.GetRectangle
            Dim shift As Integer = 0
            Dim h1 As String = CalculateLayoutHint(rp.X, ContainerRect, Me.Anchor.Left OrElse Me.Anchor.LeftRelative, Me.Anchor.LeftRelative, AltPressed)
            If rp.Right < ContainerRect.Right Then
                shift = 2
            End If
            Dim h2 As String = CalculateLayoutHint(rp.Right + shift, ContainerRect, Not Me.Anchor.Right AndAlso Not Me.Anchor.RightRelative, Me.Anchor.RightRelative, AltPressed)
            Return LayoutHintCompress(h1 & ";" & "X2" & ";" & h2)
        End Function

        ''' <summary>
        ''' Expands a short code into the full "left;X2;right" form; any other string is returned
        ''' unchanged. For example, "LR" becomes "LI;X2;LR". The table must stay the exact inverse
        ''' of LayoutHintCompress.
        ''' </summary>
        Shared Function LayoutHintUncompress(ByVal LayoutHint As String) As String
            Select Case LayoutHint
                Case "W"
                    LayoutHint = "L;X2;R"
                Case "L"
                    LayoutHint = "L;X2;LR"
                Case "LL"
                    LayoutHint = "L;X2;LI"
                Case "LR"
                    LayoutHint = "LI;X2;LR"
                Case "RL"
                    LayoutHint = "RL;X2;RI"
                Case "RR"
                    LayoutHint = "RI;X2;R"
                Case "R"
                    LayoutHint = "RL;X2;R"
            End Select
            Return LayoutHint
        End Function

        ''' <summary>
        ''' Reverses LayoutHintUncompress for the seven known full forms; anything else is returned
        ''' as given. Because "L" and "R" are also single tokens, a compressed "L" means "L;X2;LR"
        ''' once uncompressed.
        ''' </summary>
        Shared Function LayoutHintCompress(ByVal LayoutHint As String) As String
            Select Case LayoutHint
                Case "L;X2;R"
                    LayoutHint = "W"
                Case "L;X2;LR"
                    LayoutHint = "L"
                Case "L;X2;LI"
                    LayoutHint = "LL"
                Case "LI;X2;LR"
                    LayoutHint = "LR"
                Case "RL;X2;RI"
                    LayoutHint = "RL"
                Case "RI;X2;R"
                    LayoutHint = "RR"
                Case "RL;X2;R"
                    LayoutHint = "R"
            End Select
            Return LayoutHint
        End Function

#End Region

    End Class

End Namespace
