' Handles the save side of a business item: it refreshes property values from a freshly opened
' copy, builds its toolbar and action menu, decides whether unsaved changes exist, asks the user
' about saving them, reports data errors, and stores or applies its form layout. CheckSave drives
' the main path. It wraps CheckSaveInternal, which uses ChainSave to collect this item and the
' items of nested form hosts that need saving, validates each one with CheckDataComplete, and then
' asks per item whether to save, discard or cancel. NeedsSave combines control modification flags,
' overridable and extender hooks, and a per-type comparison of current and original property
' values. Validation exceptions go to OnDataException, which shows either a balloon on the control
' or an information dialog. Layout travels as bytes through an in-memory binary stream: it is
' saved on a background edit item and restored by SetLayout before the layout-complete hooks run.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Defines
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex

Namespace BusinessObjects
  Partial Public Class BusinessItem
    Implements IDisposable
    Implements IControlDataProvider
    Implements IProgressBarProvider
    Implements Forms.IntelliSensePropertyProvider


    ''' <summary>
    ''' Opens a second instance of the same item by ID and copies the value of each property that
    ''' exists there into this item's matching property. It runs only while the item is open and
    ''' either has a host or Force is True. The temporary instance is closed and disposed in
    ''' Finally, whatever happens.
    ''' </summary>
    Public Sub UpdateProperties(Optional ByVal Force As Boolean = False)
      Dim ioBI As BusinessItem
      Dim DBMonitor As BusinessProperty
      Try
        If Not IsClosed Then
          If Not (Host Is Nothing) OrElse Force Then
            If ioBI Is Nothing Then
              ioBI = OpenItem(ID, OpenStyle.Normal, BusinessObject)
            End If
            Dim MyPRop As BusinessProperties
            MyPRop = ioBI.m_Properties
            Dim PropertyEnumerator As IEnumerator = m_Properties.GetEnumerator()
            While PropertyEnumerator.MoveNext() AndAlso PropertyEnumerator.Current IsNot Nothing
              Dim entry As DictionaryEntry = CType(PropertyEnumerator.Current, DictionaryEntry)
              DBMonitor = entry.Value
              If Not (DBMonitor Is Nothing) Then
                ' An ArgumentException from the lookup or assignment skips only this property, and
                ' the loop continues with the next one.
                Try
                  If MyPRop.Exists(DBMonitor.Name) Then
                    With MyPRop(DBMonitor.Name)
                      ' A reserved item keeps its local value unless the property allows managed
                      ' updates or its info is managed.
                      If DBMonitor.AllowManagedUpdate OrElse .m_Info.IsManaged OrElse Not m_Reserved Then
                        ' m_OnFill marks the assignment as a fill rather than an edit while the
                        ' change is raised, and the Finally clears it even if a handler throws.
                        DBMonitor.m_OnFill = True
                        Try
                          If Not DBMonitor.IsValueEqual(.Value) Then
                            DBMonitor.m_Value = .Value
                            DBMonitor.m_OriginalValue = DBMonitor.m_Value
                            DBMonitor.m_OldValue = DBMonitor.m_Value
                            ' Copying the value into m_OriginalValue and m_OldValue and clearing
                            ' m_Changed makes NeedsSave treat this refreshed property as
                            ' unchanged.
                            DBMonitor.m_Changed = False
                            DBMonitor.RaiseValueChange()
                          End If
                        Finally
                          DBMonitor.m_OnFill = False
                        End Try
                      End If
                    End With
                  End If
                Catch excArg As ArgumentException
                End Try
              End If
            End While
            ' Read-only state is re-evaluated only after all values have been refreshed.
            CheckReadOnly()
          End If
        End If
      Finally
        If Not (ioBI Is Nothing) Then
          ioBI.Close()
          ioBI.Dispose()
        End If
      End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the host toolbar from empty between SuspendUpdate and ResumeUpdate, so it redraws
    ''' once; nothing happens without a host. Save buttons and actions are added only when
    ''' m_MyOnShow is set. The FillToolBar event, the overridable hook and the extenders run on
    ''' every call, before separators are tidied.
    ''' </summary>
    Public Sub UpdateToolBar()
      Dim mi As MenuItem
      If Not (Host Is Nothing) Then
        Host.ToolBar.SuspendUpdate()
        Try
          Host.ToolBar.Clear(True)

          If m_MyOnShow Then

            'save

            If m_BusinessObjectInfo.Tables IsNot Nothing AndAlso m_BusinessObjectInfo.Tables.Length > 0 Then
              ' An extended form host gets a captioned Save and Close button plus an uncaptioned
              ' Save; other hosts get a captioned Save. Either way, the buttons are disabled while
              ' the item is read only.
              If TypeOf Host Is ExtendedFormHost Then
                Host.ToolBar.Add("SaveAndClose", "SaveAndClose", "GenSaveClose", "TTTSaveAndClose",
                                True, 0)

                Host.ToolBar.Item("SaveAndClose").Enabled = Not [ReadOnly]

                Host.ToolBar.Add(Menus.Item("Save"), False, 0)
                Menus.Item("Save").Enabled = Not [ReadOnly]
              Else
                Host.ToolBar.Add(Menus.Item("Save"), True, 0)
                Menus.Item("Save").Enabled = Not [ReadOnly]
              End If
            End If

            'actions

            Host.ToolBar.AddSeparator()
            AddActionsToTB()
            OnAddActionsToToolBar()

            ' also add the actions as submenu in the “Item” Menubutton
            Try
              ' Removing the existing actions button first stops repeated calls from adding a
              ' second one to the Item menu.
              If Menus.Item("Item").KeyExists("ActionsMenuButton") Then
                Menus.Item("Item").Item("ActionsMenuButton").Remove()
              End If

              If Menus.Item("Actions").HasChildren Then
                ' The actions menu button gets its own toolbar cell, and only when the Actions
                ' menu has children. Any failure in this block is swallowed so the rest of the
                ' toolbar still builds.
                m_ActionMenuButtonCellIndex = Host.ToolBar.AddCell(True)
                mi = Menus.Item("Item").AddMenuButton("ActionsMenuButton", "Actions", "")
                AddHandler mi.OnClick, AddressOf ActionsMenuButtonMenuItemClicked
                Host.ToolBar.Add(mi, True, m_ActionMenuButtonCellIndex)
              End If
            Catch
            End Try
          End If
          RaiseEvent FillToolBar(Me)
          OnFillToolBar()
          InvokeItemExtenderMethod("OnFillToolBar")
          ' Cleanup runs after every contributor has added its items, so separators left stranded
          ' by skipped entries are removed.
          Host.ToolBar.CleanUpSeparators()
          Host.StatusBar.CleanUpSeparators()
        Finally
          Host.ToolBar.ResumeUpdate()
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Hook for derived classes, called right after the built-in actions are placed and before the
    ''' FillToolBar event.
    ''' </summary>
    Protected Overridable Sub OnAddActionsToToolBar()
    End Sub

    ''' <summary>
    ''' When m_WrongClass is set, a button naming the missing browser class is added with both left
    ''' and right clicks masked. The toolbar is then forced visible and the host re-arranged so the
    ''' message is seen.
    ''' </summary>
    Protected Overridable Sub OnFillToolBar()
      If m_WrongClass Then
        Host.ToolBar.Visible = True
        Host.ToolBar.Add("UnknownClass", "UnknownClass", "msgbox1", "The class " + Me.BusinessObject.BrowserClass + " could not be found.",
                         True, 0)
        Host.ToolBar.Item("UnknownClass").DisableButtonMask = MouseButtons.Left Or MouseButtons.Right
        Host.ToolBar.Refresh()
        Host.ArrangeHost()
      End If
    End Sub

    ''' <summary>
    ''' Loads the actions first, then walks the whole Actions menu tree.
    ''' </summary>
    Private Sub AddActionsToTB()
      AddActions()
      AddActionsToTB(Menus.Item("Actions"))
    End Sub

    'adds the actions to the toolbar recursively
    Private Sub AddActionsToTB(mi As MenuItem)
      'Check if we should add this item to the toolbar
      Dim MenuItems() As MenuItem

      ' Depth-first: each child is considered and then its own children, so nested actions keep
      ' menu order. An entry is added only if it is a known action set to show in the toolbar, is
      ' not already on the toolbar, and has no children. A separator key adds a separator. An
      ' error on one entry is ignored, and the recursion still descends into it.
      MenuItems = mi.GetChildren
      For i As Integer = 0 To MenuItems.GetUpperBound(0)
        Try
          If Not (MenuItems(i) Is Nothing) AndAlso m_Actions.Exists(MenuItems(i).Key) Then
            Dim Action As ActionInfo
            Action = m_Actions.Item(MenuItems(i).Key).m_Info
            If Action.ShowInToolbar <> ActionInfo.ActionShowInToolbar.No Then
              If Not Host.ToolBar.Exists(MenuItems(i).Key) Then
                Dim AddCaption As Boolean
                ' YesWithCaption shows text beside the icon; any other value that is not No shows
                ' the icon alone.
                AddCaption = (Action.ShowInToolbar = ActionInfo.ActionShowInToolbar.YesWithCaption)
                If Not MenuItems(i).HasChildren Then
                  Host.ToolBar.Add(MenuItems(i), AddCaption, 0)
                End If
              End If
            End If
            Action = Nothing
          ElseIf Not (MenuItems(i) Is Nothing) AndAlso m_Actions.ExistsSeparator(MenuItems(i).Key) Then
            Host.ToolBar.AddSeparator()
          End If
        Catch
        End Try
        AddActionsToTB(MenuItems(i))
      Next
    End Sub

    ''' <summary>
    ''' Applies the same filter as AddActionsToTB but returns the matching items instead of adding
    ''' them. It looks only at direct children of the Actions menu and does not recurse. A separator
    ''' appears as Nothing in the list, so callers must handle null entries. Items already on the
    ''' host toolbar are left out, so a host must exist.
    ''' </summary>
    Public Function GetTBActionMenuItems() As List(Of MenuItem)
      Dim RecursiveMI As MenuItem()
      Dim mia As New List(Of MenuItem)

      AddActions()

      RecursiveMI = Menus.Item("Actions").GetChildren
      For i As Integer = 0 To RecursiveMI.GetUpperBound(0)
        Try
          If Not (RecursiveMI(i) Is Nothing) AndAlso m_Actions.Exists(RecursiveMI(i).Key) Then
            Dim Action As ActionInfo
            Action = m_Actions.Item(RecursiveMI(i).Key).m_Info
            If Action.ShowInToolbar <> ActionInfo.ActionShowInToolbar.No Then
              If Not Host.ToolBar.Exists(RecursiveMI(i).Key) Then
                Dim AddCaption As Boolean
                AddCaption = (Action.ShowInToolbar = ActionInfo.ActionShowInToolbar.YesWithCaption)

                If Not RecursiveMI(i).HasChildren Then
                  mia.Add(RecursiveMI(i))
                End If
              End If
            End If
            Action = Nothing
          ElseIf Not (RecursiveMI(i) Is Nothing) AndAlso m_Actions.ExistsSeparator(RecursiveMI(i).Key) Then
            mia.Add(Nothing)
          End If
        Catch
        End Try
      Next

      Return mia
    End Function

    'If something to save exists then add it to the HashTable if possible
    Private Sub ChainSave(ByVal HT As Hashtable)
      ' The item is both key and value, and Hashtable.Add throws ArgumentException on a duplicate
      ' key. The NeedsSave call can also throw a cancellation exception, which propagates out of
      ' ChainSave.
      If Me.NeedsSave AndAlso
         Not m_NotToSave AndAlso Not m_Locked Then 'If locked we never speek about it
        HT.Add(Me, Me)
      End If
      'go deeper
      If Not m_Host Is Nothing Then
        ' Recurses into the business item of every FormHost among the host's named controls, so
        ' nested sub-forms are collected as well.
        For Each kvp As KeyValuePair(Of String, Object) In m_Host.ControlNames
          If TypeOf kvp.Value Is FormHost AndAlso Not (CType(kvp.Value, FormHost).BusinessItem Is Nothing) Then
            CType(kvp.Value, FormHost).BusinessItem.ChainSave(HT)
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Stops at the first stage that cancels. The order is the overridable hook, then the item
    ''' extenders, then the global event.
    ''' </summary>
    Private Sub CallOnBeforeSave(ByRef Cancel As Boolean)
      OnBeforeSave(Cancel)
      If Not Cancel Then
        Dim args() As Object = {Cancel}

        InvokeItemExtenderMethodInternal("OnBeforeSave", args)
        ' Cancel is boxed into the array, so the extender's answer can only be read back from the
        ' array element.
        Cancel = args(0)

        If Not Cancel Then
          RaiseBW2GlobalEvent("OnBeforeSave", "Cancel", Cancel)
        End If
      End If
    End Sub

    Protected Overridable Sub OnBeforeSave(ByRef Cancel As Boolean)
    End Sub

    ''' <summary>
    ''' Lets the close-button handling ask whether saving should be checked; a derived class can
    ''' answer False through the hook.
    ''' </summary>
    Friend Function CloseButtonClickedMustSave() As Boolean
      Return OnCheckSaveOnCloseButtonClicked()
    End Function

    Protected Overridable Function OnCheckSaveOnCloseButtonClicked() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Hook for derived classes: setting DontSave makes NeedsSave return False without comparing
    ''' properties, and setting Cancel aborts the check with an exception.
    ''' </summary>
    Protected Overridable Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)

    End Sub

    ''' <summary>
    ''' Extenders run only if the hook did not cancel, and both flags are copied back from the
    ''' array.
    ''' </summary>
    Private Sub CallOnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
      OnCheckForSave(DontSave, Cancel)
      If Not Cancel Then
        Dim args() As Object = {DontSave, Cancel}
        InvokeItemExtenderMethod("OnCheckForSave", args)
        DontSave = args(0)
        Cancel = args(1)
      End If
    End Sub

    ''' <summary>
    ''' Deleted or closed items, and items whose host is in edit mode, never need saving. Any
    ''' modified host control means yes, with no further checks. Otherwise BeforeCheckSave handlers
    ''' and the check hooks can veto the save, and a cancel is thrown as BW2CancelledException. If
    ''' no property differs, the function reaches its end and returns the default False.
    ''' </summary>
    Public Function NeedsSave() As Boolean
      If m_Deleted Then Return False
      If IsClosed Then Return False

      If Not (Host Is Nothing) Then
        If Host.Editmode Then
          Return False
        End If

        If HasModifiedControls() Then
          Return True
        End If
      End If

      Dim dontSave As Boolean
      Dim cancel As Boolean

      RaiseEvent BeforeCheckSave(Me, dontSave)
      If dontSave Then Return False

      cancel = False
      CallOnCheckForSave(dontSave, cancel)

      If cancel Then
        Throw New BW2CancelledException("CancelOperation", Nothing)
      End If

      If dontSave Then Return False

      For Each entry As DictionaryEntry In m_Properties
        Dim DBMonitor As BusinessProperty
        DBMonitor = entry.Value
        ' Only changed, savable properties whose names do not start with Item_ are compared.
        If DBMonitor.m_Changed AndAlso Not DBMonitor.MustNotSave AndAlso
           Not DBMonitor.Name.StartsWith("Item_") Then
          ' Xor is True when exactly one side is Nothing, for example a value set where the
          ' original was Nothing. When both are Nothing or both are set, the typed comparison
          ' below decides.
          If Not DBMonitor.m_Value Is Nothing Xor Not DBMonitor.m_OriginalValue Is Nothing Then
            Return True
          Else
            ' The comparison converts by declared data type, so equivalent forms count as equal.
            ' For example, a tInteger original of "1" and a current value of 1 both become 1 under
            ' CLng. Data types not listed here are never reported as different.
            Select Case DBMonitor.DataType
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                If CBool(DBMonitor.m_Value) <> CBool(DBMonitor.m_OriginalValue) Then
                  Return True
                End If
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                If CDate(DBMonitor.m_Value) <> CDate(DBMonitor.m_OriginalValue) Then
                  Return True
                End If
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                If CDec(DBMonitor.m_Value) <> CDec(DBMonitor.m_OriginalValue) Then
                  Return True
                End If
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                If CLng(DBMonitor.m_Value) <> CLng(DBMonitor.m_OriginalValue) Then
                  Return True
                End If
              Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                If CStr(DBMonitor.m_Value) <> CStr(DBMonitor.m_OriginalValue) Then
                  Return True
                End If
            End Select
          End If
        End If
      Next
    End Function

    ''' <summary>
    ''' When Silent is False, data errors are shown to the user and the result is False; when Silent
    ''' is True, they propagate to the caller.
    ''' </summary>
    Public Function CheckSave() As Boolean
      Try

        Return CheckSaveInternal()

      Catch ex As BW2DataException When Not Silent

        OnDataException(ex)
        Return False

      End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any control returned by the host reports Modified.
    ''' </summary>
    Private Function HasModifiedControls() As Boolean
      Dim ca() As Control
      Dim c As Control

      If Host Is Nothing Then Return False

      ca = Host.GetControls()
      For Each c In ca
        If c.Modified Then
          Return True
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' Counts a property only if it is savable and its HasChanged is True.
    ''' </summary>
    Private Function HasModifiedProperties() As Boolean
      For Each entry As DictionaryEntry In Properties
        If Not CType(entry.Value, BusinessProperty).MustNotSave Then
          If CType(entry.Value, BusinessProperty).HasChanged Then
            Return True
          End If
        End If
      Next
      Return False
    End Function

    Public Property ForceSave As Boolean

    Public Sub HandleDataException(ByVal ex As BW2DataException,
                                   Optional ByVal Silent As Boolean = False)
      OnDataException(ex, Silent)
    End Sub

    ''' <summary>
    ''' With Silent set, nothing is shown. Otherwise the exception type selects the resource keys.
    ''' DataMissing uses the RequiresValue title. InvalidData uses the invalid-value title, with the
    ''' item's indexed value for the property as the message key.
    ''' </summary>
    Protected Overridable Sub OnDataException(ByVal ex As BW2DataException,
                                              Optional ByVal Silent As Boolean = False)
      Dim prop As BusinessProperty = ex.Property
      Dim Ctrl As Control = ex.Control

      Dim errval As String = ex.Type

      If Not Silent Then

        Dim Message, Title As String
        Dim ReplaceName As String
        ReplaceName = ""
        Title = ""

        If errval = "DataMissing" Then
          Title = "RequiresValue"
          ReplaceName = "DataMissing"
        ElseIf errval = "InvalidData" Then
          Title = "BW2PropertyInvalidValueTitle"
          ReplaceName = Me(prop)
        End If

        Dim ReplaceTable As Hashtable
        ReplaceTable = New Hashtable

        If Not (Ctrl Is Nothing) AndAlso TypeOf Ctrl Is ICaptionControl Then
          Dim icc As ICaptionControl
          icc = CType(Ctrl, ICaptionControl)
          ' A zero caption width or an empty caption selects the key with a NoCaption suffix, for
          ' example DataMissingNoCaption. Otherwise the caption is passed on as the Caption
          ' replacement.
          If icc.CaptionWidth = 0 OrElse icc.CurrentCaption = "" Then
            Message = GetCaptionByKey(ReplaceName & "NoCaption")
          Else
            Message = GetCaptionByKey(ReplaceName)
            ReplaceTable("Caption") = icc.CurrentCaption
          End If
          ' Brings the control's page into view and expands its container. A security exception
          ' here discards the control, so the message falls back to the dialog.
          If TypeOf Ctrl.Container Is Container Then
            Try
              CType(Ctrl.Container, Container).SetActivePage(Ctrl.PageIndex)
              CType(Ctrl.Container, Container).Expanded = True
            Catch ex4 As BW2SecurityException
              Ctrl = Nothing
            End Try
          End If
          If Not (Ctrl Is Nothing) Then
            Host.WarningLevel = 1
            Host.RefreshChildren()
            Ctrl.SetFocus()
          End If
          icc = Nothing
        End If

        ' Message is still Nothing for controls without captions, so the exception text is used
        ' instead.
        If String.IsNullOrEmpty(Message) Then Message = ex.Message.ToString()

        ReplaceTable("PropertyName") = GetCaptionByKey(ex.PropertyName)

        ' A remaining control gets a balloon and focus; otherwise an interactive service from the
        ' container factory shows an exclamation dialog with the same replacements.
        If Not Ctrl Is Nothing Then
          Ctrl.BalloonBox(Message, GetCaptionByKey(Title), "msgbox1", ReplaceTable, Nothing)
          Ctrl.SetFocus()
        Else
          Dim IIn As IInteractive = ContainerFactory.GetItem(Of IInteractive)(Nothing)
          IIn.Init(Me)
          Dim sii As New ShowInformationInfo
          sii.Message = Message
          sii.Title = GetCaptionByKey(Title)
          sii.IsExclamation = True
          sii.ReplaceTable = ReplaceTable
          IIn.ShowInformation(sii)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Read-only items pass at once, and outside interactive mode the check is refused with a
    ''' security exception. Returns False when the user cancels or any save fails, and True
    ''' otherwise.
    ''' </summary>
    Private Function CheckSaveInternal() As Boolean
      If [ReadOnly] Then Return True

      If Not Application.Interactive Then Throw New BW2SecurityException("ChainSave not allowed in batch mode")

      Dim de As DictionaryEntry
      Dim HT As New Hashtable
      Dim idx As Integer
      Dim LastDataException As BW2DataException

      ChainSave(HT)
      If HT.Count > 0 Then
        Dim f As IInteractive
        f = ContainerFactory.GetItem(Of IInteractive)(Nothing)
        f.Init(Me)
        Dim Old As Boolean
        ' Hashtable enumeration order is unspecified, so the collected items are prompted in no
        ' fixed order.
        For Each de In HT
          Dim DataIncomplete As Boolean = False
          Try
            ' A validation error is stored and passed to OnDataException with Silent set, so
            ' nothing is shown yet; the item is only flagged as incomplete.
            CType(de.Value, BusinessItem).CheckDataComplete()
          Catch ex As BW2DataException When Application.Interactive
            LastDataException = ex
            OnDataException(ex, True)
            DataIncomplete = True
          End Try
          ' Once the user answers Yes for many items, Old is set and every later item is saved
          ' without a prompt.
          If Old Then
            If Not CType(de.Value, BusinessItem).Save Then
              Return False
            End If
          Else
            Dim s As String = ""
            If Not (CType(de.Value, BusinessItem).Host Is Nothing) AndAlso
               TypeOf CType(de.Value, BusinessItem).Host Is ExtendedFormHost Then
              s = CType(CType(de.Value, BusinessItem).Host, ExtendedFormHost).FormCaption
            End If
            ' The title is the extended host's form caption, or the ItemSave caption when that is
            ' empty or there is no extended host.
            If s = "" Then s = GetCaptionByKey("ItemSave")
            If DataIncomplete Then
              Dim res As OkCancelResult
              res = f.Ask(New AskInformationInfo(Of OkCancelResult) With {.Message = "IncompleteItemChanged",
                                                                          .Title = s,
                                                                          .ButtonCaptions = {"CloseAnyway", "ContinueEdit"}})
              ' For an incomplete item, Ok means close anyway and marks the item not-to-save.
              ' Cancel shows the stored error again when it has a control, and ends the check with
              ' False.
              If res = OkCancelResult.Ok Then
                CType(de.Value, BusinessItem).m_NotToSave = True
              ElseIf res = OkCancelResult.Cancel Then
                If Not LastDataException.Control Is Nothing Then
                  OnDataException(LastDataException)
                End If
                Return False
              End If
            Else
              Dim r As YesNoCancelResult
              Dim IsForMany As Boolean = False
              ' idx counts the items already handled. With three items, the first two get the
              ' ask-for-many prompt, and the last gets a plain question because idx 2 equals Count
              ' minus 1.
              If idx < (HT.Count - 1) Then
                Dim res2 = f.AskForMany(New AskForManyInformationInfo(Of YesNoCancelResult) With {.Message = "ItemChangedSave",
                                                                                                  .Title = s})
                r = res2.Result
                IsForMany = res2.IsForMany
              Else
                r = f.Ask(New AskInformationInfo(Of YesNoCancelResult) With {.Message = "ItemChangedSave",
                                                                             .Title = s})
              End If
              Select Case r
                Case YesNoCancelResult.Yes
                  If Not CType(de.Value, BusinessItem).Save Then Return False
                  Old = IsForMany
                Case YesNoCancelResult.No
                  ' No applied to many ends the check with True and leaves the remaining items as
                  ' they are. A single No marks only this item not-to-save, which also keeps later
                  ' ChainSave calls from collecting it.
                  If IsForMany Then
                    Return True
                  Else
                    CType(de.Value, BusinessItem).m_NotToSave = True
                  End If
                Case YesNoCancelResult.Cancel
                  Return False
              End Select
            End If
          End If
          idx = idx + 1
        Next
      End If
      Return True
    End Function

    ''' <summary>
    ''' Skipped while the host is in edit mode. The first entry of the invalid-property list raises
    ''' an invalid-data exception carrying the item's value for it. Otherwise the first savable
    ''' property with missing data raises a data-missing exception with its control, so at most one
    ''' error is reported per call.
    ''' </summary>
    Public Sub CheckDataComplete()
      If Host Is Nothing OrElse Not Host.Editmode Then
        If m_InvalidProperyList.Count > 0 Then
          Dim Prop As BusinessProperty
          Prop = CType(m_InvalidProperyList.Item(0), BusinessProperty)

          Throw New BW2InvalidDataException(Prop, Prop.FindControl, New BW2Exception(Me(Prop)), "")
        End If
        Dim de As DictionaryEntry
        For Each de In m_Properties
          Dim Prop As BusinessProperty
          Prop = CType(de.Value, BusinessProperty)
          If Not Prop.MustNotSave AndAlso Prop.IsDataMissing Then
            Dim Ctrl As Control
            Ctrl = Prop.FindControl
            Throw New BW2DataMissingException(Prop, Ctrl, Nothing)
          End If
        Next
      End If
    End Sub

    Friend Sub RaiseOnDataException(ByVal ex As BW2DataException)
      OnDataException(ex)
    End Sub

    ''' <summary>
    ''' Browse layout items use their own save path; all other items store the host layout stream.
    ''' </summary>
    Friend Sub SaveLayout()
      If TypeOf Me Is BrowseLayoutItem Then
        CType(Me, BrowseLayoutItem).SaveLayoutStreamBrowseLayout()
      Else
        SaveLayoutStream()
      End If
    End Sub

    ''' <summary>
    ''' Saves the host patterns, then writes the host layout through a binary writer into a memory
    ''' stream and returns the bytes.
    ''' </summary>
    Friend Function GetLayoutStream() As Byte()
      Dim b() As Byte
      m_Host.SavePatterns()

      Dim ms As New IO.MemoryStream
      Dim br As New IO.BinaryWriter(ms)
      m_Host.GetLayout(br)
      b = ms.ToArray()
      br.Close()
      ms.Close()
      Return b
    End Function

    ''' <summary>
    ''' Captures the layout the same way as GetLayoutStream, stores the bytes in the background edit
    ''' item's Layout property, and also writes the layout XML when that property exists. It then
    ''' saves the edit item; m_LayoutSaved is set only if the save returns without throwing.
    ''' </summary>
    Friend Sub SaveLayoutStream()
      Dim b() As Byte
      m_Host.SavePatterns()

      Dim ms As New IO.MemoryStream
      Dim br As New IO.BinaryWriter(ms)
      m_Host.GetLayout(br)
      b = ms.ToArray()
      br.Close()
      ms.Close()

      m_BackGroundEditItem.Properties("Layout").Value = b
      If m_BackGroundEditItem.Properties.Exists("BusinessObjectInfo_LayoutXML") Then
        m_BackGroundEditItem.Properties("BusinessObjectInfo_LayoutXML").Value = m_Host.GetLayoutXML
      End If

      m_BackGroundEditItem.Save()
      m_LayoutSaved = True
    End Sub

    ''' <summary>
    ''' Extenders receive OnBeforeLayout before the overridable hook, whose default raises the
    ''' global event.
    ''' </summary>
    Friend Sub AfterSetLayout()
      If TypeOf Me Is BrowseLayoutItem Then
        CType(Me, BrowseLayoutItem).AfterSetLayoutStream()
      End If
      InvokeItemExtenderMethod("OnBeforeLayout")
      OnBeforeLayout()
    End Sub

    Protected Overridable Sub OnBeforeLayout()
      RaiseBW2GlobalEvent("OnBeforeLayout")
    End Sub

    Protected Overridable Sub OnLayoutComplete()
      RaiseBW2GlobalEvent("OnLayoutComplete")
    End Sub

    ''' <summary>
    ''' Applies the stored layout and then runs the layout-complete hooks. When table logging is on,
    ''' the elapsed milliseconds are traced, and any failure while logging is ignored.
    ''' </summary>
    Friend Sub SetLayout()
      Dim dt As Date

      Dim Text As String = Nothing
      If Portal.LogGetTables Then
        dt = Date.Now
        Text = " SetLayout on " + CStr(ID) + " (" + BusinessObject.CurrentCaption + ")"
      End If


      If TypeOf Me Is BrowseLayoutItem Then
        CType(Me, BrowseLayoutItem).SetLayoutStreamBrowseLayout()
      Else
        SetLayoutStream()
      End If

      CallOnLayoutComplete()

      Try
        If Portal.LogGetTables AndAlso Not Portal Is Nothing Then
          Dim dt2 As Date
          dt2 = Date.Now
          Portal.Trace.LogTiming(Format(dt2, "HH:mm:ss.ffff") + Text, CType(dt2.Subtract(dt).TotalMilliseconds, Integer))
        End If
      Catch
      End Try
    End Sub


    ''' <summary>
    ''' If the solution is still Nothing after the GUID lookup, whose errors are swallowed, an
    ''' exception is thrown.
    ''' </summary>
    Private Sub SetBOInfo(ByVal Info As BusinessObjectInfo)
      m_BusinessObjectInfo = Info
      Try
        m_BusinessSolutionInfo = Portal.ConfigurationInfo.BusinessSolutionInfos.Item(m_BusinessObjectInfo.BusinessSolutionGUID)
      Catch
      End Try

      If m_BusinessSolutionInfo Is Nothing Then
        Throw New Exception("unknown solution !")
      End If
    End Sub

    ''' <summary>
    ''' Login items never get a layout. The object info is reloaded from configuration first, and an
    ''' empty byte array leaves the host layout as it is. A failure in Host.SetLayout is traced and
    ''' rethrown as a generic exception, after both streams have been closed.
    ''' </summary>
    Private Sub SetLayoutStream()
      Dim dt As Date

      Dim Text As String = Nothing

      If TypeOf Me Is LoginItem Then Exit Sub

      If Portal.LogGetTables Then
        dt = Date.Now
        Text = " SetLayoutStream on " + CStr(ID) + " (" + Me.BusinessObject.CurrentCaption + ")"
      End If

      SetBOInfo(Portal.ConfigurationInfo.BusinessObjectInfos.Item(m_BusinessObjectInfo.ID))
      Dim ba() As Byte = m_BusinessObjectInfo.LoadLayout
      If ba.Length > 0 Then
        Dim ms As New IO.MemoryStream(ba)
        Dim br As New IO.BinaryReader(ms)
        Try
          Host.SetLayout(br)
        Catch exp As Exception
          br.Close()
          ms.Close()
          m_Portal.m_Trace.BW2Trace(exp, Me)
          Throw New Exception("unable to set layout !")
        End Try
        br.Close()
        ms.Close()
      End If

      Try
        If Portal.LogGetTables Then
          Dim dt2 As Date
          dt2 = Date.Now
          Portal.Trace.LogTiming(Format(dt2, "HH:mm:ss.ffff") + Text, CType(dt2.Subtract(dt).TotalMilliseconds, Integer))
        End If
      Catch
      End Try

    End Sub

    ''' <summary>
    ''' Climbs the container chain from the item's host until it finds an ExtendedFormHost. A host
    ''' that is its own container's host ends the walk, and Nothing is returned when no extended
    ''' host is on the chain.
    ''' </summary>
    Friend Shared Function GetItemHost(ByVal Item As BusinessItem) As ExtendedFormHost
      Dim reth As ExtendedFormHost
      Dim h As Forms.FormHost
      h = Item.Host

      While Not (h Is Nothing) AndAlso TypeOf h Is ExtendedFormHost = False
        If h.Equals(h.Container.Host) Then
          h = Nothing
        Else
          h = h.Container.Host
        End If
      End While

      If TypeOf h Is ExtendedFormHost Then
        reth = CType(h, ExtendedFormHost)
      Else
        reth = Nothing
      End If
      Return reth
    End Function

    ''' <summary>
    ''' Reads and writes m_Replacement with no further logic.
    ''' </summary>
    Public Property TagReplacer() As Tools.TagReplacer
      Set(ByVal Value As Tools.TagReplacer)
        m_Replacement = Value
      End Set
      Get
        Return m_Replacement
      End Get
    End Property

  End Class
End Namespace
