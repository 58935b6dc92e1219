' Shows a business item's mutation history in two tree grids: a list of mutations and the
' per-property details of each one. When the details grid refreshes, OnControlEvent adds display
' columns and fills them with captions, cached item texts, client-time dates or the parent item's
' live values. Memo values are loaded from tbw2Mutations in one batch. Opening the details context
' menu stores an old and a current value in two fields, which the Compare menu then passes to a
' comparator. After the mutation grid refreshes, its rows are numbered as versions and the
' mutation named by a runtime property is selected again.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos.PropertyInfo
Imports OblaTec.BW2Browser.BusinessObjects
Namespace SystemSolution
    Public Class MutationHistory
        Inherits BusinessObjects.BusinessItem

        Private WithEvents m_TGMutationDetails As TreeGrid
        ''' <summary>
        ''' Assigned in OnLayout. Its DataRefreshed event drives version numbering, so those events
        ''' are only handled after layout has run.
        ''' </summary>
        Private WithEvents m_TGMutations As TreeGrid
        ''' <summary>
        ''' Filled each time the details context menu opens and kept until the next opening. Compare
        ''' acts only when both this field and m_oldVal are set.
        ''' </summary>
        Dim m_currentVal As String = Nothing
        Dim m_oldVal As String = Nothing

        Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            If Key = "OpenMutationMenu" And m_oldVal IsNot Nothing And m_currentVal IsNot Nothing Then
                ' The comparator needs both texts before CalculateDifference runs, and the
                ' difference must be computed before Show.
                Dim compare As BW2HtmlComparator = CType(CreateItem("ba360823-f2af-4590-97bc-d945fb9e69d8", False), BW2HtmlComparator)
                compare.TextOldVersion = m_oldVal
                compare.TextNewVersion = m_currentVal
                compare.CalculateDifference()
                compare.Show()
            End If
        End Sub
        Protected Overrides Sub OnCreate()
            ' Runtime_SelectedMutation_ID is read by SetSelectedMutationVersion, and 0 there means
            ' nothing is reselected.
            Properties.Add("Runtime_Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_SelectedMutation_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, Infos.PropertyInfo.ContentType.ctNormal, 0)

            Menus.Add("OpenMutationMenu", "Compare", "Copy", "")
        End Sub

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TreeGridMutationsDetails" AndAlso e.Name = "OnShowContextMenu" Then
                ' The context menu is rebuilt on every opening, so it holds only the Compare
                ' entry.
                CType(sender, TreeGrid).RowContextMenu = New Tools.MenuBar()
                CType(sender, TreeGrid).RowContextMenu.Add(Menus("OpenMutationMenu"))
                Dim tDetails = CType(sender, TreeGrid).InnerTable
                ' The item and mutation IDs come from the current row of the mutation grid, so the
                ' selected detail row is assumed to belong to that mutation.
                Dim tMutations = CType(sender.Container.Host.Control("TreeGridMutations"), TreeGrid).InnerTable
                Dim item_id = CLng(tMutations.GetValue(tMutations.CurrentRowIndex, "Mutation_Item_ID"))
                Dim mutation_id As Long = CLng(tMutations.GetValue(tMutations.CurrentRowIndex, "Mutation_ID"))
                Dim boid As Long = Me.Portal.GetItemBOID(item_id)
                ' The item's business object supplies the joined tables, so the live column value
                ' can be queried by Item_ID.
                Dim table = Portal.ConfigurationInfo.BusinessObjectInfos(boid).GetSQLTablesJoined
                Dim propertyName As String = tDetails.GetValue(tDetails.CurrentRowIndex, "MutationDetail_PropertyName").ToString()
                Dim textVal As String = tDetails.GetValue(tDetails.CurrentRowIndex, "MutationDetail_Text").ToString()
                Dim isbinary As Boolean = CBool(tDetails.GetValue(tDetails.CurrentRowIndex, "MutationDetail_IsBinary"))

                Dim sqlStatement = "select " & propertyName & " from " & table & " where Item_ID = " & item_id

                ' The current value is whatever the database holds now for that property of the
                ' item.
                m_currentVal = Me.Portal.GetSQLValue(sqlStatement).ToString()
                ' For binary details the old value is taken from the serialized Mutation_Changes
                ' of the mutation, where row 0 carries one column per property. If the blob is
                ' null or empty, the detail row's text is kept.
                If isbinary Then
                    Dim chanes = CType(Me.Portal.GetSQLValue("SELECT Mutation_Changes FROM tbw2Mutations WHERE Mutation_ID=" & mutation_id), Byte())
                    If chanes IsNot Nothing AndAlso chanes.Length > 0 Then

                        Dim oTable = New OblaTec.BW2Browser.Tools.Table()
                        oTable.SetBytes(chanes)
                        textVal = CStr(oTable.GetValue(0, propertyName))
                    End If
                End If
                m_oldVal = textVal
            End If

            Select Case sender.Name
                ' Details refreshes from either grid name are handled the same way.
                Case "TreeGridMutationsDetails", "TreeGridNew2"
                    If TypeOf e Is TreeGrid.RefreshingData Then
                        Dim t As OblaTec.BW2Browser.Tools.Table = CType(e, TreeGrid.RefreshingData).Table



                        ' changes traduction
                        ' property name
                        If Not t.Columns("MutationDetail_PropertyDisplayName") Then
                            t.Columns.Add("MutationDetail_PropertyDisplayName", BW2Global.DataTypeEnum.tString)
                        End If

                        ' diplay text, old version
                        If Not t.Columns("MutationDetail_DisplayText") Then
                            t.Columns.Add("MutationDetail_DisplayText", BW2Global.DataTypeEnum.tString)
                        End If

                        ' display text, new version
                        If Not t.Columns("MutationDetail_New_DisplayText") Then
                            t.Columns.Add("MutationDetail_New_DisplayText", BW2Global.DataTypeEnum.tString)
                        End If

                        ' Collects rows whose memo text must be fetched in full, one entry per
                        ' side, so a row can appear twice.
                        Dim binaryMemoList = New List(Of Tuple(Of Integer, Boolean)) ' boolean values means use: True => old value ; False=> new value

                        For i = 0 To t.RowCount - 1
                            ' property name
                            Dim propertyName As String = CStr(t.GetValue(i, "MutationDetail_PropertyName"))
                            t.SetValue(i, "MutationDetail_PropertyDisplayName", GetCaptionByKey(propertyName))

                            ' binary (memo data) values from old row
                            If SetDisplayText(t, i, "MutationDetail_Text", "MutationDetail_DisplayText", "MutationDetail_IsBinary") Then
                                binaryMemoList.Add(New Tuple(Of Integer, Boolean)(i, True))
                            End If

                            ' binary (memo data) values from new row
                            If SetDisplayText(t, i, "MutationDetail_New_Text", "MutationDetail_New_DisplayText", "MutationDetail_New_IsBinary") Then
                                binaryMemoList.Add(New Tuple(Of Integer, Boolean)(i, False))
                            End If

                            ' new items do not have the mutation detail new text field filled
                            If CLng(t.GetValue(i, "Mutation_New_ID")) = 0 Then
                                SetCurrentPropertyValue(t, i, propertyName)
                            End If
                        Next

                        ' retrieve memo data
                        If binaryMemoList.Count > 0 Then
                            Try
                                ' prepare an array of mutation IDs
                                Dim mutationIds = New HashSet(Of Long)
                                For Each tupel In binaryMemoList
                                    mutationIds.Add(CLng(t.GetValue(tupel.Item1, If(tupel.Item2 = True, "Mutation_ID", "Mutation_New_ID"))))
                                Next
                                ' A single query loads the blobs for every mutation needed,
                                ' instead of one query per row.
                                Dim mutationTable = Portal.GetTable("SELECT Mutation_ID, Mutation_Changes FROM tbw2Mutations WHERE Mutation_ID IN (" & String.Join(", ", mutationIds.ToArray) & ")")

                                ' prepare the memo data set for each mutation id
                                Dim memoTableHash = New Dictionary(Of Long, Tools.Table)
                                For iRow As Integer = 0 To mutationTable.RowCount - 1
                                    Dim mutationId = CLng(mutationTable.GetValue(iRow, 0))
                                    Dim mutationChanges = CType(mutationTable.GetValue(iRow, 1), Byte())

                                    ' Null or empty blobs get no entry, so their rows keep the
                                    ' text SetDisplayText wrote.
                                    If mutationChanges IsNot Nothing AndAlso mutationChanges.Length > 0 Then
                                        Dim t2 = New Table()
                                        t2.SetBytes(mutationChanges)
                                        memoTableHash.Add(mutationId, t2)
                                    End If
                                Next

                                ' update changes property
                                For Each tupel In binaryMemoList
                                    Dim propertyKey As String = CStr(t.GetValue(tupel.Item1, "MutationDetail_PropertyName"))
                                    Dim mutationId = CLng(t.GetValue(tupel.Item1, If(tupel.Item2 = True, "Mutation_ID", "Mutation_New_ID")))
                                    ' Only rows whose mutation returned a usable blob are
                                    ' overwritten, using row 0 of that deserialized table.
                                    If memoTableHash.ContainsKey(mutationId) Then
                                        Dim value = CStr(memoTableHash(mutationId).GetValue(0, propertyKey))
                                        t.SetValue(tupel.Item1, If(tupel.Item2 = True, "MutationDetail_DisplayText", "MutationDetail_New_DisplayText"), value)
                                    End If
                                Next
                            Catch
                            End Try
                        End If

                        ' Marks the refresh as handled once the extra columns are filled.
                        e.Handled = True
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Formats the parent item's current value of a property into the new display column, and
        ''' does nothing without a parent or without that property. Nothing, Date.MinValue and ID 0
        ''' become "(null)", binary and byte data become "(binary)", cached IDs become item text,
        ''' and everything else goes through CStr.
        ''' </summary>
        Private Sub SetCurrentPropertyValue(t As Tools.Table, i As Integer, propertyName As String)
            If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists(propertyName) Then
                Dim p = Me.Parent.Properties(propertyName)
                Dim value = p.Value
                Dim string_value As String = String.Empty

                If value Is Nothing Then
                    string_value = "(null)"

                ElseIf p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBinary _
                    OrElse p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                    string_value = "(binary)"

                ElseIf p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                    If CDate(value) = Date.MinValue Then
                        string_value = "(null)"
                    Else
                        ' Dates use a fixed sortable pattern without milliseconds.
                        string_value = Format(value, "yyyy-MM-dd HH:mm:ss")
                    End If

                ElseIf p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                    If CLng(value) = 0 Then
                        string_value = "(null)"

                    ElseIf Me.Portal.Cache.IsCached(CLng(value)) Then
                        ' An ID shows as readable item text only when it is cached. Otherwise the
                        ' raw number is shown.
                        string_value = Me.Portal.Cache.GetItemTextMedium(CLng(value))

                    Else
                        string_value = CStr(value)
                    End If

                Else
                    string_value = CStr(value)
                End If

                t.SetValue(i, "MutationDetail_New_DisplayText", string_value)
            End If
        End Sub

        ''' <summary>
        ''' Writes a readable form of a text column into its display column and returns True when
        ''' the full memo value still has to be fetched. A numeric cached ID becomes item text, a
        ''' "(null)" text is kept, and other text may be converted to client time.
        ''' </summary>
        Private Function SetDisplayText(t As Tools.Table, i As Integer, textColumn As String, displayTextColumn As String, binaryColumn As String) As Boolean
            Dim isBinary = False
            Dim value As String = CStr(t.GetValue(i, textColumn))
            Try
                If Not String.IsNullOrEmpty(value) Then
                    ' A number that is not cached falls through to the date branch. There CDate
                    ' can throw, and the value is then written unchanged.
                    If IsNumeric(value) AndAlso Me.Portal.Cache.IsCached(CLng(value)) Then
                        value = Me.Portal.Cache.GetItemTextMedium(CLng(value))

                    ElseIf value.Length = 500 AndAlso CBool(t.GetValue(i, binaryColumn)) Then
                        isBinary = True
                    ElseIf String.Compare(value, "(null)") = 0 Then
                    Else
                        Dim propertyKey As String = CStr(t.GetValue(i, "MutationDetail_PropertyName"))
                        Dim convert2ClientTime As Boolean = False
                        ' Conversion is either always required for the property or depends on the
                        ' parent's current property values.
                        Dim conversion = Portal.CurrentInstance.TimeZoneConversion.IsRequiredForProperty(propertyKey)
                        If conversion = TimeZoneConversion.PropertyConversion.Always Then
                            convert2ClientTime = True
                        ElseIf conversion = TimeZoneConversion.PropertyConversion.ContextDependent Then
                            Dim contextValidator = Portal.CurrentInstance.TimeZoneConversion.GetContextValidator(propertyKey)
                            If Parent IsNot Nothing AndAlso contextValidator.IsRequired(Parent.Properties, TimeZoneConversion.ContextValidatorValueKind.Current) Then
                                convert2ClientTime = True
                            End If
                        End If

                        If convert2ClientTime Then
                            Dim dt = Portal.CurrentInstance.TimeZoneConversion.ToClientTime(propertyKey, CDate(value))
                            ' Milliseconds appear only when nonzero. For example, 10:15:30.000
                            ' shows as "10:15:30" and 10:15:30.250 as "10:15:30.250".
                            If dt.Millisecond = 0 Then
                                value = Format(dt, "yyyy-MM-dd HH:mm:ss")
                            Else
                                value = Format(dt, "yyyy-MM-dd HH:mm:ss.fff")
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
            ' Runs even after an exception, so the display column always receives the value as far
            ' as it was converted.
            t.SetValue(i, displayTextColumn, value)

            Return isBinary
        End Function

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            m_TGMutations = CType(Host.Control("TreeGridMutations"), TreeGrid)

            ' When time-zone conversion is active, the caption gets a note about it, because
            ' displayed dates may be in client time.
            If Me.Portal.TimeZoneConversion.IsRequired Then
                Dim captionAddition = String.Concat(GetCaptionByKey(Me.BusinessObject.CaptionKey), " ", GetCaptionByKey("MutationHistoryTimeZoneTitleComment"))
                Host.CaptionKey = captionAddition
            End If

            ' set minimum height for details view
            Host.SetSplitterMinHeight(250)
        End Sub
        Private Sub OnDataRefreshed(sender As TreeGrid) Handles m_TGMutations.DataRefreshed
            For i = 0 To sender.InnerTable.RowCount - 1
                ' Versions count down by row position. With 3 rows, row 0 gets 3, row 1 gets 2 and
                ' row 2 gets 1.
                sender.InnerTable.SetValue(i, "Version", sender.InnerTable.RowCount - i)
            Next
            ' set current mutation
            SetSelectedMutationVersion()
        End Sub

        Private Sub SetSelectedMutationVersion()
            ' Reselects the mutation stored in the runtime property, so the selection survives a
            ' refresh. A value of 0 leaves the grid's selection unchanged.
            Dim selectedMutationId = Properties("Runtime_SelectedMutation_ID").ValueAsInt64
            If selectedMutationId <> 0 Then
                m_TGMutations.SelectedItemID = selectedMutationId
            End If
        End Sub

    End Class
End Namespace
