'File: BusinessObjectSettings.vb
'------------------------------------------------------------------------
' Description:
'   This script is used to Customize/Compile  a BusinessObject from within application
'

Namespace SystemSolution
''' <summary>
''' Edits a setting record that links a chosen business object to an item and carries a code patch,
''' and test-compiles that patch inside the application. OnCreate fills the business-object picker
''' from GetBusinessObjectsList and adds two runtime properties: a tri-state Runtime_Active mirrored
''' to and from the stored integer Active value, and a Runtime_CompileStatus text. OnPropertyChanged
''' keeps the browse filter and the two Active values in step and recompiles on each patch edit;
''' OnLayout and the compile button also recompile. TestCompile fills the TGErrors grid, and
''' double-clicking a grid row moves the patch editor to that line. On save, a mutation and a server
''' update event are scripted for the linked item before the base save runs.
''' </summary>
Public Class BusinessObjectSettings
    Inherits BusinessObjects.BusinessItem

    '*******************************************************************************************************************
#Region "Business Item"
    '*******************************************************************************************************************
    Protected Overrides Sub OnCreate()
        ' Builds the filtered, sorted picker list that GetBusinessObjectsList produces, with the
        ' listed objects placed first.
        Dim listItems As Tools.ListItems = BusinessObjectSettings.GetBusinessObjectsList(Me)

        'Get registered tables that are customizable or exportchange : We dont want MAP,PRJ,TPL,SPACE,RESP
        Properties.Item("BusinessObjectSetting_BusinessObject_Guid").ListStrict = True
        Properties.Item("BusinessObjectSetting_BusinessObject_Guid").ListItems = listItems

        ' Runtime_Active is a nullable boolean view of the stored integer: 1 maps to False, 2 to
        ' True and any other value, such as 0, to Nothing, so an unset third state can be shown.
        ' OnPropertyChanged keeps both directions in sync.
        With Properties.Add("Runtime_Active", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, False, Infos.PropertyInfo.ContentType.ctNormal)
            Select Case CInt(Properties.Item("BusinessObjectSetting_BusinessObject_Active").Value)
                Case 1
                    .ManagedValue = False
                Case 2
                    .ManagedValue = True
                Case Else
                    .ManagedValue = Nothing
            End Select
        End With
        ' Starts empty; TestCompile overwrites it on every run, including runs that fail.
        Properties.Add("Runtime_CompileStatus", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).Value = ""
    End Sub

    ''' <summary>
    ''' Browse GUID definition.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' The item browse is limited to the selected business object's GUID; an unset object gives
        ' an empty GUID rather than Nothing.
        Dim val As String = CType(Properties.Item("BusinessObjectSetting_BusinessObject_Guid").Value, String)
        Properties.Item("BusinessObjectSetting_Item_Guid").BrowseGUID = If(val, "")

        ' Compiling during layout shows the current patch's status and errors as soon as the form
        ' opens.
        TestCompile()
    End Sub

    ''' <summary>
    ''' Business Rules
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        Select Case sender.Name
            Case "BusinessObjectSetting_BusinessObject_Guid"
                Dim val As String = CType(Properties.Item("BusinessObjectSetting_BusinessObject_Guid").Value, String)
                Properties.Item("BusinessObjectSetting_Item_Guid").BrowseGUID = If(val, "")
            Case "Runtime_Active"
                ' A read-only item does not write back, so viewing it never changes the stored
                ' Active value.
                If [ReadOnly] Then
                    Exit Sub
                Else
                    With Properties.Item("BusinessObjectSetting_BusinessObject_Active")
                        ' Reverse of the OnCreate mapping: Nothing stores 0, True stores 2 and
                        ' False stores 1.
                        If sender.Value Is Nothing Then
                            .ManagedValue = 0
                        ElseIf sender.Value Then
                            .ManagedValue = 2
                        Else
                            .ManagedValue = 1
                        End If
                    End With
                End If
            Case "BusinessObjectSetting_BusinessObject_Active"
                With Properties.Item("Runtime_Active")
                    ' Keeps Runtime_Active in step when the stored value changes by other means,
                    ' using the same 1/2/other mapping as OnCreate.
                    Select Case CInt(Properties.Item("BusinessObjectSetting_BusinessObject_Active").Value)
                        Case 1
                            .ManagedValue = False
                        Case 2
                            .ManagedValue = True
                        Case Else
                            .ManagedValue = Nothing
                    End Select
                End With
            Case "BusinessObjectSetting_Patch"
                ' Recompiles on every patch edit so the status text and the error grid follow the
                ' text.
                Me.TestCompile()
        End Select
    End Sub

    ''' <summary>
    ''' Create/Modify the Link object
    ''' </summary>
    Protected Friend Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
        ' Runs only when both the linked item and the business object are set; otherwise only the
        ' base save happens.
        If Not Properties.Item("BusinessObjectSetting_Item_Guid").IsEmpty AndAlso Not Properties.Item("BusinessObjectSetting_BusinessObject_Guid").IsEmpty Then
            Try
                'First create and write mutation in DBscript to create the LinkedObject according to properties
                Dim BO_itemID As Int64 = Portal.GetItemIDbyGUID(Properties.Item("BusinessObjectSetting_BusinessObject_Guid").Value)

                ' The item ID is looked up by the script itself, so it is resolved when the script
                ' runs. Single quotes in the GUID are doubled so the value stays inside the SQL
                ' string literal, and the placeholder [{ResultSet.BOItemID.Item_ID}] refers to
                ' this result set.
                dbs.AddSelect("BOItemID", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(Properties.Item("BusinessObjectSetting_Item_Guid").Value, "'", "''") & "'")
                ' Writes a mutation for the item resolved by the script, passing the business
                ' object's item ID.
                Portal.WriteMutation(dbs, "[{ResultSet.BOItemID.Item_ID}]", BO_itemID)

                'put the business object in Cache so that the object is still in cache after the commit
                Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.UpdateEvent, "[{ResultSet.BOItemID.Item_ID}]", CStr(BO_itemID), Portal.User.ID, Long.MaxValue, "", "")

            Catch
                'object not created yet
            End Try
        End If
        ' The base save runs even when the block above was skipped or threw.
        MyBase.OnSaveInternal(dbs, propertyResolver)
    End Sub

    ''' <summary>
    ''' Goto the line clicked in TG
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        ' Double-clicking an error row moves the patch editor to the row's ErrorLine, the column
        ' that TestCompile fills with the compiler line.
        If sender.Name = "TGErrors" Then
            If e.Name = "DoubleClickRow" Then
                Dim tgErrors As Controls.TreeGrid = sender

                Dim txtEdit As Controls.ISyntaxEditorControl = Properties.Item("BusinessObjectSetting_Patch").FindControl()
                Dim lineNumber As Integer = tgErrors.InnerTable.GetValue("ErrorLine")
                ' The editor gets focus before GoToLine so the jump happens in the visible editor.
                CType(txtEdit, Controls.WindowsWrapperControl).InnerControl.Focus()
                txtEdit.GoToLine(lineNumber)
                ' Marks the double-click as handled by this item.
                e.Handled = True
            End If
        ElseIf sender.Name = "btnCompile" Then
            If e.Name = "Click" Then
                TestCompile()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compile
    ''' </summary>
    Private Sub TestCompile()

        ' Collects the status text; the Finally block writes it to Runtime_CompileStatus whichever
        ' path is taken.
        Dim compileStatus As String = ""
        Try
            'Compile
            Dim toCompile As Type = GetType(BusinessObjects.BusinessItem)

            ' The patch is compiled against BusinessItem with CheckEntryPoint switched off.
            Dim compileInfo As New BusinessObjects.BusinessItems.CompileInfo With {
                    .CheckEntryPoint = False
            }
            Dim compilerResults As System.CodeDom.Compiler.CompilerErrorCollection

            Try
                ' A BW2Exception from compiling only sets the status; the compiler results are
                ' still read afterwards, and their messages can replace that text.
                Me.Application.BusinessItems.CompileCode(Properties.Item("BusinessObjectSetting_Patch").Value, toCompile, compileInfo)
            Catch ex As BW2Global.BW2Exception
                compileStatus = ex.Message
            End Try
            compilerResults = compileInfo.CompilerResults.Errors

            ' Warnings alone are enough to fill the grid and set a status.
            If compilerResults.HasErrors OrElse compilerResults.HasWarnings Then
                Dim tab As New Tools.Table()
                tab.Columns.Add("ErrorText", BW2Global.DataTypeEnum.tString)
                tab.Columns.Add("ErrorLine", BW2Global.DataTypeEnum.tInteger)
                tab.Columns.Add("Icon", BW2Global.DataTypeEnum.tString)

                'Fill the table
                tab.Rows.Add(compileInfo.CompilerResults.Errors.Count)

                Dim index As Integer = -1
                For i = 0 To compilerResults.Count - 1
                    With compilerResults.Item(i)
                        If .Line > 0 Then

                            tab.SetValue(i, "ErrorText", .ErrorText)
                            tab.SetValue(i, "ErrorLine", .Line)
                            tab.SetValue(i, "Icon", IIf(.IsWarning, "msgbox1", "msgbox4"))

                            If Not .IsWarning Then
                                ' The first error with a positive line becomes the status message.
                                If index < 0 Then
                                    index = i
                                End If
                            End If
                        End If
                    End With
                Next
                ' With no such error, entry 0 is reported, so a warnings-only result shows
                ' "Warning: <first text> in Line <n>".
                If index < 0 Then
                    index = 0
                End If

                If Not compilerResults(index).IsWarning Then
                    compileStatus = "Error: "
                Else
                    compileStatus = "Warning: "
                End If
                ' This replaces any BW2Exception message set earlier.
                compileStatus &= compilerResults(index).ErrorText & " in Line " & Convert.ToString(compilerResults(index).Line)

                Try
                    ' Grid failures are ignored so they do not affect the status text.
                    CType(Host("TGErrors"), Controls.TreeGrid).InnerTable = tab
                Catch ex As Exception
                End Try

            Else
                Try
                    ' With no errors or warnings, the previous result is cleared from the grid and
                    ' the grid is redrawn.
                    CType(Host("TGErrors"), Controls.TreeGrid).InnerTable.DeleteAllRows()
                    CType(Host("TGErrors"), Controls.TreeGrid).RefreshDataLocal()
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            ' Any other failure prefixes the status and keeps an earlier BW2Exception message
            ' after the semicolon.
            compileStatus = "Exception: " & ex.Message & "; " & compileStatus
        Finally
            Properties.Item("Runtime_CompileStatus").Value = compileStatus
        End Try
    End Sub

    ''' <summary>
    ''' Builds picker entries as "solution - caption" with the object's picture. It includes each
    ''' registered business object whose export style is OptionalImport, SynchronizeNoLocalDelete or
    ''' Synchronize, or that is customizable, and it skips the GUIDs in incorrectList. Those GUIDs
    ''' are then placed at the top in array order, followed by a separator.
    ''' </summary>
    Public Shared Function GetBusinessObjectsList(BItem As BusinessObjects.BusinessItem) As Tools.ListItems
        'Get registered tables that are customizable or exportchange : We dont want MAP,PRJ,TPL,SPACE,RESP
        Dim listItems As New Tools.ListItems(False)
        Dim p As OblaTec.BW2Browser.Portal = BItem.Portal
        Dim incorrectList() As String = New String() {"6757bd16-bb73-4418-96b9-0371e087edee",
                                   "3231470f-6b50-41a5-827b-26280d49c25d",
                                   "36c4a51a-a5ca-42df-beea-e36eb787b30e",
                                   "667ccc9e-fa23-4c67-9a15-207d7dd111ed",
                                   "dd3f09c5-bf99-41eb-8e80-1abd57dc6680",
                                   "3bee0d0c-a81a-4841-8bd6-7164f808705c"
                                    }
        With p.ConfigurationInfo.BusinessObjectInfos
            For i As Integer = 0 To .Count - 1
                Dim boInfo As Infos.BusinessObjectInfo = .GetItem(i)
                If Array.IndexOf(incorrectList, boInfo.GUID) < 0 AndAlso
                    (boInfo.m_ExportDataStyle = Infos.BusinessObjectInfo.ExportDataStyle.OptionalImport OrElse boInfo.m_ExportDataStyle = Infos.BusinessObjectInfo.ExportDataStyle.SynchronizeNoLocalDelete OrElse boInfo.m_ExportDataStyle = Infos.BusinessObjectInfo.ExportDataStyle.Synchronize OrElse boInfo.m_IsCustomizable) Then
                    ' The solution name is the medium text of the item whose GUID is the object's
                    ' BusinessSolutionGUID.
                    Dim solutionName As String = p.Cache.GetItemTextMedium(p.GetItemIDbyGUID(boInfo.BusinessSolutionGUID))

                    listItems.Add(boInfo.GUID, solutionName & " - " & boInfo.CurrentCaption, boInfo.PictureKey)
                End If
            Next
        End With

        'Sort
        listItems.Sort()

        ' The first sorted entry is the anchor, and inserting each listed GUID before it keeps
        ' them in array order. Example: sorted [A, B] with listed X, Y becomes [X, Y, A, B].
        Dim firstItem As Tools.ListItem = listItems.Item(0)

        ' add certain tables at the beginning
        For i As Integer = 0 To incorrectList.GetUpperBound(0)
            ' These objects are looked up by GUID directly, so they are added whatever their
            ' export style or customizable flag.
            Dim boInfo As Infos.BusinessObjectInfo = p.ConfigurationInfo.BusinessObjectInfos.Item(incorrectList(i))
            Dim solutionName As String = p.Cache.GetItemTextMedium(p.GetItemIDbyGUID(boInfo.BusinessSolutionGUID))
            listItems.AddBefore(boInfo.GUID, solutionName & " - " & boInfo.CurrentCaption, firstItem, boInfo.PictureKey)
        Next

        ' The separator also goes before the anchor, so it lands between the prepended group and
        ' the sorted entries: [X, Y, separator, A, B].
        listItems.AddBefore(listItems.CreateSeparator(), firstItem)

        Return listItems
    End Function
#End Region

End Class
End Namespace
