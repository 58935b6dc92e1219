' Fills a tree grid with the business object types of one fixed object group that the current user
' may view, and opens the selected type in the DataHost form host. When the grid asks for data,
' OnControlEvent builds a table sorted by object code and sets m_RecycleBinObjects_DataRefreshed.
' The grid's DataRefreshed event then rebuilds the visible columns once per fill.
' m_RecycleBinObjects_IgnoreRefreshData is shared by both handlers to block nested refreshes while
' either one is working.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.MimeTypes
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Constants
Imports CS = OblaTec.BW2Browser.Constants.Strings
Imports Nortavex.KnowledgeDesktop
Imports OblaTec.Controls.Chart
Imports OblaTec.BW2Browser.Enums

Namespace KnowledgeDesktop
Public Class RecycleBinSearch
    Inherits BusinessSuiteBase

#Region "Controls definition"

    Private WithEvents m_TGRecycleBinObjects As TreeGrid = Nothing

#End Region
#Region "Methods"

#Region "Events"
    Protected Overrides Sub OnDispose()
        ' Errors from the base dispose are skipped, so the grid reference is still cleared.
        On Error Resume Next
        MyBase.OnDispose()

        '--Form controls
        m_TGRecycleBinObjects = Nothing

    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Dim Name As String = sender.Name

        If Name = "TGRecycleBinObjects" AndAlso TypeOf e Is TreeGrid.RefreshingData Then

            ' Assigning this WithEvents field connects the DataRefreshed and SelectionChanged
            ' handlers, so they do nothing until the grid's first data request.
            m_TGRecycleBinObjects = CType(sender, TreeGrid)

            '--Treegrid
            If Not m_RecycleBinObjects_IgnoreRefreshData Then
                Try
                    ' The Finally below clears this flag even if the fill throws, so later
                    ' refreshes are not locked out.
                    m_RecycleBinObjects_IgnoreRefreshData = True

                    Dim args As TreeGrid.RefreshingData = CType(e, TreeGrid.RefreshingData)

                    Dim tb As New Table
                    tb.Columns.Add("RecycleBin_PictureKey", DataTypeEnum.tString)
                    tb.Columns.Add("RecycleBin_Caption", DataTypeEnum.tString)
                    ' Not shown as a column, but SelectionChanged reads it back to know which item
                    ' to open.
                    tb.Columns.Add("RecycleBin_Item_GUID", DataTypeEnum.tUniqueID)

                    Dim Members() As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectGroupInfos("0ce1f43d-9d96-40bb-8e19-6080cbd69a59").Members
                    Dim MembersOrderedByCode As New SortedList(Of String, BusinessObjectInfo)

                    For Each MemberInfo As BusinessObjectInfo In Members
                        ' SortedList.Add throws on a duplicate Code, and with no Catch here that
                        ' exception aborts the whole fill.
                        MembersOrderedByCode.Add(MemberInfo.Code, MemberInfo)
                    Next

                    ' Rows come out in ascending Code order. For example, members with codes "B"
                    ' and "A" give rows A, then B.
                    For Each MemberInfo As BusinessObjectInfo In MembersOrderedByCode.Values
                        AddRecycleBinObject(tb, MemberInfo.GUID, MemberInfo.CaptionKey, MemberInfo.PictureKey)
                    Next

                    args.Handled = True

                    args.Table = tb

                    ' Tells the DataRefreshed handler that a new table was supplied and its
                    ' columns must be rebuilt.
                    m_RecycleBinObjects_DataRefreshed = True

                Finally
                    m_RecycleBinObjects_IgnoreRefreshData = False
                End Try
            End If

        End If


    End Sub

#End Region

    Private m_RecycleBinObjects_DataRefreshed As Boolean = False
    Private m_RecycleBinObjects_IgnoreRefreshData As Boolean = False

#Region "Procedures"
    ''' <summary>
    ''' Adds at most one row, and only when the user has View permission. Exceptions are logged and
    ''' not rethrown, so one bad entry does not stop the loop that calls this.
    ''' </summary>
    Private Sub AddRecycleBinObject(ByVal tb As Table, ByVal GUID As String, Optional ByVal CaptionKey As String = "", Optional ByVal PictureKey As String = "")
        Try
            Dim Info As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(GUID)

            If Portal.User.HasPermission(Info.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.View, Info, 0L, Nothing) Then

                tb.Rows.Add(1)
                Dim RowIndex As Integer = tb.RowCount - 1


                '--
                Dim Caption As String = Info.CurrentCaption
                ' A non-empty CaptionKey overrides the object's current caption. An empty
                ' PictureKey falls back to the object's own picture key.
                If CaptionKey <> "" Then
                    Caption = GetCaptionByKey(CaptionKey)
                End If
                If PictureKey = "" Then PictureKey = Info.PictureKey

                '--
                tb.SetValue(RowIndex, "RecycleBin_PictureKey", PictureKey)
                tb.SetValue(RowIndex, "RecycleBin_Caption", Caption)
                tb.SetValue(RowIndex, "RecycleBin_Item_GUID", Info.GUID)

            End If
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    '--m_TGRecycleBinObjects
    Private Sub m_TGRecycleBinObjects_DataRefreshed(ByVal sender As TreeGrid) Handles m_TGRecycleBinObjects.DataRefreshed
        ' Runs once per fill: the flag is reset at once, and the handler is skipped while a fill
        ' is in progress.
        If Not m_RecycleBinObjects_IgnoreRefreshData AndAlso m_RecycleBinObjects_DataRefreshed Then
            m_RecycleBinObjects_DataRefreshed = False
            Try
                m_RecycleBinObjects_IgnoreRefreshData = True
                ' Keeps the column changes below from starting another grid refresh. It is reset
                ' in Finally.
                m_TGRecycleBinObjects.IgnoreRefresh = True

                '--Build Columns
                m_TGRecycleBinObjects.Columns.Clear()
                ' Column names must match the table column names set in OnControlEvent.
                m_TGRecycleBinObjects.Columns.AddAsPicture("RecycleBin_PictureKey", "", "table_columnheader_objecttype", "", False, "", False, True, True)
                m_TGRecycleBinObjects.Columns.Add("RecycleBin_Caption", "", "Medium", "Caption", False, True, True)


            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            Finally
                m_RecycleBinObjects_IgnoreRefreshData = False
                m_TGRecycleBinObjects.IgnoreRefresh = False
            End Try
        End If

    End Sub

    Private Sub m_TGRecycleBinObjects_SelectionChanged(ByVal sender As Forms.Control) Handles m_TGRecycleBinObjects.SelectionChanged
        ' Uses the grid's current row in its inner table, so it depends on the GUID column filled
        ' by AddRecycleBinObject.
        Dim ItemGUID As String = CStr(m_TGRecycleBinObjects.InnerTable.GetValue(m_TGRecycleBinObjects.InnerTable.CurrentRowIndex, "RecycleBin_Item_GUID"))
        Dim item As BusinessItem = CreateItem(ItemGUID, False)

        Try
            ' If Show fails, the new item is closed rather than left open, and the error is
            ' logged.
            item.Show(CType(Host.Control("DataHost"), FormHost))
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
            If item IsNot Nothing Then
                item.Close()
                item = Nothing
            End If
        End Try
    End Sub

#End Region
#End Region
End Class
End Namespace
