Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects

    Partial Public Class SharedActions

        ''' <summary>
        ''' Adds the entries of every PropertyChangeActionInfo under rootMenuItem, in order (see
        ''' AddPropertyChangeAction).
        ''' </summary>
        Public Sub AddPropertyChangeActions(ByVal rootMenuItem As Tools.MenuItem,
                                            ByVal ItemID As Long,
                                            ByVal boi As BusinessObjectInfo,
                                            ByVal props As IEnumerable(Of PropertyChangeActionInfo))
            If rootMenuItem Is Nothing OrElse props Is Nothing Then Return
            For Each info As PropertyChangeActionInfo In props
                AddPropertyChangeAction(rootMenuItem, ItemID, boi, info)
            Next
        End Sub

        ''' <summary>
        ''' Adds the set-value entries of one property under rootMenuItem. A separator info adds a
        ''' separator. A property the business object does not have adds nothing. The entries are
        ''' keyed with SetPropertyValueMenuKey, so a click changes the property of the selected
        ''' items; the entry matching the current value of ItemID (if the source knows it) is
        ''' checked. The entries are: for an expanded property (LoadFromCache,
        ''' LoadActiveDimension) the items of the related business object; for a property with a
        ''' list its list items; for a Boolean property Yes and No.
        ''' </summary>
        Public Sub AddPropertyChangeAction(ByVal rootMenuItem As Tools.MenuItem,
                                           ByVal ItemID As Long,
                                           ByVal boi As BusinessObjectInfo,
                                           ByVal info As PropertyChangeActionInfo)
            If rootMenuItem Is Nothing OrElse info Is Nothing Then Return
            If info.IsSeparator Then
                AddSeparatorToMenu(rootMenuItem)
                Return
            End If
            If boi Is Nothing OrElse String.IsNullOrEmpty(info.PropertyName) Then Return
            If Not boi.PropertyInfos.KeyExists(info.PropertyName) Then Return

            Dim pi As PropertyInfo = boi.PropertyInfos(info.PropertyName)
            Dim currval As Object = Nothing
            If ItemID <> 0 AndAlso ExistsInSource(ItemID, pi.Name) Then
                currval = GetValueFromSource(ItemID, pi.Name)
                If currval Is DBNull.Value Then currval = Nothing
            End If

            Select Case info.PropertyExpansionMode
                Case PropertyChangeActionInfo.ExpansionMode.LoadFromCache,
                     PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension
                    Dim relGuid As String = pi.m_BrowseGUID
                    If String.IsNullOrEmpty(relGuid) OrElse Not boi.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(relGuid) Then Return
                    Dim relboi As BusinessObjectInfo = boi.Portal.ConfigurationInfo.BusinessObjectInfos(relGuid)
                    Dim parent As Tools.MenuItem = AddActionToMenu(rootMenuItem, "propertychange:" & pi.Name.ToLowerInvariant(), pi.Name)
                    AddPropertyExpandedActions(parent, relboi, pi, info.PropertyExpansionMode, currval)
                    Return
            End Select

            If pi.m_ListItems IsNot Nothing AndAlso pi.m_ListItems.Length > 0 Then
                Dim parent As Tools.MenuItem = AddActionToMenu(rootMenuItem, "propertychange:" & pi.Name.ToLowerInvariant(), pi.Name)
                For Each li As PropertyInfo.ListItemsInfo In pi.m_ListItems
                    Dim menuKey As New SetPropertyValueMenuKey(pi.Name, li.Key)
                    Dim m = AddActionToMenu(parent, menuKey.ToString, li.CaptionKey)
                    m.OpenStyle = BusinessItem.OpenStyle.OpenForWrite
                    If currval IsNot Nothing Then m.Checked = String.Equals(CStr(currval), li.Key, StringComparison.InvariantCultureIgnoreCase)
                Next
            ElseIf pi.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                Dim parent As Tools.MenuItem = AddActionToMenu(rootMenuItem, "propertychange:" & pi.Name.ToLowerInvariant(), pi.Name)
                Dim yes = AddActionToMenu(parent, New SetPropertyValueMenuKey(pi.Name, "1").ToString, "Yes")
                yes.OpenStyle = BusinessItem.OpenStyle.OpenForWrite
                Dim no = AddActionToMenu(parent, New SetPropertyValueMenuKey(pi.Name, "0").ToString, "No")
                no.OpenStyle = BusinessItem.OpenStyle.OpenForWrite
                If currval IsNot Nothing Then
                    Dim b As Boolean = CBool(currval)
                    yes.Checked = b
                    no.Checked = Not b
                End If
            End If
        End Sub

    End Class

End Namespace
