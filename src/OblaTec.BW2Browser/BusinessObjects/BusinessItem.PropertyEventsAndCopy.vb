Imports System.Collections.Generic
Imports OblaTec.BW2Global
Imports System.Threading
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global.IO
Imports OblaTec.BW2Global.GlobalTools.BW2SystemVariables
Imports OblaTec.BW2Global.GlobalTools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.Tools
Imports OblaTec.BW2Browser.Controls.InputControl
Imports OblaTec.BW2Browser.Controls.CheckBox
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Infos
Imports System.Web
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Reflection
Imports System.ComponentModel
Imports OblaTec.BW2Browser.ItemExtenders
Imports System.Web.UI
Imports OblaTec.BW2Global.Reflection
Imports OblaTec.BW2Global.Mute.Windows.Extensions
Imports OblaTec.BW2Global.Data

Namespace BusinessObjects

    Partial Public Class BusinessItem
        Implements IProgressBarProvider
        Implements IDisposable
        Implements Forms.IntelliSensePropertyProvider
        Implements IControlDataProvider

        'assigned by portal
        '=====================================
        '================================================================================================================================

        ''' <summary>
        ''' a new data table containing all Business Properties as
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetPropertiesAsTable() As Table
            ' The table has one column per property in GetNames order and exactly one row holding
            ' the current values.
            Dim tb As New Table
            Dim p_names() As String = Me.Properties.GetNames
            Dim ix As Int32
            ix = 0
            Do While ix <= p_names.Length - 1
                tb.Columns.Add(p_names(ix), DatatypeFromPropertyType(Properties(p_names(ix)).DataType))
                ix = ix + 1
            Loop

            tb.Rows.Add(1)
            ix = 0
            Do While ix <= p_names.Length - 1
                tb.SetValue(0, p_names(ix), Properties(p_names(ix)).Value)
                ix = ix + 1
            Loop
            Return tb
        End Function
        ''' <summary>
        ''' protected overrides of readonly properties. Use this handling for properties that appear as read only due
        ''' to business logic but are written internally inside the code.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Sub OverrideReadOnlyProperty(ByVal name As String, ByVal value As Object)
            ' The write is still validated, but the read-only check in PropertyValidate is skipped
            ' for it.
            Properties(name).OverrideReadOnly(value)
        End Sub

        ''' <summary>
        ''' Order matters: edit-control sync, then page counts (visible items only), then extenders,
        ''' the override, the public event, and finally SyncUIState, so UI sync sees the effects of
        ''' every handler.
        ''' </summary>
        Private Sub m_Properties_PropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object) Handles m_Properties.PropertyChanged
            If TypeOf Me Is Controls.Design.EditControlItem Then CType(Me, Controls.Design.EditControlItem).EditControlPropertyChanged(sender)
            If Visible Then
                Host.UpdatePageCountsByProperty(sender)
            End If

            InvokeItemExtenderMethod("OnPropertyChanged", sender, OldValue)

            OnPropertyChanged(sender, OldValue)
            RaiseEvent PropertyChanged(sender, OldValue)

            SyncUIState(sender)
        End Sub

        Protected Overridable Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            Dim eth As New BW2GlobalPropertyChangedEvent(sender, OldValue)
            eth.Raise()
        End Sub
        Private Sub m_Properties_PropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean) Handles m_Properties.PropertyValidate
            ' Properties added by code and LoginItem skip the lock and read-only checks. So does
            ' any item while m_Initializing is set, so loading values does not lock or get
            ' refused.
            If Not sender.AddedByCode AndAlso (TypeOf Me Is LoginItem) = False Then
                If m_Initializing = False Then
                    ' With optimistic locking, a stored item (m_ID not 0) that is not yet reserved
                    ' must take the lock before its first change. If Lock fails the change is
                    ' cancelled. When this branch applies, the ReadOnly check below is not made.
                    If m_BusinessObjectInfo.LockMethod = BusinessObjectInfo.ItemLockMethod.Optimistic AndAlso m_ID <> 0 AndAlso Not m_Reserved Then
                        If Not Lock() Then
                            cancel = True
                            Exit Sub
                        End If
                    ElseIf [ReadOnly] AndAlso sender.m_OverrideReadOnly = False Then
                        cancel = True
                        Exit Sub
                    End If
                End If
            End If
            ' An exception from CheckValue cancels the change, and NewValue stays as passed in.
            Try
                If cancel = False Then NewValue = sender.CheckValue(NewValue, cancel)
            Catch
                cancel = True
            End Try

            If cancel = False Then
                ' Extenders receive the values in an array so they can change them. Index 1
                ' (NewValue) and index 2 (cancel) are read back afterwards, so the array order
                ' must stay sender, NewValue, cancel.
                Dim en As Object() = CType({sender, NewValue, cancel}, Object())
                InvokeItemExtenderMethod("OnPropertyValidate", en)
                cancel = en(2)
                NewValue = en(1)

                ' The overridable handler runs only when neither CheckValue nor an extender
                ' cancelled.
                If cancel = False Then
                    OnPropertyValidate(sender, NewValue, cancel)
                End If
            End If
        End Sub
        Protected Overridable Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            If cancel = False Then
                Dim eth As New BW2GlobalEvent("OnPropertyValidate", Me)
                eth("Property") = sender
                eth("NewValue") = NewValue
                eth("Cancel") = cancel
                eth.Raise()
                ' Handlers of the global event may replace the value or cancel, so both are read
                ' back after Raise.
                NewValue = eth("NewValue")
                cancel = eth("Cancel")
            End If
        End Sub

        Private Sub m_Host_ControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg) Handles m_Host.ControlEvent
            ' Control events run inside ExecuteAsInteractive so OnControlEvent and its overrides
            ' execute in an interactive context.
            Me.ExecuteAsInteractive(Of IInteractive)(Sub(interactive As IInteractive)
                                                         OnControlEvent(sender, e)
                                                     End Sub, Nothing)
        End Sub


        ''' <summary>
        ''' Sends a message to the client that views of this item will need to be synchronized based on any reason.
        ''' The system handles the resync process, you do not need to care about resynchronizing the display.
        ''' Resync may happen in 2 ways, one of them is SyncUIState which will be called once after the event handle.
        ''' If the same property value changes multiple time inside the action handle, client will call the 
        ''' Ui state resync event only once.
        ''' If you use a set of code with an LCID to set the property values, then the display will no refresh 
        ''' during the execution of the script. On ending with ... set lcid 0, all sync of UI states will be done,
        ''' based on the changed properties (The engine will run through all changed properties and match these
        ''' to the views).
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
            RaiseBW2GlobalEvent("OnControlEvent", "Control", sender, "ControlEventArg", e)

            If TypeOf e Is Controls.InputControl.QueryTooltipText Then
                Dim te As Controls.InputControl.QueryTooltipText = CType(e, Controls.InputControl.QueryTooltipText)
                If te.PropertyName <> "" Then
                    If Properties.Exists(te.PropertyName) = True Then
                        Dim sttxt As String = ""
                        ' The developer tooltip appears only when Alt is the sole modifier held
                        ' and the user is a solution developer. Alt with Shift or Ctrl does not
                        ' match this equality test.
                        If System.Windows.Forms.Control.ModifierKeys = Keys.Alt AndAlso Portal.User.IsSolutionDeveloper Then
                            sttxt = "PropertyName: " & te.PropertyName
                            With Properties(te.PropertyName)
                                If .BrowseGUID <> "" Then
                                    ' A BrowseGUID that cannot be resolved or named still shows in
                                    ' the tooltip, marked invalid, instead of failing the tooltip
                                    ' request.
                                    Try
                                        sttxt = sttxt & vbNewLine & "BrowseGUID: " & Me.Portal.Cache.GetItemTextMedium(Me.Portal.GetItemIDbyGUID(.BrowseGUID)) & " (" & .BrowseGUID & ")"
                                    Catch ex As Exception
                                        sttxt = sttxt & vbNewLine & "BrowseGUID: invalid (" & .BrowseGUID & ")"
                                    End Try
                                End If
                                If .AddedByCode Then
                                    sttxt = sttxt & vbNewLine & "Added by code"
                                End If
                                If .UserValidationRuleSQL <> "" Then
                                    sttxt = sttxt & vbNewLine & "UserValidationRuleSQL: " & .UserValidationRuleSQL
                                End If
                                If CType(sender, Controls.InputControl).CaptionKey <> "" Then
                                    sttxt = sttxt & vbNewLine & "CaptionKey: " & CType(sender, Controls.InputControl).CaptionKey
                                End If

                                If .IsEmpty = False Then
                                    sttxt = sttxt & vbNewLine & "Value: " & .DisplayValue
                                End If
                                ' Handled and Displaying make this text replace the normal
                                ' tooltip.
                                te.Text = sttxt
                                te.Displaying = True
                                te.Handled = True
                            End With
                        End If
                    End If
                End If
            End If

        End Sub
        ''' <summary>
        ''' Method to be overridden to react to menu item click. If Key is empty (""), 
        ''' then the mouse is not on any item (compare PropertiesViews SinglePropertyView for example). Note: If you
        ''' Handle the key for the properties on the single property views, a check for empty key is generally not required.
        ''' </summary>
        ''' <param name="sender"> The menu item that was clicked.</param>
        ''' <param name="Button"> Indicates the button that was clicked</param>
        ''' <remarks></remarks>
        Protected Friend Overridable Sub OnMenuItemClickInternal(sender As MenuItem, Button As MouseButtons) Implements IControlDataProvider.OnMenuItemClickInternal
            Try
                InvokeItemExtenderMethod("OnMenuItemClick", sender.Key, Button)
                OnMenuItemClick(sender.Key, Button)
            Catch ex As Exception When Application.Interactive
                Dim sMessage As String = ex.Message
                If TypeOf ex Is PelriVexException Then
                    Dim sMark As String = CType(ex, PelriVexException).Mark
                    ' A server exception's Mark is shown translated only if a translation exists.
                    ' A LocalizableException message, checked after this, takes precedence.
                    If Portal.Translation.ContainsTranslation(sMark) Then sMessage = Portal.Translation.GetFieldCurrentCaption(sMark)
                End If
                If TypeOf ex Is Nortavex.LocalizableException Then sMessage = LocalizableMessageTranslator.Translate(CType(ex, Nortavex.LocalizableException).LocalizableMessage)
                ' Only the message text is carried into ActionException. The original exception
                ' and stack are not attached.
                Throw New ActionException(sMessage)
            End Try
        End Sub

        ''' <summary>
        ''' Method to be overridden to react to menu item click. If Key is empty (""), 
        ''' then the mouse is not on any item (compare PropertiesViews SinglePropertyView for example). Note: If you
        ''' Handle the key for the properties on the single property views, a check for empty key is generally not required.
        ''' </summary>
        ''' <param name="Key"> Unique, immutable identifier for the menu item. Can be assigned to Menues for button views, MenuPopup views.</param>
        ''' <param name="button"> Indicates the button that was clicked</param>
        ''' <remarks></remarks>
        Protected Overridable Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            RaiseBW2GlobalEvent("OnMenuItemClick", "Key", Key, "Button", button)
        End Sub
        Protected Overridable Sub OnSyncUIState(ByVal reason As BusinessProperty)
            RaiseBW2GlobalEvent("OnSyncUIState", "Property", reason)
        End Sub
        Public Sub SyncUIState(Optional ByVal reason As BusinessProperty = Nothing)
            ' UI sync runs only for a hosted item in an interactive application that is neither
            ' hiding nor deleted. Otherwise the call does nothing.
            If Host IsNot Nothing AndAlso m_App IsNot Nothing AndAlso m_App.Interactive = True AndAlso Not m_Hiding AndAlso Not m_Deleted Then
                InvokeItemExtenderMethod("OnSyncUIState", reason)
                OnSyncUIState(reason)
            End If
        End Sub
        Public Overridable Sub OnCollectIntelliSenseItems(ispc As Forms.IntelliSensePropertyCollector) Implements Forms.IntelliSensePropertyProvider.OnCollectIntelliSenseItems
            Dim props() As BusinessProperty = Properties.GetProperties

            ' Sorting by name keeps the completion list in alphabetical order.
            Array.Sort(props, New BusinessPropertyCompareByName)
            Dim i, ca As Int32
            i = 0
            ' The first pass only decides whether any non-"item_" property has a table, so the
            ' group is added only when it would have content.
            Do While i <= props.GetUpperBound(0)
                If Not props(i).Name.ToLower(CultureInfo.InvariantCulture).StartsWith("item_") AndAlso props(i).Table <> "" Then
                    ca += 1
                End If
                i += 1
            Loop
            If ca > 0 Then
                ispc.AddGroup("BusinessObject Data", BusinessObject.GUID)
                i = 0
                Do While i <= props.GetUpperBound(0)
                    If Not props(i).Name.ToLower(CultureInfo.InvariantCulture).StartsWith("item_") Then
                        ispc.Add(props(i).Table & "." & props(i).Name, , "[{" & ispc.Prefix & props(i).Name & "}]", BusinessObject.GUID)
                    End If
                    i += 1
                Loop
            End If

            'sql template replacements
            If m_SqlReplacements IsNot Nothing AndAlso m_SqlReplacements.Count > 0 Then
                ' The case-insensitive SortedList orders the replacement entries. A later key
                ' differing only in case overwrites an earlier one.
                Dim tmpl As New SortedList(CaseInsensitiveComparer.DefaultInvariant)
                Using sre As Generic.IEnumerator(Of KeyValuePair(Of String, String)) = m_SqlReplacements.GetEnumerator()
                    Dim sr As KeyValuePair(Of String, String)
                    Dim tmpkey As String
                    Do While sre.MoveNext
                        sr = sre.Current
                        tmpkey = m_Portal.TextElements.GetKey(sr.Key, AssignedBusinessSolutionGUID)
                        ' Template keys are made readable by replacing the solution part with the
                        ' solution's medium text, giving "SQLTemplate.<solution text>.<rest>". The
                        ' prefix test is case-sensitive. Both prefix literals are 12 characters
                        ' long, so the Substring cuts exactly the prefix.
                        If tmpkey.StartsWith("SQLTemplate.") Then
                            Dim tmsolg As String = Portal.TextElements.GetSolutionGuid(tmpkey)
                            If tmsolg <> "" Then
                                Dim tmsolid As Int64 = Portal.GetItemIDbyGUID(tmsolg)
                                If tmsolid <> 0 Then
                                    tmpkey = "SQLTemplate." & Portal.Cache.GetItemTextMedium(tmsolid) & "." & tmpkey.Substring("SqlTemplate.".Length)
                                End If
                            End If
                        End If
                        ' Replacements with no text element key are not offered.
                        If tmpkey <> "" Then
                            tmpl(tmpkey) = sr.Key
                        End If
                    Loop
                End Using
                For Each en As DictionaryEntry In tmpl
                    ' The inserted text uses the replacement's original key, not the display key.
                    ispc.Add(CStr(en.Key), , "[{" & CStr(en.Value) & "}]")
                Next

            End If
        End Sub

        Friend Function CreateBrowseItem() As BrowseItem

            Return CType(CreateItem("69e7b477-dc09-4bd8-bbbc-05415285fd46"), BrowseItem)

        End Function

        Friend Function CreateBrowseMultiSelectItem() As BrowseMultiSelectItem

            Return CType(CreateItem("e476c4eb-e10c-4000-9844-a56eabca5a9d"), BrowseMultiSelectItem)

        End Function

        ''' <summary>
        ''' Creates a New BusinessItem of the SolutionItem referenced by GUID, returns the new Business item. 
        ''' This is the Prefered way of Creating BusinessItem at server side. 
        ''' If the current user has no right to create or read the solution item, a BW2Exception will be thrown.
        ''' Creates a business Item based on the on the business Object referenced by GUID
        ''' </summary>
        ''' <param name="GUID">The id of the solution item to create</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' </remarks>
        Public Function CreateItem(ByVal GUID As String, Optional SuppressSubrequests As Boolean = False) As BusinessItem

            Return CreateItem(GUID, Nothing, False, Nothing, Nothing, SuppressSubrequests)

        End Function

        Public Function CreateTypedItem(Of T As BusinessItem)(ByVal GUID As String, Optional SuppressSubrequests As Boolean = False) As T

            Dim item As BusinessItem = CreateItem(GUID, SuppressSubrequests)

            ' An unresolvable GUID yields Nothing rather than an exception.
            If item Is Nothing Then Return Nothing
            Dim ret As T = TryCast(item, T)

            If ret Is Nothing Then
                ' The item is closed before throwing, so a wrong-typed item is not left open.
                CloseItemIfOpen(item)
                Throw New InvalidCastException($"Cannot convert {item.GetType().FullName} to {GetType(T).FullName}")
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Creates a New BusinessItem of the SolutionItem referenced by GUID, returns the new Business item. 
        ''' This is the Prefered way of Creating BusinessItem at server side. 
        ''' If the current user has no right to create or read the solution item, a BW2Exception will be thrown.
        ''' Creates a business Item based on the based on the business Object referenced by GUID
        ''' </summary>
        ''' <param name="GUID">The id of the solution item to create</param>
        ''' <param name="context">An item creation context. </param>
        ''' <returns></returns>
        ''' <remarks>
        ''' </remarks>
        Public Function CreateItem(ByVal GUID As String, ByVal context As IBusinessItemConstructionContext, Optional SuppressSubrequests As Boolean = False) As BusinessItem

            Return CreateItem(GUID, Nothing, False, Nothing, Nothing, SuppressSubrequests, context)

        End Function
        Friend Function CreateItem(ByVal GUID As String, ByVal CopyTable As Table, Optional ByVal DoCopy As Boolean = False, Optional ByVal ActionDefaultValues As Table = Nothing, Optional ByVal dbs As DBScript = Nothing, Optional SuppressSubrequests As Boolean = False, Optional ByVal context As IBusinessItemConstructionContext = Nothing) As BusinessItem
            If GUID <> "" Then
                ' The GUID is lowercased with the invariant culture before lookup, so callers may
                ' pass any case.
                GUID = GUID.ToLower(CultureInfo.InvariantCulture)
                Dim br As Infos.IBrowseable
                br = Me.Portal.ConfigurationInfo.GetBrowseInfo(GUID)

                ' An empty GUID returns Nothing, but a GUID unknown to the configuration throws.
                If br Is Nothing Then Throw New Exception("unknown GUID !")

                If TypeOf br Is BusinessObjectInfo Then
                    Return CreateItem(br.ID, CopyTable, DoCopy, ActionDefaultValues, dbs, SuppressSubrequests, , context)
                ElseIf TypeOf br Is BusinessObjectGroupInfo Then
                    Dim bo_id As Int64

                    ' For a group, BrowseBOFromCG picks the business object. If it returns 0, the
                    ' method returns Nothing. Browseable kinds other than objects and groups also
                    ' return Nothing.
                    bo_id = BrowseBOFromCG(CType(br, BusinessObjectGroupInfo))
                    If bo_id <> 0 Then
                        Return CreateItem(bo_id, CopyTable, DoCopy, ActionDefaultValues, dbs, SuppressSubrequests, , context)
                    End If
                End If
            End If
            Return Nothing
        End Function

