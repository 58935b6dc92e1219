' Keeps a tree of menu items in a Nodes collection keyed by string, with a root "Item" node
' created by the constructor that most Add overloads use as the parent. Each public Add method
' builds one MenuItem subtype, sets its caption, tooltip and picture keys, and hands it to a
' Friend Add overload that inserts the node. Inserting under a parent can prefix the item's key
' with the parent's key. Remove and Clear delete items and their child nodes, Item and
' FindMenuItem look items up, and Dispose releases the tree, layouts and data provider.
Imports System.Collections
Imports System.ComponentModel
Imports Nortavex

Namespace Tools

    Public Class Menus
        Implements IDisposable

        ''' <summary>
        ''' Node index 0 is where top-level walks start; they follow FirstChild and then NextNode
        ''' links, and an index of 0 or less ends a walk.
        ''' </summary>
        Friend m_Nodes As Nodes
        ''' <summary>
        ''' Created empty, and only cleared and released again in Dispose.
        ''' </summary>
        Friend m_Layouts As Hashtable
        Friend m_ControlDataProvider As OblaTec.BW2Browser.IControlDataProvider
        ''' <summary>
        ''' Stays Nothing when the data provider is a LoginItem, so code using it must allow for
        ''' that.
        ''' </summary>
        Friend textService As ITranslationService

        Sub New(ByVal controlDataProvider As IControlDataProvider, Optional ByVal addActionsMenuItem As Boolean = False)
            m_Nodes = New Nodes
            m_Layouts = New Hashtable
            Me.m_ControlDataProvider = controlDataProvider

            If Not TypeOf Me.m_ControlDataProvider Is BW2Browser.BusinessObjects.LoginItem Then
                textService = ContainerFactory.GetItem(Of ITranslationService)(Nothing)
            End If

            ' The root "Item" node has an empty parent key, so it sits at the top level, and the
            ' keyed Add overloads attach their items under it.
            Dim originatorItem As MenuItem = New MenuItem(Me, "Item", 0)
            Me.m_Nodes.Add("Item", "", originatorItem, False, "", False)
            originatorItem.InheritEvents = True

            ' The Actions item is persistent, so Remove throws for it. InheritKey is set on it,
            ' while Add(Parent, a) reads TreeInheritKey when prefixing keys.
            If (addActionsMenuItem) Then
                Dim actionsMenuItem As MenuItem = Me.Add("Actions")
                actionsMenuItem.m_Persistent = True
                actionsMenuItem.InheritKey = True
            End If

        End Sub

        Private Sub DesignStyleChanged()
            OnDesignStyleChanged()
        End Sub

        Protected Overridable Sub OnDesignStyleChanged()
        End Sub

        Friend Sub Dispose() Implements System.IDisposable.Dispose
            Me.m_ControlDataProvider = Nothing
            Me.m_Nodes.Clear()
            Me.m_Nodes = Nothing
            Me.m_Layouts.Clear()
            Me.m_Layouts = Nothing
        End Sub

        ''' <summary>
        ''' Adds at the top level through Add(a), not under "Item". Unlike the other keyed
        ''' overloads, it does not check KeyExists first.
        ''' </summary>
        Public Overloads Function Add(ByVal Key As String) As MenuItem
            Dim a As MenuItem = New MenuItem(Me, Key, 0)
            Me.Add(a)
            a.InheritEvents = True
            Return a
        End Function

        ''' <summary>
        ''' The button goes in at the top level, like Add(Key), and there is no duplicate-key check.
        ''' </summary>
        Public Function AddMenuButton(ByVal Key As String, ByVal CaptionKey As String, Optional ByVal PictureID As String = "") As MenuButtonMenuItem
            Dim a As MenuButtonMenuItem = New MenuButtonMenuItem(Me, Key)
            a.SetCaptionKey(CaptionKey)
            a.m_PictureID = PictureID
            Me.Add(CType(a, OblaTec.BW2Browser.Tools.MenuItem))
            Return a
        End Function

        ''' <summary>
        ''' The duplicate check uses the key as passed. If the "Item" node has TreeInheritKey set,
        ''' Add(Parent, a) stores "Save" as "Item.Save", so a later KeyExists("Save") does not find
        ''' it.
        ''' </summary>
        Public Overloads Function Add(ByVal Key As String, ByVal CaptionKey As String, Optional ByVal PictureID As String = "", Optional ByVal ToolTipTextKey As String = "") As MenuItem
            If Me.m_Nodes.KeyExists(Key) Then
                Throw New Exception("Key already exists !")
            Else
                Dim a As MenuItem = New MenuItem(Me, Key, 0)
                a.SetCaptionKey(CaptionKey)
                a.m_PictureID = PictureID
                a.SetToolTipTextKey(ToolTipTextKey)
                Me.Add("Item", a)
                Return a
            End If
        End Function

        Public Function AddInfoMenuItem(ByVal Key As String, ByVal CaptionKey As String, Optional ByVal PictureID As String = "", Optional ByVal ToolTipTextKey As String = "") As InfoMenuItem
            If Me.m_Nodes.KeyExists(Key) Then
                Throw New Exception("Key already exists !")
            Else
                ' Info items are constructed with size 100 and sized automatically.
                Dim a As InfoMenuItem = New InfoMenuItem(Me, Key, 100)
                a.AutoSize = True
                a.SetCaptionKey(CaptionKey)
                a.m_PictureID = PictureID
                a.SetToolTipTextKey(ToolTipTextKey)
                Me.Add("Item", a)
                Return a
            End If
        End Function

        Friend Overloads Sub Add(ByVal a As MenuItem)
            Me.m_Nodes.Add(a.m_Key, "", a, False, "", False)
        End Sub

        ''' <summary>
        ''' Changes a.m_Key in place before inserting it. With parent "Item" and TreeInheritKey
        ''' true, the key "Save" is stored as "Item.Save". If the parent node holds no MenuItem, the
        ''' key is left as it is.
        ''' </summary>
        Friend Overloads Sub Add(ByVal Parent As String, ByVal a As MenuItem)
            Dim mi As MenuItem = CType(Me.m_Nodes.GetNodeK(Parent).Data, MenuItem)
            If Not mi Is Nothing AndAlso mi.TreeInheritKey Then
                a.m_Key = mi.m_Key + "." + a.m_Key
            End If
            Me.m_Nodes.Add(a.m_Key, Parent, a, False, "", False)
        End Sub

        Public Overloads Function Add(ByVal Key As String, ByVal style As CheckBoxMenuItem.CheckBoxStyle, ByVal checked As Boolean, Optional ByVal CaptionKey As String = "", Optional ByVal PictureID As String = "", Optional ByVal ToolTipTextKey As String = "") As CheckBoxMenuItem
            If Me.m_Nodes.KeyExists(Key) Then
                Throw New Exception("Key already exists !")
            Else
                Dim a As CheckBoxMenuItem = New CheckBoxMenuItem(Me, Key, checked, style)
                ' Caption and tooltip keys are set only when they are non-empty, so empty
                ' arguments keep whatever the CheckBoxMenuItem constructor gave.
                If ToolTipTextKey <> "" Then
                    a.SetToolTipTextKey(ToolTipTextKey)
                End If
                If CaptionKey <> "" Then
                    a.SetCaptionKey(CaptionKey)
                End If
                ' A picture is applied only to the Button style. Other checkbox styles ignore
                ' PictureID.
                If style = CheckBoxMenuItem.CheckBoxStyle.Button AndAlso PictureID <> "" Then
                    a.PictureID = PictureID
                End If
                Me.Add("Item", a)
                Return a
            End If
        End Function

        ''' <summary>
        ''' Added at the top level with no duplicate-key check.
        ''' </summary>
        Public Function AddDatePicker(Key As String, CaptionKey As String, Size As Integer) As DatePickerMenuItem
            Dim dpmi As New DatePickerMenuItem(Me, Key, Size)
            dpmi.SetCaptionKey(CaptionKey)
            Me.Add(dpmi)
            Return dpmi
        End Function

        Public Function AddInput(ByVal Key As String, ByVal size As Integer, Optional ByVal CaptionKey As String = "", Optional ByVal PictureID As String = "", Optional ByVal ToolTipTextKey As String = "") As InputMenuItem
            If Me.m_Nodes.KeyExists(Key) Then
                Throw New Exception("Key already exists !")
            Else
                Dim a As InputMenuItem = New InputMenuItem(Me, Key, size)
                If ToolTipTextKey <> "" Then
                    a.SetToolTipTextKey(ToolTipTextKey)
                End If
                If CaptionKey <> "" Then
                    a.SetCaptionKey(CaptionKey)
                End If
                If PictureID <> "" Then
                    a.PictureID = PictureID
                End If
                Me.Add("Item", a)
                Return a
            End If
        End Function

        ''' <summary>
        ''' Inserts a under the parent pk, placed after the sibling afterItem. Keys are prefixed the
        ''' same way as in Add(Parent, a), except that pk's node must hold a MenuItem.
        ''' </summary>
        Friend Overloads Sub AddAfter(ByVal a As MenuItem, ByVal pk As String, ByVal afterItem As MenuItem)
            If CType(Me.m_Nodes.GetNodeK(pk).Data, MenuItem).TreeInheritKey Then
                a.m_Key = CType(Me.m_Nodes.GetNodeK(pk).Data, MenuItem).m_Key + "." + a.m_Key
            End If
            Me.m_Nodes.Add(a.m_Key, pk, afterItem.m_Key, False, a)
        End Sub

        Friend Sub Remove(ByVal a As MenuItem)
            ' Persistent items, such as the Actions item, cannot be removed, and trying to remove
            ' one throws.
            If a.m_Persistent Then
                Throw New Exception("item can't be removed")
            Else
                ' The item's own Clear runs before its node is removed by FullKey. The Nothing
                ' check lets this run after Dispose without failing.
                a.Clear()
                If Not Me.m_Nodes Is Nothing Then
                    Me.m_Nodes.Remove(a.FullKey)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Works depth-first: each child item is cleared recursively, and then the direct child
        ''' nodes of a are removed. Nothing happens when a's key is absent or a.m_Menus is Nothing.
        ''' </summary>
        Friend Sub Clear(ByVal a As MenuItem)
            If Not Me.m_Nodes Is Nothing AndAlso Me.m_Nodes.KeyExists(a.FullKey) Then
                If Not a.m_Menus Is Nothing Then
                    Dim ai As MenuItem() = a.GetChildren()
                    Dim q As Integer = ai.Length
                    For i As Integer = 0 To q - 1
                        With ai(i)
                            Me.Clear(ai(i))
                        End With
                    Next
                    ' Child indexes are collected before any removal, so the NextNode links are
                    ' not followed through nodes that are being deleted.
                    Dim al As ArrayList = New ArrayList
                    Dim lni As Integer = Me.m_Nodes.GetNodeK(a.FullKey).FirstChild
                    While lni > 0
                        al.Add(lni)
                        lni = Me.m_Nodes.GetNodeN(lni).NextNode
                    End While
                    For Each lni In al
                        Me.m_Nodes.Remove(lni)
                    Next
                End If
            End If
        End Sub

        Friend Sub ShowList()
            ' Walks the nodes in linear order, starting at the root's first child, until
            ' GetNextIndexLinear returns 0 or less.
            Dim i As Integer = Me.m_Nodes.GetNodeN(0).FirstChild
            While i > 0
                Dim n As Integer = Me.m_Nodes.GetNextIndexLinear(i, 0, False)
                i = n
            End While
        End Sub

        ''' <summary>
        ''' Looks a key up exactly, including any parent prefix, and throws with that key in the
        ''' message when it is missing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As MenuItem
            <DebuggerStepThrough()> Get
                If Me.m_Nodes.KeyExists(Key) Then
                    Return CType(Me.m_Nodes.GetNodeK(Key).Data, MenuItem)
                Else
                    Throw New Exception("Item doesn't exist: " + Key + " !")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Asks each top-level item in sibling order to search for the key and returns the first
        ''' match. Unlike Item, it returns Nothing instead of throwing when nothing matches.
        ''' </summary>
        Public Function FindMenuItem(ByVal Key As String) As MenuItem
            Dim i As Integer = Me.m_Nodes.GetNodeN(0).FirstChild
            While i > 0
                Dim mi As MenuItem = DirectCast(Me.m_Nodes.GetNodeN(i).Data, MenuItem).FindMenuItem(Key)
                If Not mi Is Nothing Then
                    Return mi
                End If
                i = Me.m_Nodes.GetNodeN(i).NextNode
            End While
            Return Nothing
        End Function

        <DebuggerStepThrough()> Public Function KeyExists(ByVal Key As String) As Boolean
            Return Me.m_Nodes.KeyExists(Key)
        End Function

    End Class

End Namespace
