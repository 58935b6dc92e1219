Imports OblaTec.BW2Browser.BusinessObjects

Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.Database

Namespace SystemSolution
Public Class UserSelectColorSchema
    Inherits BusinessItem

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Properties.Add("Runtime_PreferredColor_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True).BrowseGUID = "c11b832f-6686-487d-b0d1-ee0cb6ad0f16"
        Properties.Add("Runtime_Advanced_Color", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
        ' The stored value is either the short text of a color dimension or an HTML color. If
        ' nothing is stored, "Red" is used.
        Dim preferredColor As String = Me.Portal.GetUserRegistryEntryValue("50eeb68e-fb18-44f5-8775-c2bab2eac262", Me.Portal.User.ID)
        If String.IsNullOrEmpty(preferredColor) Then
            preferredColor = "Red"
        End If
        Dim colorDims As Long() = Me.Portal.Cache.GetCachedIDs("c11b832f-6686-487d-b0d1-ee0cb6ad0f16")
        For Each colorDimId As Long In colorDims
            ' Matching is an exact, case-sensitive comparison against the short text, and the
            ' first match wins.
            If String.Compare(Me.Portal.Cache.GetItemTextShort(colorDimId), preferredColor) = 0 Then
                Properties("Runtime_PreferredColor_Dimension_ID").Value = colorDimId
                Exit For
            End If
        Next
        ' If no dimension matches, the stored text is used as a free color instead.
        If Properties("Runtime_PreferredColor_Dimension_ID").Value Is Nothing Then
            Properties("Runtime_Advanced_Color").Value = preferredColor
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If sender.Name = "Runtime_PreferredColor_Dimension_ID" Then
            ' The free color can be edited only while no dimension is selected.
            Properties("Runtime_Advanced_Color").ReadOnly = CLng(sender.Value) <> 0
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
        Select Case sender.Name
            Case "btnOk"
                Select Case e.Name
                    Case "Click"
                        'set the user preference by either setting the shortkey of the selected 
                        'coloDimension or by setting the color as html, depending on which is used
                        'Call this registry string only THE COLOR for all mashups.
                        'This is eg called [Color] becaus everybody knows the value can be color and isn't for grade or status.
                        Dim preferredColor As String = Nothing
                        Dim colorId As Long = CLng(Properties("Runtime_PreferredColor_Dimension_ID").Value)
                        ' A selected dimension takes precedence over the free color.
                        If colorId <> 0 Then
                            preferredColor = Me.Portal.Cache.GetItemTextShort(colorId)
                        Else
                            preferredColor = System.Drawing.ColorTranslator.ToHtml(DirectCast(Properties("Runtime_Advanced_Color").Value, Color))
                        End If
                        ' An empty result leaves the stored preference as it was, but the dialog
                        ' still closes with OK.
                        If Not String.IsNullOrEmpty(preferredColor) Then
                            'Menmory: All users already have this LocalID  in ther UserRegistry
                            Me.Portal.SetUserRegistryEntryValue("50eeb68e-fb18-44f5-8775-c2bab2eac262", Me.Portal.User.ID, preferredColor, Nothing)
                        End If

                        Me.DialogResult = BW2DialogResult.OK
                End Select
        End Select
    End Sub
End Class
End Namespace