#Region "Copy item"
        <CallableAction(CallableActionMode.Interactive)>
        Public Sub CopyItem()
            Dim bi As BusinessItem = Nothing
            Try
                ' Any failure in copying or showing is passed on to the caller. Close is attempted
                ' only to discard a partly created copy.
                bi = Copy()
                bi.Show()
            Catch ex As Exception
                Try
                    If bi IsNot Nothing Then bi.Close()
                Catch

                End Try
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Creates a copy of the current item. The item is not promted to the UI, but instantially created on database 
        ''' under the assigned item GUID or with an empty GUID.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreateItemCopy() As BusinessItem
            Dim t As Table
            t = WriteStraightToTable()
            Try
                ' The current values are taken as a one-row table and passed with DoCopy set, so
                ' the new item is filled from them.
                CreateItemCopy = CreateItem(m_BusinessObjectInfo.GUID, t, True)

            Catch ex As Exception
                Throw New BW2Global.BW2Exception("unable to copy: " & ex.Message)
            End Try

            Try
                ' OnCopy failures are traced and do not undo the copy.
                CreateItemCopy.CallOnCopy(Me)
            Catch ex As Exception
                m_Portal.m_Trace.BW2Trace(ex, Me)
            End Try
        End Function
        Public Function CreateItemCopy(ByVal OverrideValues As Hashtable) As BusinessItem
            Dim t As Table
            t = WriteStraightToTable()
            ' Override values replace the snapshot's row 0 before the copy is created. A key with
            ' no matching column is passed to SetValue as given.
            For Each ken As DictionaryEntry In OverrideValues
                t.SetValue(0, CStr(ken.Key), ken.Value)
            Next
            Try
                CreateItemCopy = CreateItem(m_BusinessObjectInfo.GUID, t, True)

            Catch ex As Exception
                Throw New BW2Global.BW2Exception("unable to copy: " & ex.Message)
            End Try

            Try
                CreateItemCopy.CallOnCopy(Me)
            Catch ex As Exception
                m_Portal.m_Trace.BW2Trace(ex, Me)
            End Try
        End Function

        Public Function Copy(Optional ByVal dbs As DBScript = Nothing) As BusinessItem
            Dim t As Table
            t = WriteStraightToTable()
            Try
                Copy = CreateItem(m_BusinessObjectInfo.GUID, t, True, Nothing, dbs)

            Catch ex As Exception
                Throw New Exception("unable to copy: " & ex.Message)
            End Try
            ' Only items with a Code property get the "CopyOf" caption prefixed, so the copy's
            ' code differs from the source's.
            If Copy.Properties.Exists("Code") Then
                Copy.Properties("Code").Value = GetCaptionByKey("CopyOf") & " " & CType(Copy.Properties("Code").Value, String)
            End If
            Try
                Copy.CallOnCopy(Me)
            Catch ex As Exception
                m_Portal.m_Trace.BW2Trace(ex, Me)
            End Try
            ' Copy saves the new item, after OnCopy has run, so changes made in OnCopy are saved
            ' too.
            Copy.Save()

        End Function

        Friend Sub CallOnCopy(ByVal FromItem As BusinessItem)
            OnCopy(FromItem)
        End Sub
        Protected Overridable Sub OnCopy(ByVal FromItem As BusinessItem)

        End Sub
#End Region

        Friend Sub FillFromTable(ByVal tbProps As Table, ByVal ix As Int32)
            Dim bpl As New ArrayList
            Dim idl As New ArrayList
            Dim i As Int32
            Dim pn As String
            Dim row As Hashtable = New Hashtable
            Dim ka As Boolean
            Dim bp As BusinessProperty
            Dim bl As String
            For i = 0 To tbProps.Columns.Count - 1
                pn = tbProps.Columns.Column(i).Name
                ' Only columns matching a non-managed property are copied; "item_" and "stream_"
                ' columns are skipped in any letter case, so system and stream fields are never
                ' filled from a table.
                If Properties.Exists(pn) AndAlso Not Properties(pn).IsManaged AndAlso Not pn.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) AndAlso Not pn.StartsWith("stream_", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim val As Object
                    val = tbProps.GetValue(ix, i)
                    ka = False
                    Select Case Properties(pn).DataType
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                            Try
                                val = CType(val, Boolean)
                            Catch
                                val = False
                            End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary, BusinessProperty.BusinessPropertyDataTypeEnum.tBytes
                            Try
                                val = CType(val, Byte())
                            Catch
                                val = False
                            End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor
                            Try
                                ' Colors are stored as four comma-separated integers in alpha,
                                ' red, green, blue order: "255,0,128,64" gives alpha 255, red 0,
                                ' green 128, blue 64. Any parse failure or fewer than four parts
                                ' gives an empty Color.
                                Dim csp As String() = Split(CType(val, String), ",")
                                val = Color.FromArgb(CInt(csp(0)), CInt(csp(1)), CInt(csp(2)), CInt(csp(3)))
                            Catch
                                val = New Color
                            End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                            Try
                                val = CType(val, Date)
                            Catch
                                val = New Date
                            End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                            Try
                                ' Decimal properties are filled as Double. An unconvertible value
                                ' becomes 0.
                                val = CType(val, Double)
                            Catch
                                val = 0
                            End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                            Try
                                val = CType(val, String)
                            Catch
                                val = ""
                            End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
                            ' An ID column stored as text holds a GUID, not an ID. It is queued in
                            ' bpl/idl and resolved after the loop in one query. ID columns of any
                            ' other type pass their value through unchanged.
                            If tbProps.Columns.Column(i).DataType = OblaTec.BW2Global.DataTypeEnum.tString Then
                                Dim tv As String
                                Try
                                    tv = CType(val, String)
                                Catch
                                    tv = ""
                                End Try
                                If tv = "" Then
                                    val = CLng(0)
                                Else
                                    ' row is only used to collect the distinct GUIDs. bpl and idl
                                    ' keep one entry per property, so two properties with the same
                                    ' GUID are both resolved.
                                    row(tv) = Properties(pn)
                                    bpl.Add(Properties(pn))
                                    idl.Add(tv)

                                    ' ka marks the property as deferred so the direct assignment
                                    ' below skips it.
                                    ka = True
                                End If
                            End If
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                            Try
                                val = CType(val, Int64)
                            Catch
                                val = 0
                            End Try
                    End Select
                    If Not ka Then
                        ' m_OnFill brackets the assignment so the property knows the value comes
                        ' from a fill. m_Changed is set afterwards so the value still counts as
                        ' changed.
                        Properties(pn).m_OnFill = True
                        Properties(pn).Value = val
                        Properties(pn).m_OnFill = False
                        Properties(pn).m_Changed = True
                    End If
                End If
            Next
            If row.Count > 0 Then
                Dim tr As Hashtable = New Hashtable
                Dim his As IDictionaryEnumerator = row.GetEnumerator
                Do While his.MoveNext
                    Dim hi As DictionaryEntry = his.Current
                    ' GUIDs are trimmed and deduplicated before building the IN list, and single
                    ' quotes are doubled so a value cannot end the SQL string literal. For
                    ' example, two keys "abc" and " abc" yield just 'abc'.
                    If Not tr.ContainsKey(CType(hi.Key, String).Trim) Then
                        tr.Add(CType(hi.Key, String).Trim, CType(hi.Key, String).Trim)
                        If bl = "" Then
                            bl = "'" & CType(hi.Key, String).Trim.Replace("'", "''") & "'"
                        Else
                            bl = bl & ", '" & CType(hi.Key, String).Trim.Replace("'", "''") & "'"
                        End If
                    End If
                Loop

                If tr.Count > 0 Then
                    Dim q As String = "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_Guid IN ( " & bl & " )"
                    Dim tb As Table = GetTable(q)
                    Dim ths As New Hashtable
                    For i = 0 To tb.RowCount - 1
                        ' Keys are lowercased and trimmed so the lookup below matches regardless
                        ' of the GUID's case or padding in the source table.
                        ths.Add(CType(tb.GetValue(i, "Item_Guid"), String).ToLower(CultureInfo.InvariantCulture).Trim, CType(tb.GetValue(i, "Item_ID"), Long))
                    Next
                    For i = 0 To bpl.Count - 1
                        bp = CType(bpl(i), BusinessProperty)
                        Dim nuuid As String = CType(idl(i), String)
                        If ths.ContainsKey(nuuid.Trim.ToLower(CultureInfo.InvariantCulture)) Then
                            bp.m_OnFill = True
                            bp.Value = CLng(ths(nuuid.Trim.ToLower(CultureInfo.InvariantCulture)))
                            bp.m_OnFill = False
                            bp.m_Changed = True
                        Else
                            bp.m_OnFill = True
                            bp.Value = 0
                            bp.m_OnFill = False
                            bp.m_Changed = True
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns an empty Business Item setup to work with the BusinessObject Based on the Business Object referenced by GUID. 
        ''' Explicit_Show is needed, item will not show and no properties be set yet. The purpose is to allow to set item properties 
        ''' before the forms are created and shown
        ''' </summary>
        ''' <param name="GUID">GUID of the Business Object to be used for creation of the item</param>
        ''' <returns></returns>
        ''' <remarks> See NewItem, Show</remarks>
        Public Function CreateItem(ByVal GUID As String, ByVal dbs As OblaTec.BW2Browser.Database.DBScript, Optional SuppressSubrequests As Boolean = False) As BusinessItem
            Return CreateItem(GUID, Nothing, False, Nothing, dbs, SuppressSubrequests)
        End Function

        ''' <summary>
        ''' Creates a new item of the business object referenced by GUID, using the given action default values.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreateItem(ByVal GUID As String, ActionDefaultValues As Table, dbs As DBScript) As BusinessItem
            ' CopyTable is Nothing here, so only the action default values seed the new item.
            Return CreateItem(GUID, Nothing,, ActionDefaultValues, dbs)
        End Function

    End Class

End Namespace
