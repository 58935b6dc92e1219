' Drives a dialog that lets the user move entries from an available list into a selected list and,
' on OK, appends one create-item action row per selected entry to an actions table. OnCreate
' builds the two multi-select lists and the Button property, OnLayout binds them to the host's
' list controls, and OnControlEvent routes Add and Remove clicks through helpers that move entries
' between the lists. Button becomes 1 only on OK, right before AddRemove writes rows, so callers
' can tell confirmation from cancel. GetCreateGUID and ExistsInTable read the guid parameter back
' out of action rows.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms

Namespace BusinessObjects

Partial Friend Class CreateActionItem
    Inherits BusinessItem

    ''' <summary>
    ''' Entries the user can still choose; their keys are GUIDs that AddRemove looks up in the
    ''' configuration.
    ''' </summary>
    Private m_ListAvailable As ListItems
    Private m_ListSelected As ListItems
    Friend m_DestBrowseGUID As String
    ''' <summary>
    ''' Actions table edited in place; it must hold a table before OK is clicked, since AddRemove
    ''' reads and appends to it without a null check.
    ''' </summary>
    Friend m_tbActions As Table

    Public Sub New()

    End Sub

    Protected Overrides Sub OnCreate()
        ' Button keeps this initial value on Cancel and becomes 1 on OK, which is how the dialog
        ' reports its result.
        Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)

        m_ListAvailable = New ListItems(False)
        m_ListAvailable.Type = ListItems.ListItemsType.MultiSelect
        m_ListSelected = New ListItems(False)
        m_ListSelected.Type = ListItems.ListItemsType.MultiSelect
    End Sub

    Protected Overrides Sub OnLayout()
        ' Binding the same ListItems objects means the Add and Remove helpers only change the
        ' lists and then refresh the controls.
        CType(Host.Control("ListAvailable"), List).Value = m_ListAvailable
        CType(Host.Control("ListSelected"), List).Value = m_ListSelected
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
        Dim l_tCE As DictionaryEntry
        Select Case sender.Name
            Case "ButtonOK", "ButtonCancel"
                Select Case e.Name
                    Case "Click"
                        If sender.Name = "ButtonOK" Then
                            ' Set before AddRemove runs, so Button reads 1 even if single rows
                            ' fail inside AddRemove's per-entry handler.
                            Properties.Item("Button").Value = 1
                            Hide()
                            AddRemove()
                        Else
                            Hide()
                        End If
                End Select
            Case "ButtonAdd"
                Select Case e.Name
                    Case "Click"
                        ' Selected keys are collected first because moving an item shrinks the
                        ' list being indexed; moving inside the loop would shift indexes and skip
                        ' entries.
                        Dim l_hst As New Hashtable
                        For i As Integer = 0 To m_ListAvailable.Count - 1
                            If m_ListAvailable.Item(i).Selected Then l_hst.Add(m_ListAvailable.Item(i).Key, m_ListAvailable.Item(i).Key)
                        Next
                        For Each l_tCE In l_hst
                            Add(CType(l_tCE.Key, String))
                        Next
                        Host.Control("ListAvailable").Refresh()
                        Host.Control("ListSelected").Refresh()
                End Select
            Case "ButtonRemove"
                Select Case e.Name
                    Case "Click"
                        Dim l_hst As New Hashtable
                        For i As Integer = 0 To m_ListSelected.Count - 1
                            If m_ListSelected.Item(i).Selected Then l_hst.Add(m_ListSelected.Item(i).Key, m_ListSelected.Item(i).Key)
                        Next
                        For Each l_tCE In l_hst
                            Remove(CType(l_tCE.Key, String))
                        Next
                        ' Returned items are appended at the end, so the available list is
                        ' re-sorted; the selected list keeps the order in which items were added.
                        m_ListAvailable.Sort()
                        Host.Control("ListAvailable").Refresh()
                        Host.Control("ListSelected").Refresh()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Parses "name=value" pairs separated by semicolons, e.g. "Mode=1; GUID = abc" gives "abc".
    ''' Names are trimmed and matched regardless of case, the first guid pair wins, pairs with no or
    ''' several equals signs are skipped, and Nothing is returned when no guid pair exists.
    ''' </summary>
    Friend Shared Function GetCreateGUID(ByVal Params As String) As String
        Dim l_String() As String = Split(Params, ";")
        Dim l_Param() As String
        Dim i As Integer
        Dim l_Item As String
        Dim l_ItemValue As String

        Dim l_GUID As String

        For i = 0 To l_String.GetUpperBound(0)
            l_Param = Split(l_String(i), "=")
            If l_Param.Length = 2 Then
                l_Item = l_Param(0).ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim
                l_ItemValue = l_Param(1).Trim
                Select Case l_Item.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    Case "guid"
                        l_GUID = l_ItemValue
                        Exit For
                End Select
            End If
        Next

        Return l_GUID
    End Function

    ''' <summary>
    ''' Does nothing for keys not in the available list; builds a fresh item from key, caption and
    ''' picture, so the selection flag is not carried over.
    ''' </summary>
    Private Sub Add(ByVal GUID As String)
        If m_ListAvailable.KeyExists(GUID) Then
            Dim l_Item As ListItem
            l_Item = m_ListAvailable.GetItem(GUID)
            m_ListAvailable.Remove(GUID)
            m_ListSelected.Add(l_Item.Key, l_Item.CurrentCaption, l_Item.PictureID)
        End If
    End Sub

    Private Sub Remove(ByVal GUID As String)
        If m_ListSelected.KeyExists(GUID) Then
            Dim l_Item As ListItem
            l_Item = m_ListSelected.GetItem(GUID)
            m_ListSelected.Remove(GUID)
            ' The same ListItem object moves back and is then deselected, so it is not picked up
            ' again by the next Add click.
            m_ListAvailable.Add(l_Item)
            l_Item.Selected = False
        End If
    End Sub

    Private Sub AddRemove()
        Dim lHashtable As Hashtable = New Hashtable
        Dim MaxID As Int32
        Dim MaxOrder As Int32
        ' Maximum ID and order over existing rows; both start at 0, so an empty table yields IDs
        ' and orders starting at 1.
        For i As Integer = 0 To m_tbActions.RowCount - 1
            lHashtable.Add(m_tbActions.GetValue(i, "Key"), m_tbActions.GetValue(i, "Key"))
            MaxID = Math.Max(MaxID, CType(m_tbActions.GetValue(i, "Action_ID"), Int32))
            MaxOrder = Math.Max(MaxOrder, CType(m_tbActions.GetValue(i, "Action_Order"), Int32))
        Next
        ' Each selected entry gets a new row. Example: maxima ID 7 and order 3 with two selected
        ' entries give IDs 8 and 9 and orders 4 and 5. Because the offset uses i, an entry that
        ' throws still uses up its number.
        For i As Integer = 0 To m_ListSelected.Count - 1
            Try
                Dim l_GUID As String = CType(m_ListSelected(i).Key, String)
                Dim PictureKey As String = ""
                ' Group entries get an empty picture key; any other GUID must exist in
                ' BusinessObjectInfos, or the lookup throws and the exception is traced.
                If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(l_GUID) Then
                    Dim l_Container As BusinessObjectGroupInfo = Portal.ConfigurationInfo.BusinessObjectGroupInfos(l_GUID)
                Else
                    PictureKey = Portal.ConfigurationInfo.BusinessObjectInfos(l_GUID).PictureKey
                End If
                ' The row key is a new lowercase GUID, while the chosen entry's GUID goes into
                ' Parameters in the form GetCreateGUID reads.
                Dim GUID As String = System.Guid.NewGuid.ToString().ToLower(System.Globalization.CultureInfo.InvariantCulture)
                m_tbActions.Rows.Add(1)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "Type", ActionInfo.ActionType.CreateItem)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "Key", GUID)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "Parameters", "GUID=" & l_GUID)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "Action_ID", MaxID + 1 + i)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "Action_Order", MaxOrder + 1 + i)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "Action_Level", 1)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "PictureID", PictureKey)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "CaptionKey", "")
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "ToolTipTextKey", "")
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "ShowInToolbar", ActionInfo.ActionShowInToolbar.No)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "RibbonProperties", "")
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "CurrentCaption", "")
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "ControlActionAvailability", ActionInfo.ControlActionAvailability.SingleSelect)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "ItemOpenStyle", OpenStyle.OpenReadOnly)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "GroupStructureType", ActionInfo.GroupStructureType.SubStructureOrInline3)
                m_tbActions.SetValue(m_tbActions.RowCount - 1, "CustomString", "")
            Catch ex As Exception
                Trace(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Scans rows whose Type converts to 1 and compares their parsed guid with the given one
    ''' exactly, so case matters; returns the default False when no row matches.
    ''' </summary>
    Private Function ExistsInTable(ByVal GUID As String) As Boolean
        Dim i As Integer
        Dim l_ActionGUID As String
        For i = 0 To m_tbActions.RowCount - 1
            If CType(m_tbActions.GetValue(i, "Type"), Byte) = 1 Then
                l_ActionGUID = GetCreateGUID(CType(m_tbActions.GetValue(i, "Parameters"), String))
                If l_ActionGUID = GUID Then
                    Return True
                End If
            End If
        Next
    End Function

End Class

End Namespace
