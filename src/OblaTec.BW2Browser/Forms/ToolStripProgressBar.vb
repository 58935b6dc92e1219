' Carries drag-and-drop state between controls and builds a nested autocomplete menu. DragDropData
' holds parallel arrays of selection IDs and BOIDs plus a portal GUID. The three event-argument
' classes keep their values in the keyed storage of ControlEventArg under fixed string names, so
' each getter returns whatever was stored under its name. IntelliSensePropertyCollector turns
' dotted captions into a Tools.MenuItem tree and records each leaf by its data string, so
' AutoComplete can later search those data keys by prefix.
Imports OblaTec.BW2Browser.Forms

Namespace Forms
    Public Class DragDropData
        Private m_selectionIDs() As Int64 = {}
        Private m_selectionBOIDs() As Int64 = {}
        ''' <summary>
        ''' The GUID is read from Portal.CurrentInstance when the object is created, not when it is
        ''' later read or dropped.
        ''' </summary>
        Private m_portalGuid As String = Portal.CurrentInstance.GUID

        ReadOnly Property SelectionIDs() As Int64()
            Get
                Return m_selectionIDs
            End Get
        End Property
        ReadOnly Property SelectionBOIDs() As Int64()
            Get
                Return m_selectionBOIDs
            End Get
        End Property
        ReadOnly Property SelectionUniqueIds() As Nortavex.ObjectModel.ItemUniqueId()
            Get
                ' Pairs each ID with the BOID at the same index, so boids must be at least as long
                ' as ids or indexing throws. For example, ids {5,7} and boids {1,2} give
                ' ItemUniqueId(5,1) and ItemUniqueId(7,2). Extra BOIDs are ignored.
                Return m_selectionIDs.Select(Function(id, index) New Nortavex.ObjectModel.ItemUniqueId(id, m_selectionBOIDs(index))).ToArray
            End Get
        End Property
        ReadOnly Property PortalGuid() As String
            Get
                Return m_portalGuid
            End Get
        End Property

        ''' <summary>
        ''' Passing Nothing replaces the empty default array, and SelectionUniqueIds then throws
        ''' when it calls Select on it.
        ''' </summary>
        Sub New(ByVal ids() As Int64, ByVal boids() As Int64)
            m_selectionIDs = ids
            m_selectionBOIDs = boids
        End Sub
    End Class
    Public Class SystemQueryDragStart
        Inherits ControlEventArg

        Property DragSourceControl() As Control
            Get
                Return Me("DragSourceControl")
            End Get
            Set(ByVal value As Control)

                Me("DragSourceControl") = value

            End Set
        End Property

        Property DragSourcePosition() As Point
            Get
                Dim valueAs = Me("DragSourcePosition")
                ' Returning Nothing from a Point getter yields the default Point (0,0), so an
                ' unset position reads the same as the origin.
                If valueAs Is Nothing Then
                    Return Nothing
                End If
                Return CType(valueAs, Point)
            End Get
            Set(ByVal value As Point)
                Me("DragSourcePosition") = value
            End Set
        End Property

        Property DragData() As IDataObject
            Get
                Return Me("DragData")
            End Get
            Set(ByVal value As IDataObject)
                Me("DragData") = value
            End Set
        End Property

        Public Sub New()
            MyBase.New("SystemQueryDragStart")
        End Sub

    End Class

    Public Class SystemQueryDragOver
        Inherits ControlEventArg

        ReadOnly Property DropTargetControl() As Control
            Get
                Return Me("DropTargetControl")
            End Get
        End Property

        ReadOnly Property DragEvent() As DragEventArgs
            Get
                Return Me("DragEvent")
            End Get
        End Property

        ReadOnly Property RecommendedDropEffect() As DragDropEffects
            Get

                ' KeyState bits are 4 for Shift, 8 for Ctrl and 32 for Alt, so &H28 is Ctrl+Alt.
                ' Mouse-button bits are masked out. Checks run in this order: Alt gives Link,
                ' Shift gives Move, Ctrl gives Copy, and with no modifier the result is Move; each
                ' applies only when AllowedEffect permits it. For example, Ctrl with AllowedEffect
                ' Move alone fails the Copy test and falls through to Move.
                With DragEvent
                    If (.KeyState And &H28) = &H28 And (.AllowedEffect And DragDropEffects.Link) = DragDropEffects.Link Then
                        Return DragDropEffects.Link
                    ElseIf (.KeyState And &H20) = &H20 And (.AllowedEffect And DragDropEffects.Link) = DragDropEffects.Link Then
                        Return DragDropEffects.Link
                    ElseIf (.KeyState And &H4) = &H4 And (.AllowedEffect And DragDropEffects.Move) = DragDropEffects.Move Then
                        Return DragDropEffects.Move
                    ElseIf (.KeyState And &H8) = &H8 And (.AllowedEffect And DragDropEffects.Copy) = DragDropEffects.Copy Then
                        Return DragDropEffects.Copy
                    ElseIf (.AllowedEffect And DragDropEffects.Move) = DragDropEffects.Move Then
                        Return DragDropEffects.Move
                    Else
                        Return DragDropEffects.None
                    End If
                End With

            End Get
        End Property

        Public Sub New(ByVal c As Control, ByVal e As DragEventArgs)
            MyBase.New("SystemQueryDragOver")
            Me("DragEvent") = e
            Me("DropTargetControl") = c
        End Sub

    End Class

    Public Class SystemDragDrop
        Inherits ControlEventArg

        ReadOnly Property DragEvent() As DragEventArgs
            Get
                Return Me("DragEvent")
            End Get
        End Property

        ReadOnly Property DropData() As IDataObject
            Get
                Return DragEvent.Data
            End Get
        End Property

        Public Sub New(ByVal e As DragEventArgs)
            MyBase.New("SystemQueryDragDrop")
            Me("DragEvent") = e
        End Sub

    End Class

    Public Class IntelliSensePropertyCollector
        Private m_control As Control
        Private m_prefix As String = ""
        Private m_MenuItem As Tools.MenuItem
        Private m_keys As New Hashtable
        Public Sub New(MI As Tools.MenuItem, control As Control)
            m_MenuItem = MI
            m_control = control
        End Sub
        Public ReadOnly Property Control() As Control
            Get
                Return m_control
            End Get
        End Property
        Public Property Prefix() As String
            Get
                Return m_prefix
            End Get
            Set(ByVal value As String)
                m_prefix = value
            End Set
        End Property
        Public Sub AddGroup(ByVal caption As String, ByVal group As String, Optional picturekey As String = "")
            ' The group node is created only once, so later calls with the same group keep the
            ' first caption and picture.
            If m_MenuItem.KeyExists(group) = False Then
                Dim m = m_MenuItem.Add(group, caption, picturekey, "")

                m.InheritKey = True
                m.CurrentCaption = caption
            End If
        End Sub
        Public Sub Add(ByVal caption As String, Optional ByVal description As String = "", Optional ByVal data As String = "", Optional ByVal group As String = "")
            Dim MI = m_MenuItem

            ' If the named group does not exist, the item goes under the root menu item instead.
            If group <> "" Then
                If MI.KeyExists(group) Then
                    MI = MI(group)
                End If
            End If

            Dim path() = Split(caption, ".")

            ' Every segment except the last becomes, or reuses, a nested submenu keyed by the
            ' segment text. For example, "Font.Size" finds or creates "Font" and then adds the
            ' leaf "Size" under it.
            For j = 0 To path.GetUpperBound(0) - 1
                Dim elt = path(j)

                If MI.KeyExists(elt) Then
                    MI = MI(elt)
                Else
                    MI = MI.Add(elt, elt)
                    MI.CurrentCaption = elt
                End If
            Next

            caption = path(path.GetUpperBound(0))

            ' Duplicates are detected by data, not by caption, so a second item with the same data
            ' is ignored even under another path. Items added without data all share the default
            ' key, so only the first of them is kept.
            If m_keys.ContainsKey(data) = False Then
                m_keys.Add(data, MI.Add(data, caption, "", description))
                CType(m_keys(data), Tools.MenuItem).CurrentCaption = caption
            End If
        End Sub
        Public Function IsIntelliSenseItem(ByVal data As String) As Boolean
            Return m_keys.ContainsKey(data)
        End Function
        Public Function AutoComplete(ByVal prefix As String) As String()
            Dim found = New ArrayList
            Dim de As DictionaryEntry

            For Each de In m_keys
                Dim key = CStr(de.Key)

                ' Matches against the data keys, not the captions, ignoring case. Because results
                ' follow Hashtable order, their order is unspecified.
                If key.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase) Then
                    found.Add(de.Key)
                End If
            Next

            ' When nothing matches, the upper bound is -1, which produces an empty array.
            Dim foundStrings(found.Count - 1) As String

            found.CopyTo(foundStrings)
            found.Clear()
            found = Nothing
            Return foundStrings
        End Function
    End Class
End Namespace
