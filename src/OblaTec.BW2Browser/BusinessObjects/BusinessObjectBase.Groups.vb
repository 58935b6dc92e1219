Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects

    Partial Public Class BusinessObjectBase

        ''' <summary>
        ''' Lets the user pick a business object group and adds this business object to it (the
        ''' group grid is refreshed). A cancelled browse adds nothing.
        ''' </summary>
        Private Sub BrowseBOGroups()
            Dim groupId As Long = BrowseCG()
            If groupId = 0 Then Return
            AddToGroup(groupId, True)
            Properties.Item("TableContentGroups").Value = m_tbBusinessObjectGroups.GetBytes
            If Host IsNot Nothing AndAlso Host.ControlNames.ContainsKey("TGBusinessObjectGroups") Then
                Dim groupGrid As TreeGrid = DirectCast(Host("TGBusinessObjectGroups"), TreeGrid)
                groupGrid.InnerTable = m_tbBusinessObjectGroups
                groupGrid.RefreshData()
            End If
        End Sub

        ''' <summary>
        ''' Adds a row for group CGid to the group table. An unknown group throws
        ''' ArgumentException. With checkExistence a group already listed is not added again.
        ''' </summary>
        Private Sub AddToGroup(ByVal CGid As Long, ByVal checkExistence As Boolean)
            If Not Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(CGid) Then
                Throw New ArgumentException(NameOf(CGid))
            End If
            Dim groupGuid As String = Portal.ConfigurationInfo.BusinessObjectGroupInfos(CGid).GUID
            If checkExistence Then
                For i As Integer = 0 To m_tbBusinessObjectGroups.RowCount - 1
                    If String.Equals(groupGuid, m_tbBusinessObjectGroups.GetValueAsString(i, "CG_GUID"), StringComparison.InvariantCultureIgnoreCase) Then Return
                Next
            End If
            m_tbBusinessObjectGroups.Rows.Add(1)
            m_tbBusinessObjectGroups.SetValue(m_tbBusinessObjectGroups.RowCount - 1, "CG_GUID", groupGuid)
        End Sub

        ''' <summary>
        ''' Appends the actions copied to the clipboard (CopySelectedActions) to this business
        ''' object's actions, column by column where the names match, and shows them in the action
        ''' grid.
        ''' </summary>
        Private Sub PasteSelectedActionsInteractive(ByVal interactive As IInteractive)
            Dim d As System.Windows.Forms.IDataObject = System.Windows.Forms.Clipboard.GetDataObject()
            If d Is Nothing OrElse Not d.GetDataPresent("BW2SelectedActionInfos") Then Return
            Dim b() As Byte = TryCast(d.GetData("BW2SelectedActionInfos"), Byte())
            If b Is Nothing OrElse b.Length = 0 Then Return

            Dim tbSource As New Table
            tbSource.SetBytes(b)
            For r As Integer = 0 To tbSource.RowCount - 1
                m_tbActions.Rows.Add(1)
                Dim target As Integer = m_tbActions.RowCount - 1
                For c As Integer = 0 To tbSource.Columns.Count - 1
                    Dim name As String = tbSource.Columns.Column(c).Name
                    If m_tbActions.Columns.Exists(name) Then
                        m_tbActions.SetValue(target, name, tbSource.GetValue(r, c))
                    End If
                Next
            Next

            Properties("TableActions").Value = SaveTable(m_tbActions)
            If Host IsNot Nothing AndAlso Host.ControlNames.ContainsKey("TGActions") Then
                Dim grid As TreeGrid = DirectCast(Host("TGActions"), TreeGrid)
                grid.InnerTable = m_tbActions
                grid.RefreshData()
            End If
        End Sub

    End Class

End Namespace
