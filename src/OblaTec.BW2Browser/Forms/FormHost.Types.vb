' Declares FormHost's nested enums and event delegate, a back/forward navigation history for the
' items a FormHost shows, and a keyboard shortcut type. History keeps a growable array of entries
' and a pointer to the current one. Push cuts off any forward entries before adding a new one. The
' move methods shift the pointer and reopen the item through the host, with pushing switched off
' during the reopen. m_Menus holds slots waiting for Analyze, which turns a not-yet-saved entry
' into one that opens by ID. HotKey converts shortcuts to and from text such as "Ctrl+Shift+5",
' writes them to a binary stream and compares them.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms.Controls
Imports OblaTec
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.ComponentModel
Imports OblaTec.BW2Browser.Forms.Bars
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.SearchParameters
Imports OblaTec.BW2Browser.Structures
Imports OblaTec.BW2Browser.Forms.Input
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.ReportLayout.ReportParts
Imports OblaTec.BW2Browser.Forms.Items
Imports OblaTec.BW2Browser.ReportLayout
Imports OblaTec.BW2Browser.Data
Imports OblaTec.BW2Browser.Forms.Dialogs
Imports OblaTec.BW2Browser.Forms.Hosted
Imports OblaTec.BW2Browser.Data.Browse

Namespace Forms
    Partial Public Class FormHost
        Inherits Control
        Implements IScrollable

        Private Enum Clipboardtype As Integer
            none = 0
            Control = 1
            MultiControl = 2
            Container = 3
        End Enum

        Public Delegate Sub ControlEventEventHandler(ByVal sender As Control, ByVal e As ControlEventArg)

        ''' <summary>
        ''' The values are not in declaration order, since CreateElseOpen is 3, so code should
        ''' compare by value, not by position.
        ''' </summary>
        Private Enum IDSourceType As Integer
            Create = 0
            CreateElseOpen = 3
            Open = 1
            BrowseLayout = 2
        End Enum

        Public Enum SplitterType As Integer
            None = 0
            Center = 1
            Vertical = 2
            Horizontal = 3
        End Enum

    End Class

