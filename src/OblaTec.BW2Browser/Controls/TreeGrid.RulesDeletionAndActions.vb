' Edits a tree grid's conditional format rules, deletes rows and node subtrees, and runs
' business-item actions for grid rows. The rule-list move handlers reorder m_Rules around the rule
' loaded in the editor, and SetFormatRule copies that rule into the edit item's properties.
' Deletion walks subtrees children first and sends each row through DeleteNodeInner to
' InvokeAction. InvokeAction opens the row's item through the container's business item, runs the
' named action and closes the item if no form is left visible. The confirmation functions gate
' deletes with yes/no prompts, collected deletion failures are reported in one message, and
' MarkItem marks rows read or unread.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Enumerations
Imports OblaTec.BW2Global.CacheItemInfo
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Controls.Design
Imports Nortavex

Namespace Controls

  Partial Public Class TreeGrid
    Inherits Forms.Control
    Implements Forms.IScrollable, IFilterable
    Implements Infos.IUpdatableGridInfo


#Region " Members "

#Region " PUBLIC "

#End Region

#Region " PRIVATE "


#End Region

#Region " INTERNAL "

#End Region

#Region " SHARED "

#End Region

#Region " PROTECTED "

#End Region

#End Region


#Region " Procedures "

#Region " PRIVATE "

#End Region

#Region " INTERNAL "


#End Region

#Region " PUBLIC "


