' Shows which business objects a chosen business object refers to, as a tree in the TGDependency
' grid. Choosing a GUID in Runtime_BusinessObjectGuid triggers FillTable, which walks the
' references recursively through FillDependencies and GetDependency and hands the resulting
' four-column table to the grid.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace PublicObjects


    Public Class DataSynchronizer
        Inherits BusinessItem

        Private m_table As OblaTec.BW2Browser.Tools.Table
        Private m_hashtable As Hashtable

        ''' <summary>
        ''' Collects the business objects that the object's properties browse into, either directly
        ''' or through each member of a browse group; the same object can appear more than once.
        ''' </summary>
        Private Function GetDependency(ByVal boi As BusinessObjectInfo) As ArrayList
            Dim resultArray As New ArrayList
            For i As Integer = 0 To boi.PropertyInfos.Count - 1
                Dim pi As PropertyInfo = boi.PropertyInfos.Item(i)
                If pi.m_BrowseGUID <> "" Then
                    If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(pi.m_BrowseGUID) Then
                        resultArray.Add(Portal.ConfigurationInfo.BusinessObjectInfos.Item(pi.m_BrowseGUID))
                    ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(pi.m_BrowseGUID) Then
                        Dim str As String = Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item(pi.m_BrowseGUID).MembersGUID
                        If str <> "" Then
                            Dim guids() As String = Split(str, ",")
                            For j As Integer = 0 To guids.GetUpperBound(0)
                                resultArray.Add(Portal.ConfigurationInfo.BusinessObjectInfos.Item(guids(j)))
                            Next
                        End If
                    End If
                End If
            Next
            Return resultArray
        End Function

        ''' <summary>
        ''' Walks the references depth first. m_hashtable marks each ID 1 while its references are
        ''' walked and 2 once its row is written, so each object gets one row and cycles stop at IDs
        ''' already seen. Rows are appended after their references: if A refers to B and C, and B
        ''' refers to C, the rows are C (parent B), B (parent A), A (parent 0). Objects with no
        ''' references become Key Data with order 0, and the others become Related Object with order
        ''' 1.
        ''' </summary>
        Private Sub FillDependencies(ByVal boi As BusinessObjectInfo, ByVal parentID As Long, Optional ByVal appendix As String = "")
            Dim type As String = ""
            If m_hashtable.ContainsKey(boi.ID) = False Then
                m_hashtable.Item(boi.ID) = 1
                Dim order As Double = 0
                Dim deparr As ArrayList = GetDependency(boi)
                If deparr.Count = 0 Then
                    type = "Key Data"
                Else
                    order = 1
                    type = "Related Object"
                    For i As Integer = 0 To deparr.Count - 1
                        Dim xboi As BusinessObjectInfo = DirectCast(deparr(i), BusinessObjectInfo)
                        If xboi.ID = boi.ID Then
                            type &= " with self reference"
                        Else
                            Dim ap As String = ""
                            If CInt(m_hashtable.Item(xboi.ID)) = 1 Then
                                ap = " (resolve later)"
                            End If
                            FillDependencies(DirectCast(deparr(i), BusinessObjectInfo), boi.ID, ap)
                        End If
                    Next
                End If
                Dim row As Integer = m_table.RowCount
                m_hashtable.Item(boi.ID) = 2
                m_table.Rows.Add(1)
                m_table.SetValue(row, 0, boi.ID)
                m_table.SetValue(row, 1, parentID)
                m_table.SetValue(row, 2, order)
                m_table.SetValue(row, 3, type & appendix)

            End If
        End Sub

        ''' <summary>
        ''' Resets the shared table and the visited set before each walk, so the grid shows only the
        ''' new object's tree.
        ''' </summary>
        Private Sub FillTable(ByVal BOGuid As String)
            Dim tbl As New Tools.Table
            tbl.Columns.Add("BO_ID", DataTypeEnum.tLong)
            tbl.Columns.Add("BO_DependsOn_BO_ID", DataTypeEnum.tLong)
            tbl.Columns.Add("BO_Order", DataTypeEnum.tDouble)
            tbl.Columns.Add("BO_Type", DataTypeEnum.tString)

            m_table = tbl
            m_hashtable = New Hashtable
            FillDependencies(Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOGuid), 0)

            DirectCast(Me.Host.Control("TGDependency"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable = tbl
        End Sub

        Protected Overrides Sub OnCreate()
            With Me.Properties.Add("Runtime_BusinessObjectGuid", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
                .BrowseGUID = "6757bd16-bb73-4418-96b9-0371e087edee"
            End With
        End Sub

        ''' <summary>
        ''' Rebuilds the tree whenever the runtime GUID property changes.
        ''' </summary>
        Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessObjects.BusinessProperty)
            If reason IsNot Nothing Then
                If "Runtime_BusinessObjectGuid" = reason.Name Then
                    FillTable(reason.Value)
                End If
            End If
        End Sub

    End Class

End Namespace