#Region "Variables Sub Class"
    Public Class History
        Implements IDisposable

        Private m_Host As FormHost
        ''' <summary>
        ''' Number of slots added each time Add finds the array full.
        ''' </summary>
        Private m_OverHead As Integer = 5
        ''' <summary>
        ''' Capacity runs ahead of m_ItemCount, and only the first m_ItemCount slots are valid
        ''' entries.
        ''' </summary>
        Friend m_Items() As HistoryItem = New HistoryItem() {}
        Friend m_ItemCount As Integer
        ''' <summary>
        ''' -1 means no current entry, so both CanMove properties are False until the first Push.
        ''' </summary>
        Friend m_ItemPointer As Integer = -1
        ''' <summary>
        ''' Maps an item ID to its slot until Analyze removes it. Hashtable.Add throws if the ID is
        ''' still present from an earlier Push or move, so Analyze must run for an item before it is
        ''' recorded again.
        ''' </summary>
        Private m_Menus As New Hashtable
        ''' <summary>
        ''' Set only while LoadPointed shows an item, so any Push reached during that Show returns
        ''' early and moving through the history adds no entries.
        ''' </summary>
        Private m_InhibitPush As Boolean


        Public Event AfterPush()
        Public Event AfterMove()

        Friend Sub New(ByVal Host As FormHost)
            m_Host = Host
        End Sub

        Friend Sub Dispose() Implements System.IDisposable.Dispose
            m_Host = Nothing

            Array.Clear(m_Items, 0, m_Items.Length)
            m_Items = Nothing
            m_Menus.Clear()
            m_Menus = Nothing
        End Sub

        Friend Sub Push(ByVal BItem As BusinessItem)
            Dim HI As HistoryItem
            If TypeOf BItem Is LoginItem OrElse m_InhibitPush Then Exit Sub
            ' Pushing after moving back drops the forward entries. With pointer 1 and count 4, the
            ' count becomes 2 and the new entry lands at index 2.
            If m_ItemPointer < m_ItemCount - 1 Then
                m_ItemCount = m_ItemPointer + 1
            End If

            ' An m_ID of zero marks an item with no stored ID yet. In that case the business
            ' object's ID is kept and the entry is flagged so that LoadPointed creates the item
            ' instead of opening it.
            If BItem.m_ID <> 0 Then
                HI.ToCreate = False
                HI.ID = BItem.ID
            Else
                HI.ToCreate = True
                HI.ID = BItem.BusinessObject.ID
            End If

            HI.Caption = BItem.Portal.Cache.GetItemTextMedium(HI.ID)
            Add(HI)

            ' The key is BItem.ID even when the entry stores the business object's ID, because
            ' Analyze later looks the entry up by BItem.ID.
            m_Menus.Add(BItem.ID, m_ItemCount - 1)
            m_ItemPointer = m_ItemCount - 1
            RaiseEvent AfterPush()
        End Sub

        ''' <summary>
        ''' Only the first Analyze after a Push or move for an ID has an effect, because the mapping
        ''' is removed here whether or not the entry changed. If the item has since received a real
        ''' ID, a create-type entry is switched to an open-type entry with the long caption.
        ''' </summary>
        Friend Sub Analyze(ByVal BItem As BusinessItem)
            Dim i As Integer
            If TypeOf BItem Is LoginItem Then Exit Sub
            If m_Menus.ContainsKey(BItem.ID) Then
                i = CType(m_Menus(BItem.ID), Integer)
                If m_Items(i).ToCreate AndAlso BItem.m_ID <> 0 Then
                    m_Items(i).ToCreate = False
                    m_Items(i).ID = BItem.ID
                    m_Items(i).Caption = BItem.Portal.Cache.GetItemTextLong(BItem.ID)
                End If
                m_Menus.Remove(BItem.ID)
            End If
        End Sub

        ''' <summary>
        ''' Growth trace: the empty array has upper bound -1 and the count is 0, so it grows to
        ''' upper bound 4. At count 5 it grows to upper bound 9.
        ''' </summary>
        Private Sub Add(ByVal HI As HistoryItem)
            If m_Items.GetUpperBound(0) < m_ItemCount Then
                ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
            End If
            m_Items(m_ItemCount) = HI
            m_ItemCount = m_ItemCount + 1
        End Sub

        Public ReadOnly Property CanMoveForward() As Boolean
            Get
                ' True only when the pointer is short of the last valid entry, for example pointer
                ' 2 with count 4.
                Return (m_ItemCount - 1) > m_ItemPointer
            End Get
        End Property

        Public ReadOnly Property CanMoveBackward() As Boolean
            Get
                Return (m_ItemPointer > 0)
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when there is no next entry, because the function's result is never
        ''' assigned.
        ''' </summary>
        Public Function NextCaption() As String
            If m_ItemPointer < m_ItemCount - 1 Then
                NextCaption = m_Items(m_ItemPointer + 1).Caption
            End If
        End Function

        Public Function PreviousCaption() As String
            If m_ItemPointer > 0 Then
                PreviousCaption = m_Items(m_ItemPointer - 1).Caption
            End If
        End Function

        Public Sub MoveBackward()
            If m_ItemPointer > 0 Then
                m_ItemPointer = m_ItemPointer - 1
                LoadPointed()
            End If
        End Sub

        Public Sub MoveForward()
            If m_ItemPointer < m_ItemCount - 1 Then
                m_ItemPointer = m_ItemPointer + 1
                LoadPointed()
            End If
        End Sub


        ''' <summary>
        ''' Creates or opens the entry at the already-moved pointer, opening read-only. If neither
        ''' call returns an item, the pointer keeps its new position and AfterMove is not raised.
        ''' </summary>
        Private Sub LoadPointed()
            Dim BItem As BusinessItem
            Dim HI As HistoryItem
            HI = m_Items(m_ItemPointer)
            If HI.ToCreate Then
                BItem = m_Host.BusinessItem.CreateItem(HI.ID, CType(Nothing, Database.DBScript), False)
            Else
                BItem = m_Host.BusinessItem.OpenItem(HI.ID, BusinessItem.OpenStyle.OpenReadOnly, boi:=Nothing)
            End If
            If Not BItem Is Nothing Then
                m_Host.IDSourceControlSetID(BItem)
                m_InhibitPush = True
                BItem.Show(m_Host)
                m_InhibitPush = False

                ' Records the slot again so that a later Analyze of this item can update the
                ' entry.
                m_Menus.Add(BItem.ID, m_ItemPointer)
                RaiseEvent AfterMove()
            End If
        End Sub

    End Class
#End Region

