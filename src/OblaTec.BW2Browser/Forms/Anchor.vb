' Pins the edges of an inner rectangle to an outer one and recomputes the inner rectangle when the
' outer one changes size. CalculateDistances records the edge gaps and the outer size at layout
' time. GetRect later turns them back into a rectangle, keeping each gap fixed or scaling it with
' the outer size. GetRect depends on the reference size that CalculateDistances or ReadFromStream
' sets, so one of them must run first. WriteToStream and ReadFromStream persist the flags, gaps
' and reference size in a fixed field order.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.IO


Namespace Forms

    ''' <summary>
    ''' Being a structure, each copy holds its own flags and gaps, so changing a copy leaves the
    ''' original untouched.
    ''' </summary>
    Public Structure Anchor

        Public Left As Boolean
        Public LeftRelative As Boolean
        ''' <summary>
        ''' Gap from the outer left edge to the inner left edge at capture time; CalculateDistances
        ''' never leaves it negative.
        ''' </summary>
        Private m_LeftDistance As Integer

        Public Top As Boolean
        Public TopRelative As Boolean
        Private m_TopDistance As Integer

        Public Right As Boolean
        Public RightRelative As Boolean
        Private m_RightDistance As Integer

        Public Bottom As Boolean
        Public BottomRelative As Boolean
        Private m_BottomDistance As Integer

        ''' <summary>
        ''' Outer width and height at capture time, the base against which relative gaps are scaled.
        ''' </summary>
        Private m_RelativeWidth As Integer
        Private m_RelativeHeight As Integer

        ''' <summary>
        ''' Only the four pin flags are set here; relative flags stay False, and the gaps and
        ''' reference size stay zero until CalculateDistances or ReadFromStream runs.
        ''' </summary>
        Public Sub New(ByVal bLeft As Boolean, ByVal bTop As Boolean, ByVal bRight As Boolean, ByVal bBottom As Boolean)
            Me.Left = bLeft
            Me.Top = bTop
            Me.Right = bRight
            Me.Bottom = bBottom
        End Sub


        Public Function Active() As Boolean
            Return (Left OrElse Top OrElse Right OrElse Bottom)
        End Function


        Public Sub CalculateDistances(ByVal Text As String, ByVal OuterRect As Rectangle, ByVal InnerRect As Rectangle)
            m_LeftDistance = InnerRect.Left - OuterRect.Left
            m_TopDistance = InnerRect.Top - OuterRect.Top
            m_RightDistance = OuterRect.Right - InnerRect.Right
            m_BottomDistance = OuterRect.Bottom - InnerRect.Bottom

            ' An inner edge lying outside the outer rectangle gives a gap of 0, so that edge is
            ' later placed flush with the outer edge.
            If m_LeftDistance < 0 Then m_LeftDistance = 0
            If m_TopDistance < 0 Then m_TopDistance = 0
            If m_RightDistance < 0 Then m_RightDistance = 0
            If m_BottomDistance < 0 Then m_BottomDistance = 0

            m_RelativeWidth = OuterRect.Width
            m_RelativeHeight = OuterRect.Height
        End Sub


        Public Function GetRect(ByVal Text As String, ByVal OuterRect As Rectangle, ByVal SourceRect As Rectangle) As Rectangle
            Dim l As Integer
            Dim t As Integer
            Dim r As Integer
            Dim b As Integer

            Dim ll As Integer
            ' A relative gap scales with the outer size and is truncated: a gap of 20 captured at
            ' width 200 becomes Int(400 / 200 * 20) = 40 at width 400.
            If LeftRelative Then
                ll = CInt(Int(OuterRect.Width / m_RelativeWidth * m_LeftDistance))
            Else
                ll = m_LeftDistance
            End If

            Dim tt As Integer
            If TopRelative Then
                tt = CInt(Int(OuterRect.Height / m_RelativeHeight * m_TopDistance))
            Else
                tt = m_TopDistance
            End If

            Dim rr As Integer
            If RightRelative Then
                rr = CInt(Int(OuterRect.Width / m_RelativeWidth * m_RightDistance))
            Else
                rr = m_RightDistance
            End If

            Dim bb As Integer
            If BottomRelative Then
                bb = CInt(Int(OuterRect.Height / m_RelativeHeight * m_BottomDistance))
            Else
                bb = m_BottomDistance
            End If

            ' Pinning both edges stretches the inner rectangle, and pinning one edge keeps the
            ' source width and moves with that edge. Pinning neither keeps the source position and
            ' width. For example, outer 0..400 with gaps 40 and 10 on both pinned sides gives
            ' 40..390.
            If Left AndAlso Right Then
                l = ll + OuterRect.Left
                r = OuterRect.Right - rr
            ElseIf Left Then
                l = ll + OuterRect.Left
                r = l + SourceRect.Width
            ElseIf Right Then
                r = OuterRect.Right - rr
                l = r - SourceRect.Width
            Else
                l = SourceRect.Left
                r = SourceRect.Right
            End If

            If Top AndAlso Bottom Then
                t = tt + OuterRect.Top
                b = OuterRect.Bottom - bb
            ElseIf Top Then
                t = tt + OuterRect.Top
                b = t + SourceRect.Height
            ElseIf Bottom Then
                b = OuterRect.Bottom - bb
                t = b - SourceRect.Height
            Else
                b = SourceRect.Bottom
                t = SourceRect.Top
            End If

            Dim pnt As Point = New Point(l, t)
            Dim sz As Size = New Size(r - l, b - t)
            Return New Rectangle(pnt, sz)
        End Function
        ''' <summary>
        ''' Field order here must match ReadFromStream. This always writes the newer layout that
        ''' includes the reference size, so the data must be read back with a version above 11.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As BinaryWriter)
            bw.Write(Left)
            bw.Write(Top)
            bw.Write(Right)
            bw.Write(Bottom)
            bw.Write(m_LeftDistance)
            bw.Write(m_TopDistance)
            bw.Write(m_RightDistance)
            bw.Write(m_BottomDistance)
            bw.Write(LeftRelative)
            bw.Write(TopRelative)
            bw.Write(RightRelative)
            bw.Write(BottomRelative)
            bw.Write(m_RelativeWidth)
            bw.Write(m_RelativeHeight)
        End Sub

        Friend Sub ReadFromStream(ByVal br As BinaryReader, ByVal Version As Integer, ByVal TextHint As String)
            Left = br.ReadBoolean()
            Top = br.ReadBoolean()
            Right = br.ReadBoolean()
            Bottom = br.ReadBoolean()
            m_LeftDistance = br.ReadInt32()
            m_TopDistance = br.ReadInt32()
            m_RightDistance = br.ReadInt32()
            m_BottomDistance = br.ReadInt32()

            LeftRelative = br.ReadBoolean


            TopRelative = br.ReadBoolean
            RightRelative = br.ReadBoolean
            BottomRelative = br.ReadBoolean
            If Version > 11 Then
                m_RelativeWidth = br.ReadInt32
                m_RelativeHeight = br.ReadInt32
                Return
            End If
            'Make sure relative anchoring has no effect:
            m_RelativeWidth = Integer.MaxValue
            m_RelativeHeight = Integer.MaxValue

            'Old version.
            Dim RelativeLeft As Double = br.ReadDouble
            Dim RelativeTop As Double = br.ReadDouble
            Dim RelativeRight As Double = br.ReadDouble
            Dim RelativeBottom As Double = br.ReadDouble
            'No exceptions: we're essentialy downward compatible to the previous version, but only using the distances.

            If LeftRelative AndAlso RelativeLeft <> 0 Then m_LeftDistance = CInt(m_RelativeWidth / RelativeLeft)
            If TopRelative AndAlso RelativeTop <> 0 Then m_TopDistance = CInt(m_RelativeHeight / RelativeTop)
            If RightRelative AndAlso RelativeRight <> 0 Then m_RightDistance = CInt(m_RelativeWidth / RelativeRight)
            If BottomRelative AndAlso RelativeBottom <> 0 Then m_BottomDistance = CInt(m_RelativeHeight / RelativeBottom)
        End Sub
    End Structure

End Namespace
