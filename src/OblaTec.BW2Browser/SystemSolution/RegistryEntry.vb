' Defines a registry entry business item whose content type, chosen from a fixed strict list,
' drives both its form and the default value saved with it. OnCreate builds that list and locks
' the type and linked business object once the item has an ID. OnLayout and OnSyncUIState both go
' through UpdateContentType, which shows the business-object input and makes its value required
' only for GUID entries. When a new, visible entry is saved, OnSaveInternal adds a user registry
' entry to the same DB script, seeded with GetContentTypeDefaultValue.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace SystemSolution
Public Class RegistryEntry
    Inherits BusinessObjects.BusinessItem

    ''' <summary>
    ''' Initalise an instance of this businessobject type and basic properties used
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' The empty key is displayed as Text, so an entry with no explicit type counts as plain
        ' text.
        Dim ContentTypes As New ListItems(True)
        ContentTypes.Add("", "Text")
        ContentTypes.Add("HTML", "HTML")
        ContentTypes.Add("Boolean", "Boolean")
        ContentTypes.Add("Integer", "Integer")
        ContentTypes.Add("Decimal", "Decimal")
        ContentTypes.Add("Date", "Date")
        ContentTypes.Add("Color", "Color")
        ContentTypes.Add("GUID", "GUID")
        Properties.Item("RegistryEntry_ContentType").ListItems = ContentTypes
        ' Strict listing limits the type to these eight keys.
        Properties.Item("RegistryEntry_ContentType").ListStrict = True

        ' A missing value is replaced by the empty key, so the type shows as Text and the string
        ' comparisons below never see Nothing.
        If Properties.Item("RegistryEntry_ContentType").Value Is Nothing Then
            Properties.Item("RegistryEntry_ContentType").Value = ""
        End If

        ' A nonzero ID means the entry is already stored, so its type and linked business object
        ' can no longer be changed.
        If ID <> 0 Then
            Properties.Item("RegistryEntry_ContentType").ReadOnly = True
            Properties.Item("Translation_BusinessObject_Guid").ReadOnly = True
        End If
    End Sub


    ''' <summary>
    ''' Evaluates visibility of UI elements
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        UpdateContentType()
    End Sub

    ''' <summary>
    ''' Show or hide UI elements based on ContentType
    ''' </summary>
    Private Sub UpdateContentType()

        Dim ContentType As String = Properties.Item("RegistryEntry_ContentType").Value

        ' The picker appears only while a GUID entry is still new, matching the read-only lock set
        ' in OnCreate.
        Host.Control("InputBusinessObject").Visible = (ContentType = "GUID") AndAlso (Me.ID = 0)
        If ContentType = "GUID" Then
            Dim BusinessObject As String = Properties.Item("Translation_BusinessObject_Guid").Value
            Properties.Item("Translation_BusinessObject_Guid").RequiresValue = True
        Else
            Properties.Item("Translation_BusinessObject_Guid").RequiresValue = False
        End If


    End Sub

    ''' <summary>
    ''' Maps the current type to the starting user value: Integer gives "0", HTML gives "", and an
    ''' unlisted key gives Nothing.
    ''' </summary>
    Private Function GetContentTypeDefaultValue() As Object
        Select Case CStr(Properties.Item("RegistryEntry_ContentType").Value)
            Case "", "Text", "HTML", "Date", "GUID", "Color"
                Return ""
            Case "Boolean", "Integer", "Decimal"
                Return "0"
            Case Else
                Return Nothing
        End Select
    End Function


    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessObjects.BusinessProperty)
        ' A Nothing reason means a full refresh, so the layout is re-evaluated in that case too.
        If (reason Is Nothing) OrElse (reason.Name = "RegistryEntry_ContentType") Then
            UpdateContentType()
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        ' Copies a runtime-supplied type into the stored type property.
        If sender.Name = "Runtime_ContentType" Then
            Properties.Item("RegistryEntry_ContentType").Value = sender.Value
        End If
    End Sub


    ''' <summary>
    ''' Create mandatory UserRegistryEntry rights linkage when new Registry Menu item is added
    ''' </summary>
    Protected Friend Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)
        ' Runs only on the first save of a visible entry.
        If (Me.ID = 0) AndAlso Visible Then
            Dim uRegistry As BusinessObjects.BusinessItem = CreateItem("e4d0ec4a-a166-4b54-94c8-e66de76da9cf", True)
            ' Refers to this entry by UniqueId, since its ID is still 0 here.
            uRegistry.Properties.Item("UserRegistryEntry_RegistryEntry_ID").Value = New ResolveID(Me.UniqueId)
            uRegistry.Properties.Item("UserRegistryEntry_Value").Value = GetContentTypeDefaultValue()
            uRegistry.Properties.Item("UserRegistryEntry_User_ID").Value = Nothing
            ' Queued into the same DBScript, so it is written together with this entry.
            uRegistry.SaveAndCloseToDBScript(dbs, True)
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If TypeOf sender Is TreeGrid Then
            If TypeOf e Is TreeGrid.RefreshingData Then
                ' Display values in the grid table are translated before the base handler
                ' processes the refresh.
                UserRegistryEntryOverview.TranslateDisplayValue(Me.Portal, DirectCast(e, TreeGrid.RefreshingData).Table)
            End If
        End If

        MyBase.OnControlEvent(sender, e)
    End Sub
End Class

End Namespace