#Region "Variables Constant"
    ''' <summary>
    ''' A key plus Control, Shift and Alt flags, kept in the same form for parsing, formatting,
    ''' matching and binary storage.
    ''' </summary>
    Friend Class HotKey
        Implements IComparable


        Private m_KeyCode As Keys
        Private m_Control As Boolean
        Private m_Shift As Boolean
        Private m_Alt As Boolean

        Friend Sub New()

        End Sub

        Friend Sub New(ByVal keycode As Keys, ByVal ctrl As Boolean, ByVal sh As Boolean, ByVal alt As Boolean)
            m_KeyCode = keycode
            m_Control = ctrl
            m_Shift = sh
            m_Alt = alt
        End Sub

        ''' <summary>
        ''' Tokens are matched case-insensitively against the Keys enum names. The first match wins,
        ''' and unknown tokens are ignored. Control, Alt and Shift set flags, while any other match
        ''' replaces the key. Digits become D-names, so "5" gives Keys.D5.
        ''' </summary>
        Public Sub SetString(ByVal s As String)
            Dim prevT As String
            m_KeyCode = Keys.None
            m_Control = False
            m_Alt = False
            m_Shift = False

            ' An empty string leaves no key and no modifiers.
            If s = "" Then Exit Sub

            ' A trailing "+" is the plus key itself. "Ctrl++" is trimmed to "Ctrl+", split into
            ' "Ctrl" and an empty token, and the "+" is added back to that last token, which then
            ' maps to "add" and so to Keys.Add.
            prevT = Strings.Right(s, 1)
            If prevT = "+" Then
                s = Strings.Left(s, s.Length - 1)
            Else
                prevT = ""
            End If

            Dim t() As String = Split(s, "+")
            t(t.GetUpperBound(0)) += prevT

            Dim keyNames() As String = [Enum].GetNames(m_KeyCode.GetType)
            Dim vals As Array = [Enum].GetValues(m_KeyCode.GetType)
            Dim i, j As Integer
            Dim lname As String
            For i = 0 To t.GetUpperBound(0)
                lname = t(i).ToLower(System.Globalization.CultureInfo.InvariantCulture()).Trim
                Select Case lname
                    Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                        lname = "d" & lname

                    Case "ctrl"
                        lname = "control"

                    Case "+"
                        lname = "add"

                End Select

                For j = 0 To keyNames.GetUpperBound(0)
                    If lname = keyNames(j).ToLower(System.Globalization.CultureInfo.InvariantCulture()) Then
                        Select Case lname
                            Case "control"
                                m_Control = True
                            Case "alt"
                                m_Alt = True
                            Case "shift"
                                m_Shift = True
                            Case Else
                                m_KeyCode = CType(vals.GetValue(j), Keys)
                        End Select
                        Exit For
                    End If
                Next j
            Next i
        End Sub

        ''' <summary>
        ''' Builds the text in a fixed order: Alt, Control, Shift, then the key, with digit keys
        ''' losing their leading D. Control+Shift with D5 gives "Control+Shift+5", which SetString
        ''' reads back the same. The result is Nothing when no flag or key is set.
        ''' </summary>
        Public Function GetString() As String
            If m_Alt Then
                If GetString <> "" Then
                    GetString &= "+"
                End If
                GetString &= "Alt"
            End If
            If m_Control Then
                If GetString <> "" Then
                    GetString &= "+"
                End If
                GetString &= "Control"
            End If
            If m_Shift Then
                If GetString <> "" Then
                    GetString &= "+"
                End If
                GetString &= "Shift"
            End If
            If m_KeyCode <> Keys.None Then
                If GetString <> "" Then
                    GetString &= "+"
                End If
                Dim j As String
                Select Case m_KeyCode
                    Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                        j = m_KeyCode.ToString.Substring(1)
                    Case Else
                        j = m_KeyCode.ToString
                End Select
                GetString &= j
            End If
        End Function

        ''' <summary>
        ''' Matches only when the key and all three modifier states are exactly equal. Otherwise it
        ''' returns the default False.
        ''' </summary>
        Friend Function CheckMatch(ByVal k As Keys, ByVal Control As Boolean, ByVal Shift As Boolean, _
                                   ByVal Alt As Boolean) As Boolean
            If k = m_KeyCode AndAlso _
               Shift = m_Shift AndAlso _
               Control = m_Control AndAlso _
               Alt = m_Alt Then
                Return True
            End If
        End Function

        ''' <summary>
        ''' The layout is an Int32 key code followed by Alt, Control and Shift bytes, with True
        ''' written as a nonzero byte. ReadFromStream must read them in this same order.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As IO.BinaryWriter)
            bw.Write(CInt(Me.m_KeyCode))
            bw.Write(CByte(m_Alt))
            bw.Write(CByte(m_Control))
            bw.Write(CByte(m_Shift))
        End Sub

        Friend Sub ReadFromStream(ByVal br As IO.BinaryReader)
            Me.m_KeyCode = CType(br.ReadInt32, System.Windows.Forms.Keys)
            Me.m_Alt = CBool(br.ReadByte)
            Me.m_Control = CBool(br.ReadByte)
            Me.m_Shift = CBool(br.ReadByte)
        End Sub

        ''' <summary>
        ''' Orders by key code first, returning 1 when obj's key code is greater. With equal keys,
        ''' the first differing flag among Control, Alt and Shift decides. In Visual Basic, True
        ''' compares less than False, so the result is 1 when obj has that flag and this instance
        ''' does not. A non-HotKey argument returns the default 0.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim hko As HotKey
            If TypeOf obj Is HotKey Then
                hko = CType(obj, HotKey)
                If hko.m_KeyCode = Me.m_KeyCode Then
                    If hko.m_Shift = Me.m_Shift AndAlso hko.m_Control = Me.m_Control AndAlso hko.m_Alt = Me.m_Alt Then
                        Return 0
                    ElseIf hko.m_Control < Me.m_Control Then
                        Return 1
                    ElseIf hko.m_Control > Me.m_Control Then
                        Return -1
                    ElseIf hko.m_Alt < Me.m_Alt Then
                        Return 1
                    ElseIf hko.m_Alt > Me.m_Alt Then
                        Return -1
                    ElseIf hko.m_Shift < Me.m_Shift Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf hko.m_KeyCode > Me.m_KeyCode Then
                    Return 1
                Else
                    Return -1
                End If
            End If
        End Function

        ''' <summary>
        ''' The type test comes first because CompareTo returns 0 for any object that is not a
        ''' HotKey.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is HotKey AndAlso (Me.CompareTo(obj) = 0)
        End Function
    End Class
#End Region

End Namespace
