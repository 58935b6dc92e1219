' Customizes the translation item. An editable code and a generated hidden key swap in and out of
' Translation_Code as Translation_Hidden toggles, and each is remembered in a field. A
' save-and-clone menu copies writable properties into a new item and bumps the number in its code.
' Code uniqueness is checked live while typing, with a warning in a status bar item whose icon a
' timer blinks. It is checked again before saving, where a duplicate throws.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos


Namespace BusinessObjects
Public Class Translation : Inherits OverridableBusinessItem
  Private m_HiddenKey As String=""
  Private m_NormalKey As String=""

  Private WithEvents m_BlinkTimer As New Timer 

  Protected Overrides sub OnCreate()
  
  m_HiddenKey = System.Guid.NewGuid.ToString 
  ' For items already stored (nonzero ID), the hidden flag and the object GUID are frozen. The
  ' current code seeds whichever key matches the flag, replacing the generated GUID when the item
  ' is hidden.
  if me.ID <> 0 then
  me.Properties("Translation_Hidden").ReadOnly = True
  me.Properties("Translation_BusinessObject_Guid").ReadOnly = True
  
  If me.Properties("Translation_Hidden").Value then
  m_HiddenKey=me.Properties("Translation_Code").Value
  me.Properties("Translation_Code").ReadOnly = True
  Else
  m_NormalKey=me.Properties("Translation_Code").Value
  me.Properties("Translation_Code").ReadOnly = False
  End if
  End if 
  
  me.Menus.Add("BW2SaveAndClone", "SaveAndClone","saveandclone", "SaveAndClone")
  
  ' Ticks every 1100 ms to blink the warning icon; the tick handler re-enables the timer each
  ' time.
  m_BlinkTimer.Enabled = true
  m_BlinkTimer.Interval=1100
  End Sub
  
  Protected Overrides Sub OnDispose()
    Me.m_BlinkTimer.Dispose
    Me.m_BlinkTimer = Nothing
    
  End Sub
  Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue as object)

   Select Case sender.Name
   Case "Translation_Hidden"
   ' Swapping keeps both codes. For example, with typed code "Label1", hiding shows the hidden key
   ' as read-only, and unhiding restores "Label1" from m_NormalKey.
   If sender.Value then
   me.Properties("Translation_Code").Value = m_HiddenKey
   me.Properties("Translation_Code").ReadOnly = True
   Else
    me.Properties("Translation_Code").ReadOnly= False
   me.Properties("Translation_Code").Value = m_NormalKey
   End if
   Case "Translation_Code"
    ' Edits made while the item is hidden are not recorded, so m_NormalKey keeps the last visible
    ' code.
    If Not me.Properties("Translation_Hidden").Value Then
    m_NormalKey = sender.Value
    End If
    end select
  End Sub
  Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue as object, ByRef cancel As Boolean) 
    
     Select Case sender.Name
       Case "Translation_Hidden"
    
    End Select
    
  End Sub
    Protected Overrides Sub OnFillToolBar()
    host.ToolBar.AddAtPosition(Nothing, 2, False, 0)
    host.ToolBar.AddAtPosition(Menus("BW2SaveAndClone"), 3, True, 0)
    If Not host.StatusBar.Exists("BW2Warning") Then
      host.StatusBar.Add("BW2Warning", 0, "", "", 0)
      DirectCast(host.StatusBar.Item("BW2Warning"), Tools.InfoMenuItem).Alignment = Controls.TextAlignment.Left
    End If

  End Sub
  protected overrides Sub OnMenuItemClick(ByVal Key as string, ByVal button As system.Windows.Forms.MouseButtons)
    If Key = "BW2SaveAndClone" Then

      Dim t As BusinessItem = CreateItem(BusinessObject.GUID, False)
      Try

        Dim propname As String, idx As Integer, value As String, idx2 As Integer
        For Each propname In Me.Properties.GetNames
          ' Only properties that the clone has and can write are copied; read-only ones keep the
          ' clone's own values.
          If t.Properties.Exists(propname) AndAlso Not t.Properties(propname).ReadOnly Then
            t.Properties(propname).Value = Me.Properties(propname).Value
          End If
        Next
        idx2 = 2
        value = me.Properties("Translation_Code").Value
        ' Increments the last run of digits. For "Label12b", the final "2" is at index 6; the loop
        ' walks back to index 5, parses "12" and builds "Label13b". A code without digits leaves
        ' the clone's code empty. Integer.Parse overflows on a run too long for Integer, and the
        ' Catch handles that.
        idx = value.LastIndexOfAny("0123456789".ToCharArray)
        If idx >= 0 Then
          Dim s As Integer = idx + 1
          While idx > 0 AndAlso Char.IsDigit(value.Chars(idx - 1))
            idx -= 1
          End While
          idx2 = Integer.Parse(value.Substring(idx, s - idx)) + 1
          value = Left(value, idx) & idx2 & value.Substring(s)
          t.Properties("Translation_Code").Value = value
        Else
          t.Properties("Translation_Code").Value = ""
        End If
        ' Any exception from copying, numbering or saving lands in the Catch, which closes the
        ' unsaved clone instead of showing it and passes the exception on.
        SaveAndClose()
        ' The clone is shown only after this item has been saved and closed.
        t.Show()
      Catch
        t.Close()
        Throw
      End Try
    End If
  End sub
  Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
    
    Dim code As String
      Dim solutionGuid As String
      code = Properties("Translation_Code").Value
      solutionGuid = Properties("Translation_BusinessSolution_Guid").Value
      ' Unchanged codes are not looked up. A match with another item's nonzero ID throws
      ' TranslationCodeExists carrying the code, rather than setting cancel.
      If Properties("Translation_Code").HasChanged Then
        ' check if translation code does exists
        Dim value As TranslationCache.TranslationCacheItem = Portal.Translation(code, solutionGuid)
        If value.ID <> 0 AndAlso value.ID <> Me.ID Then
          Dim e As New BW2Global.BW2Exception("TranslationCodeExists")
          e.TranslationItem("Code") = code
          Throw e
        End If
      End If
  End Sub

  Protected Overrides Sub OnLayout()
    MyBase.OnLayout()
    Try
      ' Any failure in looking up or casting the control is swallowed, so layout continues.
      DirectCast(Me.Host("InputTranslationCode"), Controls.InputControl).ChangeEveryKey = True
    Catch
  
    End Try
    
  End Sub
  Private m_imagename As String = ""
  Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
    Try
    If sender.Name = "InputTranslationCode" AndAlso e.Name = "TextChanged" Then
        Dim warning As String = "", icon As String = "" 
        
        Dim code As String = e.StringArgument("Text")
        Dim solutionGuid As String = Properties("Translation_BusinessSolution_Guid").Value
        ' Comparing against the stored original means retyping the saved code shows no warning.
        ' Otherwise a hit on another item sets the warning caption and icon, and a result with no
        ' hit clears both.
        If CStr(Properties("Translation_Code").OriginalValue) <> code then
        ' check if translation code does exists
        Dim value As TranslationCache.TranslationCacheItem = Portal.Translation(code, solutionGuid)
        If value.ID <> 0 AndAlso value.ID <> Me.ID Then
          warning = GetCaptionByKey("CodeMustBeUnique")
          icon="msgbox1"
        End If
        End If
        Host.StatusBar("BW2Warning").CurrentCaption = warning
        ' Stored so the blink timer can restore this icon.
        m_imagename = icon
        DirectCast(Host.StatusBar("BW2Warning"), Tools.InfoMenuItem).PictureID = icon
    End If
    Catch
      End Try
  End Sub

 Public Sub SetHiddenKey(Key As String)
   ' Replaces the generated key; it is written into the code the next time Translation_Hidden
   ' turns on.
   m_HiddenKey = key 
 End sub
  Private Sub m_BlinkTimer_Tick(sender As Object, e As EventArgs) Handles m_BlinkTimer.Tick
    If Host Is Nothing Then
      Exit Sub
    End If
    On Error Resume Next
    
    ' Alternates between the placeholder icon and the stored one on each tick; with no warning,
    ' the stored name is empty. On Error Resume Next skips a missing status item.
    If DirectCast(Host.StatusBar("BW2Warning"), Tools.InfoMenuItem).PictureID = "EmptyIcon" Then
      DirectCast(Host.StatusBar("BW2Warning"), Tools.InfoMenuItem).PictureID = m_imagename
    Else
      DirectCast(Host.StatusBar("BW2Warning"), Tools.InfoMenuItem).PictureID = "EmptyIcon"
    End If
    Me.m_BlinkTimer.Enabled = True
  End Sub
End Class

End Namespace