#Region " LINK "
#End Region

    ''' <summary>
    ''' Moves the rule currently loaded in the editor (m_FormatRule), not the Item argument, then
    ''' repaints. Does nothing when no rule is loaded.
    ''' </summary>
    Private Sub m_ListRules_OnMovedDown(Item As ListItem) Handles m_ListRules.OnMovedDown
      If m_FormatRule IsNot Nothing Then
        m_Rules.MoveDown(m_FormatRule)
        Refresh()
      End If
    End Sub

    ''' <summary>
    ''' Same as the move-down handler, in the other direction.
    ''' </summary>
    Private Sub m_ListRules_OnMovedUp(Item As ListItem) Handles m_ListRules.OnMovedUp
      If m_FormatRule IsNot Nothing Then
        m_Rules.MoveUp(m_FormatRule)
        Refresh()
      End If
    End Sub

    ''' <summary>
    ''' Copies rule r into the edit item's Rule* properties and enables their inputs, or clears
    ''' every field and disables the inputs when r is Nothing. m_FillFormatRule is True from entry
    ''' until the last step. With FillColumnListItems False, the column and apply-column choice
    ''' lists keep their current items.
    ''' </summary>
    Private Sub SetFormatRule(r As TGRules.TGRule, Edititem As BusinessItem, Optional FillColumnListItems As Boolean = True)
      Dim header As TGHeader
      m_FormatRule = r
      m_FillFormatRule = True
      Dim props As BusinessProperties = Edititem.Properties
      If r Is Nothing Then
        ' Exceptions from this host and the background, frame and apply-column hosts are
        ' swallowed, so the remaining fields are still cleared.
        Try
          Edititem.Host("ButtonRuleBrowseValue1").Enabled = False
        Catch x As Exception

        End Try

        props("RuleColumn").Value = Nothing
        Edititem.Host("InputRuleColumn").Enabled = False

        props("RuleOperator").Value = Nothing
        Edititem.Host("InputRuleOperator").Enabled = False

        props("RuleValue1").Value = Nothing
        Edititem.Host("InputRuleValue1").Enabled = False

        props("RuleValue2").Value = Nothing
        Edititem.Host("InputRuleValue2").Enabled = False

        props("RuleColor").Value = Nothing
        Edititem.Host("InputRuleColor").Enabled = False

        props("RuleBGColor").Value = Nothing
        Try
          Edititem.Host("InputBGColor").Enabled = False
        Catch
        End Try


        props("RuleFrameColor").Value = Nothing
        Try
          Edititem.Host("InputFrameColor").Enabled = False
        Catch
        End Try


        ' When no rule is loaded, the font flags are reset to False. A loaded rule whose flag is
        ' undefined gets Nothing below instead.
        props("RuleBold").Value = False
        Edititem.Host("InputRuleBold").Enabled = False

        props("RuleItalic").Value = False
        Edititem.Host("InputRuleItalic").Enabled = False

        props("RuleUnderline").Value = False
        Edititem.Host("InputRuleUnderline").Enabled = False

        props("RuleStrikethru").Value = False
        Edititem.Host("InputRuleStrikethru").Enabled = False

        props("RuleApplyColumn").Value = Nothing
        Try
          Edititem.Host("InputApplyColumn").Enabled = False
        Catch
        End Try

      Else
        ' Browsing for Value1 is offered only for Equal or NotEqual on a header whose field passes
        ' IsPropertyAbleToBrowse. If any step throws, the button keeps its previous state.
        Try
          If r.Header(True) IsNot Nothing AndAlso (r.Operator = TGRules.RuleOperator.Equal OrElse r.Operator = TGRules.RuleOperator.NotEqual) _
            AndAlso EditControlMethods.IsPropertyAbleToBrowse(DefaultBusinessObjectInfo, m_Portal.ConfigurationInfo.BusinessObjectInfos, r.Header(True).FieldName) Then
            Edititem.Host("ButtonRuleBrowseValue1").Enabled = True
          Else
            Edititem.Host("ButtonRuleBrowseValue1").Enabled = False
          End If
        Catch ex As Exception

        End Try

        props("RuleColumn").Value = r.Header(True)
        If FillColumnListItems Then
          ' The column choices are the used fields, plus the mark-as-read column's description
          ' when that column exists in the header pool.
          Dim Items As ListItems = GetUsedFieldsListItems()

          If m_PoolHeaders.Exists(m_MarkItemAsReadColumnName) Then
            header = m_PoolHeaders.Item(m_MarkItemAsReadColumnName)
            If header IsNot Nothing Then
              Items.Add(GetHeaderDescription(header, Items))
            End If
          End If

          props("RuleColumn").ListItems = Items
        End If

        Edititem.Host("InputRuleColumn").Enabled = True

        props("RuleOperator").Value = r.Operator
        Edititem.Host("InputRuleOperator").Enabled = True

        props("RuleValue1").Value = r.Value1
        Edititem.Host("InputRuleValue1").Enabled = True

        ' Value2 is editable only for the Between and NotBetween ranges. For other operators it is
        ' read-only and can show a caption derived from Value1.
        Select Case r.Operator
          Case TGRules.RuleOperator.Between, TGRules.RuleOperator.NotBetween
            props("RuleValue2").Value = r.Value2
            Edititem.Host("InputRuleValue2").Enabled = True
          Case Else
            ' For an equality value holding a getitemidbyguid(...) call, the text between the call
            ' and the first ")" is resolved to an item ID, and that item's cached caption is shown
            ' in Value2. Any failure, such as a missing ")" or a failed lookup, leaves Value2
            ' Nothing.
            If (r.Operator = TGRules.RuleOperator.Equal OrElse r.Operator = TGRules.RuleOperator.NotEqual) AndAlso r.Value1 IsNot Nothing AndAlso r.Value1.IndexOf("getitemidbyguid", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
              ' Lowercased with the invariant culture because the IndexOf below searches for the
              ' lowercase name, so the extracted text is lowercase too.
              Dim sValue As String = m_FormatRule.Value1.ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim

              Try
              ' The added 16 skips the 15-letter function name and its "(". For example, in
              ' "getitemidbyguid(abc)" the start is 16, ")" is at 19, the length is 3 and the text
              ' is "abc".
              Dim sindex As Integer = sValue.IndexOf("getitemidbyguid") + 16
              Dim eindex As Integer = sValue.IndexOf(")") - sindex

              Dim itemGuid As String = sValue.Substring(sindex, eindex)

                Dim itemid As Long = m_Portal.GetItemIDbyGUID(itemGuid)
                Dim itemcaption As String = m_Portal.Cache.GetItemText(itemid, m_FormatRule.Header(True).m_TranslateFormat)
                props("RuleValue2").Value = itemcaption
              Catch ex As Exception
                props("RuleValue2").Value = Nothing
              End Try
            Else
              props("RuleValue2").Value = Nothing
            End If
            Edititem.Host("InputRuleValue2").Enabled = False
        End Select

        props("RuleColor").Value = r.TextColor
        Edititem.Host("InputRuleColor").Enabled = True

        props("RuleBGColor").Value = r.BackGroundColor

        Try
          Edititem.Host("InputBGColor").Enabled = True
        Catch
        End Try

        props("RuleFrameColor").Value = r.FrameColor
        Try
          Edititem.Host("InputFrameColor").Enabled = True
        Catch
        End Try

        ' Nothing, not False, marks a font style the rule leaves undefined, which is different
        ' from a style that is explicitly off.
        If r.IsBoldDefined Then
          props("RuleBold").Value = r.FontBold
        Else
          props("RuleBold").Value = Nothing
        End If

        Edititem.Host("InputRuleBold").Enabled = True

        If r.IsItalicDefined Then
          props("RuleItalic").Value = r.FontItalic
        Else
          props("RuleItalic").Value = Nothing
        End If

        Edititem.Host("InputRuleItalic").Enabled = True

        If r.IsUnderlineDefined Then
          props("RuleUnderline").Value = r.FontUnderline
        Else
          props("RuleUnderline").Value = Nothing
        End If

        Edititem.Host("InputRuleUnderline").Enabled = True

        If r.IsStrikeoutDefined Then
          props("RuleStrikethru").Value = r.FontStrikeout
        Else
          props("RuleStrikethru").Value = Nothing
        End If

        Edititem.Host("InputRuleStrikethru").Enabled = True

        If FillColumnListItems Then
          ' The apply-column list is the used fields plus an entry with an empty key, captioned
          ' with the GridAllColumns caption in parentheses, then sorted.
          Dim sAllColumns As String = Edititem.GetCaptionByKey("GridAllColumns")
          Dim applyFields As ListItems = GetUsedFieldsListItems()
          applyFields.Add("", "(" & sAllColumns & ")")
          applyFields.Sort()
          props("RuleApplyColumn").ListItems = applyFields

        End If

        ' Set even when the choice lists were not rebuilt.
        props("RuleApplyColumn").Value = r.ApplyColumn
        Try
          Edititem.Host("InputApplyColumn").Enabled = True
        Catch
        End Try
      End If

      props = Nothing
      m_FillFormatRule = False
    End Sub

    ''' <summary>
    ''' Builds one message from m_MultipleDeletionExceptions, which maps a caption key to a failure
    ''' count. Each entry becomes the plural or singular template with [{ErrorCount}] filled in,
    ''' then a line break and the key's caption, and entries are separated by a blank line. For
    ''' example, counts of 3 and 1 give the plural text with 3, its caption, a blank line, then the
    ''' singular text with 1 and its caption. Nothing is shown when the dictionary is Nothing.
    ''' </summary>
    Private Sub ShowMultipleDeletionErrorMessage()
      If m_MultipleDeletionExceptions IsNot Nothing Then
        Try
          Dim mes As String = GetCaptionByKey("BW2ErrorCountText")
          Dim mesSingle As String = GetCaptionByKey("BW2ErrorCountTextSingle")
          Dim Text As String = ""
          Dim ecEn As IEnumerator
          ecEn = m_MultipleDeletionExceptions.Keys.GetEnumerator()
          While ecEn.MoveNext()
            Dim count As Integer = m_MultipleDeletionExceptions(ecEn.Current)
            Dim label As String = GetCaptionByKey(ecEn.Current)
            If Text = "" Then
              If count > 1 Then
                Text = mes
              Else
                Text = mesSingle
              End If
              Text = Replace(Text, "[{ErrorCount}]", count)
              Text &= vbCrLf
              Text &= label
            Else
              Text &= vbCrLf & vbCrLf
              If count > 1 Then
                Text &= mes
              Else
                Text &= mesSingle
              End If
              ' Replace runs over the whole accumulated text, but earlier placeholders are already
              ' filled, so only the newly appended template is affected.
              Text = Replace(Text, "[{ErrorCount}]", count)
              Text &= vbCrLf
              Text &= label
            End If
          End While

          ' The counts are discarded before the message is shown, so a later call cannot report
          ' them again, even if showing the message throws and is only traced.
          m_MultipleDeletionExceptions.Clear()
          m_MultipleDeletionExceptions = Nothing

          Container.BusinessItem.ShowInformation(Of IInteractive)(Text, "DeleteException", True, Nothing)
        Catch ex As Exception
          TraceError(ex)
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Resolves which item the action targets. While a link menu is open, the link value under the
    ''' menu is used. Otherwise the ID, and the BOID when a BOID column is set, come from the node's
    ''' row. The result goes to InvokeAction.
    ''' </summary>
    Private Sub DeleteNodeInner(Node As TGNodes.Node, Name As String)
      Dim aci As New BusinessObjects.ActionCallerInfo
      aci.ActionName = Name
      aci.CallingObject = Me
      Dim itemid As Long = 0
      If IsLinkMenuOpened() Then
        ' The conversion cannot fail on format here, because IsLinkMenuOpened requires a numeric
        ' value.
        itemid = CType(m_LinkValueOnMenu, Long)
      Else
        itemid = CType(m_Table.GetValue(Node.DataLink, m_IDColumn), Long)
        If m_BOIDColumn <> "" Then
          aci.RelatedItemBOID = CType(m_Table.GetValue(Node.DataLink, m_BOIDColumn), Long)
        End If
      End If

      aci.SetRelatedItem(itemid, aci.RelatedItemBOID)

      InvokeAction(Name, itemid, aci)
    End Sub


    ''' <summary>
    ''' Deletes a node and its subtree with every descendant handled before its parent. With
    ''' ShowProgress, the ordered row indexes are gathered first so the total is known. Progress is
    ''' 100/count*(i+1), so 4 nodes report 25, 50, 75 and 100 with text "1/4" through "4/4".
    ''' </summary>
    Private Sub DeleteNode(Node As TGNodes.Node, Name As String, Optional ShowProgress As Boolean = False)
      If ShowProgress Then
        Dim indexes As New ArrayList
        GetDeleteNodeInfo(Node, indexes)
        For i As Integer = 0 To indexes.Count - 1
          DeleteNodeInner(m_RowNodes.Item(CInt(indexes(i))), Name)
          m_App.ProgressBarProvider.ProgressBarPercent = ((100 / indexes.Count) * (i + 1))
          m_App.ProgressBarProvider.ProgressBarText = CStr(i + 1) & "/" & indexes.Count
        Next
      Else
        If Node.ChildCount > 0 Then
          ' Children are visited last to first, recursing before the parent itself is deleted.
          For i As Integer = Node.ChildCount - 1 To 0 Step -1
            Dim cNode As TGNodes.Node = m_RowNodes.Item(Node.Children(i))
            DeleteNode(cNode, Name, False)
          Next
          DeleteNodeInner(Node, Name)
        Else
          DeleteNodeInner(Node, Name)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Appends node indexes in post-order, children in reverse, each before its parent. A parent P
    ''' with children C1 and C2 gives [C2, C1, P], the same order the non-progress path deletes in.
    ''' </summary>
    Private Sub GetDeleteNodeInfo(Node As TGNodes.Node, Info As ArrayList)
      If Node.ChildCount > 0 Then
        For i As Integer = Node.ChildCount - 1 To 0 Step -1
          Dim cNode As TGNodes.Node = m_RowNodes.Item(Node.Children(i))
          GetDeleteNodeInfo(cNode, Info)
        Next
        Info.Add(Node.Index)
      Else
        Info.Add(Node.Index)
      End If
    End Sub

    ''' <summary>
    ''' Runs the named action for the current row inside an interactive context. It is skipped
    ''' without a container business item, in OLAP style, or when the current row index is out of
    ''' range.
    ''' </summary>
    Private Sub SelectedAction(Name As String)
      If Container.BusinessItem Is Nothing OrElse m_Style = StyleTypes.OLAP Then Exit Sub
      If m_Table.CurrentRowIndex < 0 OrElse m_Table.CurrentRowIndex >= m_Table.RowCount Then Exit Sub
      Container.BusinessItem.ExecuteAsInteractive(
            Sub(irInteractive As IInteractive)
              Dim aci As New BusinessObjects.ActionCallerInfo
              aci.ActionName = Name
              aci.CallingObject = Me
              Dim itemid As Long = 0
              If IsLinkMenuOpened() Then
                itemid = CType(m_LinkValueOnMenu, Long)
              Else
                itemid = CType(m_Table.GetValue(m_Table.CurrentRowIndex, m_IDColumn), Long)
                If m_BOIDColumn <> "" Then
                  aci.RelatedItemBOID = CLng(m_Table.GetValue(m_Table.CurrentRowIndex, m_BOIDColumn))
                End If
              End If

              aci.SetRelatedItem(itemid, aci.RelatedItemBOID)

              InvokeAction(Name, itemid, aci)

            End Sub, Me)
    End Sub

    ''' <summary>
    ''' Confirmation for several selected rows. "delete" asks once with DeletionPromptKey, or the
    ''' plural default key when that is empty. "removenode" asks the children prompt instead when
    ''' any selected row's node has children, and that answer alone decides. Every other action key
    ''' is allowed without asking.
    ''' </summary>
    Private Function ConfirmDeleteMultipleRows(actionKey As String, interactive As IInteractive) As Boolean
      Dim strPromptBeforeDeleteKey = DeletionPromptKey
      If strPromptBeforeDeleteKey = "" Then strPromptBeforeDeleteKey = "BW2ItemsDeletePrompt"

      Select Case actionKey
        Case "delete"
          Return interactive.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = strPromptBeforeDeleteKey, .Title = "BW2ItemDeleteTitle"}) = YesNoResult.Yes
        Case "removenode"
          For itemIndex As Integer = 0 To m_Table.RowCount - 1
            ' The node is looked up by the row's ID value converted to a String key.
            If m_Table.Rows.Selected(itemIndex) AndAlso m_RowNodes.Item(CType(m_Table.GetValue(itemIndex, m_IDColumn), String)).ChildCount > 0 Then
              Return interactive.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = "BW2GridHierarchicalDeleteChildrenPrompt", .Title = "BW2ItemDeleteTitle"}) = YesNoResult.Yes
            End If
          Next
          Return interactive.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = strPromptBeforeDeleteKey, .Title = "BW2ItemDeleteTitle"}) = YesNoResult.Yes
        Case Else
          Return True
      End Select
    End Function

    ''' <summary>
    ''' Confirmation for one row. "delete" refuses ID 0 without a message. It checks delete
    ''' permission against the security group of the table's current row, and shows a notice and
    ''' returns False when permission is missing. "removenode" asks the children prompt when
    ''' SelectedNode has children, and other keys return True.
    ''' </summary>
    Private Function ConfirmDeleteSingleRow(actionKey As String, interactive As IInteractive, SelectedID As Long, SelectedBOID As Long, SelectedNode As TGNodes.Node) As Boolean
      Dim strPromptBeforeDeleteKey = DeletionPromptKey
      If strPromptBeforeDeleteKey = "" Then strPromptBeforeDeleteKey = "BW2ItemDeletePrompt"

      Select Case actionKey
        Case "delete"
          If SelectedID = 0 Then Return False
          If m_Portal.User.HasPermission(GetSecurityGroupGUID(m_Table.CurrentRowIndex), ItemPermission.Delete, Nothing, SelectedID, Container.ControlDataProvider) = False Then
            interactive.ShowInformation(New ShowInformationInfo With {.Message = "GridNoDeletePermission", .IsExclamation = True})
            Return False
          End If

          Return interactive.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = strPromptBeforeDeleteKey, .Title = "BW2ItemDeleteTitle"}) = YesNoResult.Yes
        Case "removenode"
          If SelectedNode.ChildCount > 0 Then
            Return interactive.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = "BW2GridHierarchicalDeleteChildrenPrompt", .Title = "BW2ItemDeleteTitle"}) = YesNoResult.Yes
          End If
          Return interactive.Ask(New AskInformationInfo(Of YesNoResult) With {.Message = strPromptBeforeDeleteKey, .Title = "BW2ItemDeleteTitle"}) = YesNoResult.Yes
        Case Else
          Return True
      End Select
    End Function

    ''' <summary>
    ''' True only when both link flags are on, the menu's link value is non-empty and numeric, and
    ''' the cell header has a non-empty Translation. Callers then act on the link value instead of
    ''' the row.
    ''' </summary>
    Private Function IsLinkMenuOpened() As Boolean
      Return m_LinkEnabledOnMenu AndAlso m_LinkEnabled AndAlso Not String.IsNullOrEmpty(m_LinkValueOnMenu) _
        AndAlso IsNumeric(m_LinkValueOnMenu) AndAlso m_CellHeader IsNot Nothing AndAlso Not String.IsNullOrEmpty(m_CellHeader.Translation)
    End Function

    ''' <summary>
    ''' Runs the action inside an interactive context with no BusinessObjectInfo, so the open style
    ''' is Normal unless read-only opening applies.
    ''' </summary>
    Private Sub InvokeAction(Key As String, ID As Long, aci As BusinessObjects.ActionCallerInfo)
      Container.BusinessItem.ExecuteAsInteractive(
            Sub(irInteractive As IInteractive)
              InvokeActionViaBusinessItem(Key, ID, Nothing, aci)
            End Sub, Me)
    End Sub

    ''' <summary>
    ''' The open style comes from the action's own OpenStyle when boi defines the key, and read-only
    ''' opening overrides it. After the action runs, an item without a visible form is saved if it
    ''' needs saving, then closed. An item with a visible form is left open. Data exceptions, thrown
    ''' directly or as the inner exception, are reported through the container and the item is
    ''' closed. Any other exception closes the item and is rethrown.
    ''' </summary>
    Private Sub InvokeActionViaBusinessItem(Key As String, ID As Long, boi As BusinessObjectInfo, aci As ActionCallerInfo)

      Dim irBItem As BusinessItem = Nothing

      Try
        Dim openStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal

        If boi IsNot Nothing AndAlso boi.ActionInfos.KeyExists(Key) Then
          openStyle = boi.ActionInfos.Item(Key).OpenStyle
        End If
        If OpenItemReadOnly() Then
          openStyle = BusinessItem.OpenStyle.OpenReadOnly
        End If
        irBItem = Container.BusinessItem.OpenItem(ID, openStyle, boi)
        If irBItem Is Nothing Then Exit Sub

        InvokeActionInternal(irBItem, Key, ID, aci)

        ' The empty branch means a visible form stays open.
        If irBItem.Visible AndAlso irBItem.Host.GetForm IsNot Nothing AndAlso irBItem.Host.GetForm.Visible Then
        Else
          If irBItem.IsClosed = False Then
            If irBItem.NeedsSave Then irBItem.Save()
            irBItem.Close()
          End If

        End If
      Catch exp As BusinessObjects.BW2DataException
        Container.BusinessItem.HandleDataException(exp, False)
        CloseBItem(irBItem)
      Catch ex As Exception When TypeOf ex.InnerException Is BusinessObjects.BW2DataException
        Container.BusinessItem.HandleDataException(CType(ex.InnerException, BusinessObjects.BW2DataException), False)
        CloseBItem(irBItem)
      Catch ex As Exception
        CloseBItem(irBItem)
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' The caller info is set before the action runs, so it is in place on both the default-action
    ''' path and the keyed path. "defaultaction" matches in any case and skips the key lookup. An
    ''' unknown key throws BW2Exception.
    ''' </summary>
    Private Sub InvokeActionInternal(BItem As BusinessItem, Key As String, ID As Long, aci As ActionCallerInfo)
      BItem.ActionCallerInfo = aci

      Try
        If String.Equals(Key, "defaultaction", System.StringComparison.InvariantCultureIgnoreCase) Then
          BItem.InvokeDefaultAction()
          Exit Sub
        End If

        If BItem.Actions.Exists(Key) = False Then
          Throw New BW2Exception("Failed to invoke action. BusinessItem [" & BItem.BusinessObject.CurrentCaption & "] doesn't have action with key [" & Key & "].")
        End If

        Dim act As BusinessObjects.ObjectActions.ObjectAction = BItem.Actions.Item(Key)

        If act.Type = ActionInfo.ActionType.CreateItem Then
          ' A hierarchical tree here means Hierarchical style with no parent column.
          ' DoActionsOnHierarchy(True) returning False cancels creation. If the GUID lookup fails,
          ' boi stays Nothing and the item is created with a plain invoke.
          If m_Style = StyleTypes.Hierarchical AndAlso m_HierarchicalParentColumn = "" Then 'hierarchical tree
            If Not DoActionsOnHierarchy(True) Then Exit Sub
            Dim boguid As String = CType(act.GetParameter("guid"), String)
            Dim boi As BusinessObjectInfo = Nothing
            Try
              boi = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(boguid)
            Catch
            End Try

            Dim info As AddHierarchicalItemInfo
            ' Only tree-structure business objects are created with a hierarchical new script, and
            ' the returned item is recorded when there is one.
            Dim tnAdminWithRealParentDefined As Boolean = boi IsNot Nothing AndAlso IsTreeStructureNodesHierarchy(boi)
            If tnAdminWithRealParentDefined Then
              Dim ni As BusinessItem = CType(act.Invoke(GetHierarchicalNewScript(info)), BusinessItem)
              If ni IsNot Nothing Then
                AddToHierarchicalCreatedItems(ni, info)
              End If
            Else
              act.Invoke(CType(Nothing, Database.DBScript))

            End If
          Else
            act.Invoke(CType(Nothing, Database.DBScript))

          End If
        ElseIf act.Type = ActionInfo.ActionType.Method AndAlso CType(act.GetParameter("name"), String) = "CopyItem" Then
          ' For CopyItem in a hierarchical tree, the data is reloaded after copying and the first
          ' row whose ID equals the copy's ID is selected.
          If m_Style = StyleTypes.Hierarchical AndAlso m_HierarchicalParentColumn = "" Then 'hierarchical tree            
            If Not DoActionsOnHierarchy(True) Then Exit Sub
            Dim info As AddHierarchicalItemInfo
            Dim ni As BusinessItem = CType(act.Invoke(GetHierarchicalNewScript(info)), BusinessItem)
            RefreshDataInner(False, True)
            For i As Integer = 0 To m_Table.RowCount - 1
              If ni IsNot Nothing AndAlso CType(m_Table.GetValue(i, m_IDColumn), Long) = ni.ID Then
                SelectCurrentRow(i, False, False, False, True)
                Exit For
              End If
            Next
          Else
            act.Invoke(CType(Nothing, Database.DBScript))
          End If


        ElseIf act.Type = ActionInfo.ActionType.PropertyChange Then
          act.Invoke(CType(Nothing, Database.DBScript))
        ElseIf act.Type = ActionInfo.ActionType.PhoneCall Then
          ' The menu item is looked up by the control's Name plus an ObjectActions path, with a
          ' fallback path that adds act.Key. The menu item found is what the action receives.
          Dim mi As MenuItem = MenuItem.Item(Name & ".ObjectActions." & Key)

          If mi Is Nothing Then mi = MenuItem.Item(Name & ".ObjectActions." & act.Key & "." & Key)
          act.Invoke(mi)
        ElseIf act.Type = ActionInfo.ActionType.SendEmail Then
          Dim mi As MenuItem = MenuItem.Item(Name & ".ObjectActions." & Key)
          ' For e-mail, the fallback path goes through the SendEmail:AdditionalEmails segment
          ' instead of act.Key.
          If mi Is Nothing Then mi = MenuItem.Item(Name & ".ObjectActions.SendEmail:AdditionalEmails." & Key)
          act.Invoke(mi)
        ElseIf act.Type = ActionInfo.ActionType.SendSms Then
          Dim mi As MenuItem = MenuItem.Item(Name & ".ObjectActions." & Key)
          If mi Is Nothing Then mi = MenuItem.Item(Name & ".ObjectActions." & act.Key & "." & Key)
          act.Invoke(mi)
        Else
          act.Invoke(CType(Nothing, Database.DBScript))

        End If

      Catch
        ' Rethrows unchanged, so InvokeActionViaBusinessItem's handlers see the original
        ' exception.
        Throw
      End Try

    End Sub

    ''' <summary>
    ''' Finds the row's business object and returns its SecurityGroupGUID. Without a BOID column,
    ''' the object is found by the item's BO GUID. Otherwise it is found by the BOID column value,
    ''' provided the table has that column. Negative item IDs, a missing column and any exception
    ''' all yield "".
    ''' </summary>
    Private Function GetSecurityGroupGUID(ByVal RowIndex As Integer) As String
      Dim SGGUid As String = ""
      Dim boi As BusinessObjectInfo = Nothing

      Try
        If BOIDColumn = "" Then
          Dim itemid As Long = m_Table.GetValue(RowIndex, m_IDColumn)
          If itemid < 0 Then
            Return ""
          Else
            Dim boguid As String = m_Portal.GetItemBOGUID(itemid)
            boi = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(boguid)
          End If
        Else
          If m_Table.Columns.Exists(m_BOIDColumn) Then
            Dim boid As Long = CLng(m_Table.GetValue(RowIndex, m_BOIDColumn))
            boi = m_Portal.ConfigurationInfo.BusinessObjectInfos.Item(boid)
          End If
        End If

        If boi IsNot Nothing Then SGGUid = boi.SecurityGroupGUID

      Catch
        SGGUid = ""
      End Try
      Return SGGUid
    End Function

    ''' <summary>
    ''' Marks the current row or the selection read or unread. Only the batch path (multi-select
    ''' with more than one selected row) sets a refresh here. That refresh rearranges rows, then
    ''' reloads with regrouping when m_ItemReadRegroup is set, or only repaints otherwise.
    ''' </summary>
    Private Sub MarkItem(AsRead As Boolean)
      If m_Table Is Nothing Then Exit Sub
      If m_Table.CurrentRowIndex >= 0 AndAlso m_Table.CurrentRowIndex < m_Table.RowCount Then
        Dim doRefresh As Boolean = False
        If MultiSelect Then
          ' If(m_IDColumn, "") keeps a Nothing column name from reaching Exists.
          Dim sels As Boolean = m_Table.Columns.Exists(If(m_IDColumn, ""))
          Dim vals As New Hashtable
          For rIndex As Integer = 0 To m_Table.RowCount - 1
            ' vals is keyed by row index. Its value is the row's ID when the ID column exists, or
            ' the index itself otherwise.
            If m_Table.Rows.Selected(rIndex) AndAlso Not vals.ContainsKey(rIndex) Then
              If sels Then
                vals.Add(rIndex, m_Table.GetValue(rIndex, m_IDColumn))
              Else
                vals.Add(rIndex, rIndex)
              End If
            End If
          Next
          If vals.Count > 1 Then
            Try
              m_App.Hourglass()
              ' m_ItemReadHandled stays True only for the batch update and is reset in Finally.
              m_ItemReadHandled = True
              If sels Then
                Dim i As Integer = 0
                ' IDs go to UpdateItemRead in one array call. Their order follows Hashtable
                ' enumeration, not row order.
                Dim nVals(vals.Count - 1) As Long
                Dim vEnum As IEnumerator = vals.Keys.GetEnumerator
                While vEnum.MoveNext
                  nVals(i) = vals.Item(vEnum.Current)
                  i += 1
                End While
                UpdateItemRead(nVals, AsRead)
              Else
                ' Without an ID column, each selected row index is updated on its own.
                Dim vEnum As IEnumerator = vals.Keys.GetEnumerator
                While vEnum.MoveNext
                  UpdateItemRead(CInt(vals.Item(vEnum.Current)), AsRead)
                End While
              End If
            Catch e As Exception
              ' Batch failures are only traced. Finally still resets the flag, ends the hourglass
              ' and requests the refresh.
              System.Diagnostics.Trace.WriteLine(e.ToString)
            Finally
              m_ItemReadHandled = False
              doRefresh = True
              m_App.EndHourglass()
            End Try
          Else
            UpdateItemRead(m_Table.CurrentRowIndex, AsRead)
          End If
        Else
          UpdateItemRead(m_Table.CurrentRowIndex, AsRead)
        End If

        If doRefresh Then
          ArrangeRows()
          If m_ItemReadRegroup Then
            RefreshDataInner(True, True)
          Else
            Refresh()
          End If
        End If
      End If
    End Sub

#End Region


#End Region

  End Class
End Namespace
