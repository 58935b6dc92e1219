' Customizing screen with a folder tree and a registry grid. Each refresh of TGRegistryFolders
' filters the folder table through CheckSecurity. CheckSecurity marks rows in a RunTimeHide
' column, hiding whole subtrees through SetHidden, then deletes marked rows and picks a current
' row. Registry rows get translated display values on refresh. While the form is open, m_app (set
' in OnCreate, cleared in OnClose) delivers CacheChanged so changed user registry entries redraw
' their grid row.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Public Class Customizing
  Inherits BusinessSuiteBase

  Private WithEvents m_app As OblaTec.BW2Browser.Application

  Protected Overrides Sub OnCreate()
    m_app = Application
    MyBase.Properties.Add("Runtime_Folder_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)

  End Sub

  Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

    Select Case sender.Name
      Case "TGRegistryFolders"
        If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData Then
          With CType(e, Controls.TreeGrid.RefreshingData)
            'Note: e.Handled is set, which means that the TGRegistryFolders is NOT filled with data (StaticTreeGrid)
            e.Handled = True
            ' CheckSecurity edits the supplied table in place, so the tree shows only the rows it
            ' leaves.
            CheckSecurity(.Table)
          End With
        End If
      Case "TGRegistry"
        If TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData Then
          With CType(e, Controls.TreeGrid.RefreshingData)
            OblaTec.BW2Browser.SystemSolution.UserRegistryEntryOverview.TranslateDisplayValue(Me.Portal, .Table)
          End With
        End If
    End Select
  End Sub

  Protected Overrides Sub OnClose(ByRef cancel As Boolean)
    m_app = Nothing
  End Sub

  ''' <summary>
  ''' With On Error Resume Next, a failing step, such as a non-numeric entry text, is skipped
  ''' without notice.
  ''' </summary>
  Private Sub m_app_CacheChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal delete As Boolean) Handles m_app.CacheChanged
    'make unchecked changes by user registry entries active
    On Error Resume Next

    ' Only non-delete changes to items of this business object count; the entry's RegistryEntry
    ' ID, read as cache text, picks the TGRegistry row to redraw, and empty text redraws nothing.
    If boi.GUID = "e4d0ec4a-a166-4b54-94c8-e66de76da9cf" Then
      If delete = False Then
        Dim regentry As String

        regentry = Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_RegistryEntry_ID}]")

        If regentry <> "" Then
          CType(Host.Control("TGRegistry"), Controls.TreeGrid).InvalidateRow(CLng(regentry))
        End If

      End If
    End If

  End Sub


  Private Sub CheckSecurity(ByVal innertable As OblaTec.BW2Browser.Tools.Table)

    ' RunTimeHide holds 1 for rows to drop; it is added when the query did not return it.
    If innertable.Columns.Exists("RunTimeHide") = False Then
      innertable.Columns.Add("RunTimeHide", OblaTec.BW2Global.DataTypeEnum.tBoolean)
    End If

    ' To keep track of hidden folders
    Dim hiddenFoldersCheck As New Hashtable()

    Dim i As Integer
    Try
      ' First pass: a row whose Folder_Name equals this business object's GUID is hidden alone;
      ' any other non-empty name hides the row and its subtree. An exception ends the pass
      ' silently at that row.
      For i = 0 To innertable.RowCount - 1

        Dim lineOwner As String = innertable.GetValueAsString(i, "Folder_Name")
        If lineOwner <> "" Then
          If [String].Equals(lineOwner, BusinessObject.GUID, StringComparison.InvariantCultureIgnoreCase) Then
            innertable.SetValue(i, "RunTimeHide", 1)
          Else
            SetHidden(innertable, i)
          End If
        End If

      Next i
    Catch
    End Try

    For i = 0 To innertable.RowCount - 1

      Try
        ' Second pass checks only rows still visible: security group read permission first, then
        ' the translation's business object.
        If CInt(innertable.GetValue(i, "RunTimeHide")) = 0 Then

          Dim bSetAllInvisible As Boolean = False
          'under bas ver 4 rules we are also taking a look to security group

          Dim secGroupGuid As String = CStr(innertable.GetValue(i, "Folder_SecurityGroup_Guid"))
          If secGroupGuid <> "" Then
            If Portal.User.HasPermission(secGroupGuid, Nortavex.ObjectModel.ItemPermission.Read, Nothing, 0, Nothing) = False Then
              SetHidden(innertable, i)
              hiddenFoldersCheck.Item(CLng(innertable.GetValue(i, "Folder_ID"))) = 1
              bSetAllInvisible = True
            End If
          End If

          If bSetAllInvisible = False Then

            Dim bItem As Boolean = False
            Dim boGUID As String = CStr(innertable.GetValue(i, "Translation_BusinessObject_Guid"))
            ' True for top-level folders, whose parent ID is 0.
            Dim parentFolderValue As Boolean = CLng(innertable.GetValue(i, "Folder_Parent_Folder_ID")) = 0

            Dim boInfo As BusinessObjectInfo

            If boGUID <> "" Then

              If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(boGUID) = True Then
                boInfo = Portal.ConfigurationInfo.BusinessObjectInfos(boGUID)
                If Portal.User.HasPermission(boInfo.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.Read, boInfo, 0, Nothing) = False Then
                  SetHidden(innertable, i)
                  hiddenFoldersCheck.Item(CLng(innertable.GetValue(i, "Folder_ID"))) = 1
                End If
              Else
                ' A business object GUID not in the configuration hides the row without recording
                ' it for the later check.
                SetHidden(innertable, i)

              End If

              'check if customizing item needs hide
            ElseIf parentFolderValue Then

              ' bItem is never set True, so every top-level folder without a business object is
              ' recorded here.
              If parentFolderValue AndAlso Not bItem Then
                hiddenFoldersCheck.Item(CLng(innertable.GetValue(i, "Folder_ID"))) = 1
              End If
            End If

          End If

        End If

      Catch ex As Exception
        ' Any failure while checking a row hides that row and its subtree.
        SetHidden(innertable, i)
      End Try

    Next i

    'did we hide any subfolder of hidden folder?
    For Each hiddenFolder As DictionaryEntry In hiddenFoldersCheck
      ' Recorded folders still visible are hidden when no direct child is visible. Folders
      ' recorded after SetHidden are already marked, so in effect this decides the top-level
      ' folders from the second pass. Example: folder 5 with children 7 and 8 both hidden becomes
      ' hidden.
      Dim idx As Integer = innertable.GetRowIndex(CLng(hiddenFolder.Key), "Folder_ID")
      If idx >= 0 Then
        If CInt(innertable.GetValue(idx, "RunTimeHide")) = 0 Then
          Dim bVisibleSubFolderFound As Boolean = False
          For j As Integer = 0 To innertable.RowCount - 1
            If CLng(innertable.GetValue(j, "Folder_Parent_Folder_ID")) = CLng(hiddenFolder.Key) Then
              If CInt(innertable.GetValue(j, "RunTimeHide")) = 0 Then
                bVisibleSubFolderFound = True
                Exit For
              End If
            End If
          Next j
          If bVisibleSubFolderFound = False Then
            SetHidden(innertable, idx)
          End If
        End If
      End If
    Next hiddenFolder

    ' Deleting from the end keeps the indices of rows not yet visited valid.
    For i = innertable.RowCount - 1 To 0 Step -1
      If CInt(innertable.GetValue(i, "RunTimeHide")) = 1 Then
        innertable.DeleteRow(i)
      End If
    Next i
    Dim SelectNodeRow As Integer = -1

    For i = 0 To innertable.RowCount - 1
      ' Any non-zero parent ID counts as True, so the first non-top-level row becomes the fallback
      ' selection, or -1 if none.
      If CLng(innertable.GetValue(i, "Folder_Parent_Folder_ID")) Then
        If SelectNodeRow < 0 Then
          SelectNodeRow = i
          Exit For
        End If
      End If
    Next i

    If innertable.CurrentRowIndex < 0 OrElse CInt(innertable.GetValue("RunTimeHide")) = 1 Then
      innertable.CurrentRowIndex = SelectNodeRow
    End If
  End Sub

  ''' <summary>
  ''' Marks row ix and recurses into every row whose parent is its Folder_ID, hiding the whole
  ''' subtree; each call scans every row.
  ''' </summary>
  Private Sub SetHidden(innertable As OblaTec.BW2Browser.Tools.Table, ix As Integer)
    innertable.SetValue(ix, "RunTimeHide", 1)

    Dim j As Integer
    Dim idToHide As Long = CLng(innertable.GetValue(ix, "Folder_ID"))

    For j = 0 To innertable.RowCount - 1

      If CLng(innertable.GetValue(j, "Folder_Parent_Folder_ID")) = idToHide Then
        SetHidden(innertable, j)
      End If

    Next j

  End Sub

End Class
