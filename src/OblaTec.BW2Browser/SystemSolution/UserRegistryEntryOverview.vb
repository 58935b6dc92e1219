' Shows user registry entries in a tree grid, turning each stored value into display text plus an
' icon. TranslateDisplayValue runs on every grid refresh and reads the content type and business
' object of each row's registry entry from the cache. Opening a row tied to one fixed registry
' entry opens a separate item instead. From OnCreate until OnClose the form follows the
' application's CacheChanged event and redraws the row of a changed entry.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Maintenance
Namespace SystemSolution

Public Class UserRegistryEntryOverview
    Inherits BusinessItem
    Private WithEvents m_app As Application

    Protected Overrides Sub OnCreate()
        ' Assigning the WithEvents field attaches m_app_CacheChanged; OnClose sets it to Nothing
        ' to detach it.
        m_app = Application
        Properties.Add("Runtime_Folder_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
    End Sub
    Public Shared Sub TranslateDisplayValue(ByVal portal As OblaTec.BW2Browser.Portal, ByVal t As Tools.Table)
        ' Columns(name) is used as an existence test; both display columns are added when
        ' DisplayValue is missing.
        If Not t.Columns("DisplayValue") Then
            t.Columns.Add("DisplayValue", BW2Global.DataTypeEnum.tString)
            t.Columns.Add("DisplayIcon", BW2Global.DataTypeEnum.tString)
        End If

        For i As Integer = 0 To t.RowCount - 1
            Dim v As String = ""
            ' The value column is used when the table has one. Otherwise the value comes from the
            ' cache, or stays empty if the entry is not cached.
            If t.Columns("UserRegistryEntry_Value") Then
                v = CStr(t.GetValue(i, "UserRegistryEntry_Value"))
            Else
                Dim UserRegistryEntryID As Long = CLng(t.GetValue(i, "UserRegistryEntry_ID"))
                If portal.Cache.IsCached(UserRegistryEntryID) Then
                    v = portal.Cache.GetItemText(UserRegistryEntryID, "[{UserRegistryEntry_Value}]")
                Else
                    v = ""
                End If
            End If

            Dim RegistryEntryID As Long = CLng(t.GetValue(i, "UserRegistryEntry_RegistryEntry_ID"))
            Dim ct As String = portal.Cache.GetItemText(RegistryEntryID, "[{RegistryEntry_ContentType}]")
            Dim bo As String = portal.Cache.GetItemText(RegistryEntryID, "[{Translation_BusinessObject_Guid}]")
            Dim icon As String = ""
            If ct = "GUID" Then
                If v <> "" Then
                    Dim x As Long
                    ' A numeric value is read as an item ID and anything else as a GUID. If the
                    ' GUID lookup fails, the GUID text stays as the value and the icon becomes
                    ' "msgbox4".
                    If IsNumeric(v) Then
                        x = CLng(v)
                        v = portal.Cache.GetItemTextMedium(x)
                        icon = portal.Cache.GetItemTextPictureName(x)
                    Else
                        Dim tmpGuid As String = v
                        Try
                            x = portal.GetItemIDbyGUID(tmpGuid)
                            v = portal.Cache.GetItemTextMedium(x)
                            icon = portal.Cache.GetItemTextPictureName(x)
                        Catch
                            icon = "msgbox4"
                        End Try
                    End If
                End If
            ElseIf ct = "Boolean" Then
                ' Normalizes "", "0" and "1" to "False"/"True" and uses the result as the icon
                ' name with empty text. Any other value passes through as the icon name.
                If v = "" Then v = "False"
                If v = "0" Then v = "False"
                If v = "1" Then v = "True"
                icon = v
                v = ""
            End If
            t.SetValue(i, "DisplayValue", v)
            t.SetValue(i, "DisplayIcon", icon)
        Next
    End Sub


    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        If TypeOf sender Is TreeGrid AndAlso TypeOf e Is TreeGrid.RefreshingData Then
            TranslateDisplayValue(Me.Portal, DirectCast(e, TreeGrid.RefreshingData).Table)
        End If

        If TypeOf sender Is TreeGrid And e.Name = "MenuItem.OpenItem" Then
            Dim t As TreeGrid = DirectCast(sender, TreeGrid)
            If t.InnerTable.Columns("UserRegistryEntry_RegistryEntry_ID") Then
                Dim ID As Long = CLng(t.InnerTable.GetValue("UserRegistryEntry_RegistryEntry_ID"))
                ' Compares the row's registry entry with the ID of one fixed GUID and marks the
                ' event handled before the base handler runs.
                If ID = Me.Portal.GetItemIDbyGUID("50eeb68e-fb18-44f5-8775-c2bab2eac262") Then
                    Me.Portal.CreateItem("d1e24f85-de80-4782-9ef2-3f2f99e2bd27", False).Show()
                    e.Handled = True
                End If
            End If
        End If
        MyBase.OnControlEvent(sender, e)
    End Sub

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        m_app = Nothing
    End Sub

    Private Sub m_app_CacheChanged(ItemID As Long, boi As Infos.BusinessObjectInfo, delete As Boolean) Handles m_app.CacheChanged
        ' Errors are skipped, for example when the grid control is not found.
        On Error Resume Next
        If boi.GUID = "e4d0ec4a-a166-4b54-94c8-e66de76da9cf" Then
            If Not delete Then
                Dim g As String = Me.Portal.Cache.GetItemText(ItemID, "[{UserRegistryEntry_RegistryEntry_ID}]")
                If g <> "" Then
                    ' Grid rows are invalidated by the registry entry ID read from the changed
                    ' item.
                    CType(Me.Host("TGRegistry"), TreeGrid).InvalidateRow(CLng(g))
                End If
            End If
        End If
    End Sub

End Class
End Namespace
