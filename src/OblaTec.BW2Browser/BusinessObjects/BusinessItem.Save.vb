' Saves and closes a business item through two families of methods. Save and SaveAndClose open
' their own DBScript, execute it, and route failures to HandleExceptionInSave. The ToDBScript
' variants only add work to a script the caller supplies, and they refuse interactive items. Every
' save path runs the same gate in the same order: the BeforeCheckSave event, CallOnBeforeSave,
' optionally CheckDataComplete, then a modification test that skips writing for stored, unchanged
' items. The closing paths then clear m_ClassGUID (an empty value is treated as closed), detach
' the "Item" menu handlers, save the unique id, raise Closed, call OnDispose and dispose the item.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports Nortavex.ObjectModel

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements IDisposable, OblaTec.BW2Browser.Forms.IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

        ''' <summary>
        ''' Returns False without tearing down when a modal item is open, a closing handler cancels,
        ''' the write of a reserved item fails, or Hide throws. Otherwise it runs the full teardown
        ''' and returns True. When m_ClassGUID is already empty, the cancellable block is skipped
        ''' and only the teardown runs.
        ''' </summary>
        Public Function Close() As Boolean Implements IControlDataProvider.Close
            If Me.IsClosed Then Return True

            If Me.m_ClassGUID <> "" Then

                'abbrechen wenn modales Formular
                If TypeOf Me.Host Is Forms.ExtendedFormHost AndAlso CType(Me.Host, Forms.ExtendedFormHost).m_ModalItems.Count > 0 Then Return False

                Dim Cancel As Boolean
                ' A closing handler that sets Cancel aborts the close before anything has been
                ' changed.
                Me.OnCloseWithRaisingClosingEvent(Cancel)
                If Cancel Then Return False

                ' m_Closing stays True only while the lock-time write runs. The Finally resets it
                ' even when the inner Catch returns False.
                Me.m_Closing = True
                Try
                    If Not TypeOf Me Is LoginItem Then
                        ' Only a reserved item that is not deleted is written on close. LoginItem
                        ' never writes here.
                        If Not m_Deleted AndAlso Me.m_Reserved Then 'Sichern falls nicht bereits gelöscht
                            Using DBScript As New DBScript(Me, True)
                                Try
                                    ' CloseInternal only queues statements. They run, together
                                    ' with the commit of all open transactions, on Execute, so the
                                    ' queuing must come first.
                                    Me.CloseInternal(DBScript)
                                    DBScript.AddCommitAllTransactionsOnExecute()
                                    DBScript.Execute()
                                Catch ex As Exception
                                    ' On failure the item stays open with m_ClassGUID intact, so
                                    ' the user can try closing again.
                                    Me.m_Portal.m_Trace.BW2Trace(ex, Me)
                                    Return False
                                End Try
                            End Using
                        End If
                    End If
                    ' Reached only when the write succeeded or no write was needed. From here on
                    ' the item counts as closed.
                    Me.m_ClassGUID = ""

                Finally
                    Me.m_Closing = False
                End Try

                If Not Me.Host Is Nothing Then 'Muss outside von Try stehen
                    Try
                        ' If Hide throws, Close returns False after m_ClassGUID was already
                        ' cleared. A later Close call then no longer enters the cancellable block
                        ' above.
                        Me.Hide()
                    Catch
                        Return False
                    End Try
                End If
            End If

            Try
                ' Each removal is inside one Try. A failing lookup of the "Item" menu skips the
                ' remaining removals but is only traced, so the teardown continues.
                RemoveHandler Me.m_Menus.Item("Item").OnClick, AddressOf Me.MenusClickHandler
                RemoveHandler Me.m_Menus.Item("Item").OnAdditionalButtonClicked, AddressOf Me.MenusAdditionalButtonClicked
                RemoveHandler Me.m_Menus.Item("Item").OnMenuItemAutoComplete, AddressOf MenuItemAutoComplete
            Catch ex As Exception
                Me.Portal.Trace.BW2Trace(ex, Me)
            End Try

            Try
                ' SaveUniqueId and the Closed event share one Try, so if SaveUniqueId throws,
                ' Closed is not raised.
                Me.SaveUniqueId()
                RaiseEvent Closed(Me)
            Catch ex As Exception
                Me.Portal.Trace.BW2Trace(ex, Me)
            End Try

            If Not TypeOf Me Is LoginItem Then
                Me.m_Triggers.Dispose()
            End If
            Try
                Me.OnDispose()
            Catch ex As Exception
                Me.Portal.Trace.BW2Trace(ex, Me)
            End Try

            ' Runs after OnDispose but before Dispose, so the settings are still reachable when
            ' they are written.
            Me.WriteUserSettings()

            Me.Dispose()

            Return True
        End Function

        Friend Sub WriteUserSettings()
            ' Writes the user settings at most once per item. An item with an invalid definition
            ' never sets the flag, so nothing is written for it. When m_UserSettings was never
            ' created, the flag is still set, and settings created later are not written by this
            ' method.
            If Me.InvalidDefinition = False AndAlso Me.m_UserSettingsWritten = False Then
                If Not Me.m_UserSettings Is Nothing Then
                    Me.UserSettings.Write()
                End If
                Me.m_UserSettingsWritten = True
            End If
        End Sub
        Private Sub IControlDataProvider_WriteUserSettings() Implements IControlDataProvider.WriteUserSettings
            ' Explicit interface member that forwards to the Friend method, so the once-only flag
            ' applies to both callers.
            WriteUserSettings()
        End Sub

        Public Function CloseToDBScript(ByVal dbs As DBScript) As Boolean
            ' Non-interactive close that adds its work to the caller's script instead of executing
            ' it. Every refusal throws BW2CancelledException instead of returning False. A
            ' non-login item that is already closed returns True at once. Unlike Close, this
            ' method never writes user settings and never executes dbs.
            If Not TypeOf Me Is LoginItem AndAlso Me.m_ClassGUID = "" Then Return True

            If m_Deleted Then
                Throw New BW2CancelledException("item has been deleted")
            End If

            If Not m_Host Is Nothing Then
                Throw New BW2CancelledException("cannot close interactive items with CloseToDBScript")
            End If

            Dim Cancel As Boolean
            Me.OnCloseWithRaisingClosingEvent(Cancel)
            If Cancel Then Throw New BW2CancelledException("Operation cancelled by OnClose")

            ' Unlike Close, LoginItem is not excluded here, so a reserved LoginItem also runs
            ' CloseInternal on dbs.
            If Me.m_Reserved Then
                CloseInternal(dbs)
            End If
            Me.m_ClassGUID = ""

            ' Failures while detaching the menu handlers are ignored without tracing.
            Try
                RemoveHandler Me.m_Menus.Item("Item").OnClick, AddressOf Me.MenusClickHandler
                RemoveHandler Me.m_Menus.Item("Item").OnAdditionalButtonClicked, AddressOf Me.MenusAdditionalButtonClicked
                RemoveHandler Me.m_Menus.Item("Item").OnMenuItemAutoComplete, AddressOf MenuItemAutoComplete
            Catch
                'nix
            End Try


            Try
                Me.SaveUniqueId()
                RaiseEvent Closed(Me)
            Catch ex As Exception
                Me.m_Portal.m_Trace.BW2Trace(ex, Me)
            End Try

            If Not TypeOf Me Is LoginItem Then
                Me.m_Triggers.Dispose()
            End If

            Try
                Me.OnDispose()
            Catch ex As Exception
                Me.m_Portal.m_Trace.BW2Trace(ex, Me)
            End Try

            Me.Dispose()

            Return True
        End Function

        Default Public Property InvalidProperty(ByVal p As BusinessProperty) As String
            Get
                ' Returns the validation message stored for p. Concatenating with "" turns a
                ' missing entry (Nothing) into an empty string.
                Return CType(m_InvalidProperties(p), String) & ""
            End Get
            Set(ByVal value As String)
                ' A non-empty value flags p and an empty value clears it. The hashtable holds the
                ' messages and the list holds the order in which properties were flagged.
                If value <> "" Then
                    ' Remove-then-add keeps p in the list once and moves it to the end. Flagging p
                    ' twice with "Required" leaves a single entry, now last.
                    m_InvalidProperyList.Remove(p)
                    m_InvalidProperties(p) = value & ""
                    m_InvalidProperyList.Add(p)
                    ' On screen, the message goes to the property's input control when one exists.
                    ' Otherwise it becomes a host history entry whose key, "BW2Property_" plus the
                    ' property name, is the same key the clearing branch removes.
                    If Me.Visible Then
                        Dim c As Forms.Control = p.FindControl()
                        If Not c Is Nothing AndAlso TypeOf c Is Controls.InputControl Then
                            CType(c, Controls.InputControl).UpdateInvalidValue()
                        Else
                            Me.Host.AddHistoryEntry("BW2Property_" & p.Name, GetCaptionByKey(value), "msgbox1", 0, "", False, 0, 0)
                        End If
                    End If
                Else
                    m_InvalidProperties.Remove(p)
                    m_InvalidProperyList.Remove(p)
                    ' Clearing always removes the history entry, whichever way the message was
                    ' shown, and then refreshes the input control if there is one.
                    If Me.Visible Then
                        Me.Host.RemoveHistoryEntry("BW2Property_" & p.Name)
                        Dim c As Forms.Control = p.FindControl()
                        If Not c Is Nothing AndAlso TypeOf c Is Controls.InputControl Then CType(c, Controls.InputControl).UpdateInvalidValue()
                    End If
                End If
            End Set
        End Property

        Protected Sub RaiseBW2GlobalEvent(ByVal name As String, ByVal ParamArray args As Object())
            ' Builds a global event from name/value pairs. For ("DBScript", dbs,
            ' "PropertyResolver", r), CustomData gets two entries keyed "DBScript" and
            ' "PropertyResolver". Without a Portal nothing is raised, and the argument count is
            ' not checked.
            If Not Portal Is Nothing Then
                Dim ev As New BW2GlobalEvent(name, Me)
                ' An odd count leaves a name without a value, so it is rejected before any pair is
                ' read.
                If args.Length Mod 2 = 1 Then Throw New ArgumentException("Argument count mismatch", "args")
                For i = 0 To args.GetUpperBound(0) Step 2
                    ev.CustomData(CStr(args(i))) = args(i + 1)
                Next
                ev.Raise()
            End If
        End Sub

        Protected Function ResolvedID(ByVal dbs As DBScript) As String
            ' An item with ID 0 is not stored yet, so its ID is looked up by GUID through dbs. A
            ' stored item returns its own ID converted to a string.
            If Me.ID = 0 Then Return ResolveID.FromGuid(dbs, Me.GUID)
            Return Me.ID
        End Function

        Protected Friend Overridable Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
            ' Base behaviour only publishes the script and resolver as a global event. An override
            ' that does not call the base suppresses that event.
            RaiseBW2GlobalEvent("OnSaveInternal", "DBScript", dbs, "PropertyResolver", propertyResolver)
        End Sub

#Region "Save()"

        Public Function Save() As Boolean
            ' Public entry to the private Save with NoBackup set to False and no additional
            ' script.
            Return Save(False)
        End Function

        Public Function Save(ByVal AdditionalDBScript As DBScript) As Boolean
            Return Save(False, AdditionalDBScript)
        End Function

        Public Function SaveAndClose() As Boolean
            ' Interactive save-and-close. Edit mode, a closed item, a deleted item and a cancel
            ' from BeforeCheckSave or CallOnBeforeSave all throw. A modal item, a cancelled close,
            ' a second failed deactivation, a failed Hide, or a save error the user accepts in the
            ' prompt all return False.
            If Not Me.Host Is Nothing AndAlso Me.Host.Editmode Then Throw New BW2Exception("cannot save in Editmode")

            If Me.m_Properties Is Nothing Then Return False
            If Not TypeOf Me Is LoginItem AndAlso Me.m_ClassGUID = "" Then Throw New Exception("item already has been closed")

            'abbrechen wenn modales Formular
            If TypeOf m_Host Is Forms.ExtendedFormHost AndAlso CType(m_Host, Forms.ExtendedFormHost).m_ModalItems.Count > 0 Then Return False

            If TypeOf Me Is LoginItem Then
                ' LoginItem has nothing to save, so it only closes.
                Return Me.Close()
            End If

            If m_Deleted Then
                Throw New Exception("item has been deleted")
            End If

            If Not Me.m_Host Is Nothing Then
                Try
                    ' Deactivation happens before BeforeCheckSave and the modification checks, so
                    ' these see the state left after deactivation.
                    Me.m_Host.DeActivateChain()
                Catch ex As Exception
                    Throw New BW2Exception("unable to deactivate activecontrol", ex)
                End Try
            End If

            If Me.m_Properties Is Nothing Then Return False

            ' ID 0 means the item has never been stored. The value is captured before SaveInternal
            ' runs, so m_IsJustCreated reflects the state at the start of this call.
            Dim IsNewItem As Boolean = Me.m_ID = 0
            Dim Cancel As Boolean
            RaiseEvent BeforeCheckSave(Me, Cancel)

            If Cancel Then Throw New Exception("Operation cancelled")

            Me.CallOnBeforeSave(Cancel)
            If Cancel Then Throw New Exception("Operation cancelled")

            ' In this path the completeness check always runs. Only the ToDBScript variants can
            ' skip it.
            Me.CheckDataComplete()

            ' A stored item (for example m_ID 42) with no modified properties or controls and
            ' ForceSave off is just closed, which writes only if it is reserved. A new item with
            ' ID 0 is always saved, even when unchanged.
            If Not Me.HasModifiedProperties() AndAlso Not Me.HasModifiedControls() AndAlso Not Me.ForceSave AndAlso Me.m_ID <> 0 Then
                Return Me.Close()
            End If

            Try
                Me.OnCloseWithRaisingClosingEvent(Cancel)
            Catch ex As Exception
                Me.m_Portal.m_Trace.BW2Trace(ex, Me)
                Throw
            End Try
            If Cancel Then Return False

            Try
                If Not Me.m_Host Is Nothing Then
                    Try
                        ' This second deactivation returns False on failure instead of throwing.
                        ' The outer Catch only traces and rethrows what escapes the inner block.
                        Me.m_Host.DeActivateChain()
                    Catch
                        Return False
                    End Try
                End If
            Catch ex As Exception
                Me.m_Portal.m_Trace.BW2Trace(ex, Me)
                Throw
            End Try

            Dim App As Application = Me.Application
            App.Hourglass()
            Dim exceptionInSave As Exception = Nothing
            ' On the success path m_Closing is not reset here. It is reset only when SaveInternal
            ' throws.
            Me.m_Closing = True
            Try
                'Main INSERT/Update
                If Me.BusinessObject.Tables <> "" Then
                    Using DBScript As New DBScript(Me, True)
                        Try
                            ' The True argument to SaveInternal is used only by the closing save
                            ' paths. The plain Save path passes False.
                            Me.SaveInternal(DBScript, True, False, Nothing)
                        Catch ex As Exception
                            Me.m_Closing = False
                            If Not Me.Portal Is Nothing Then
                                Me.Portal.Trace.BW2Trace(ex, Me)
                            End If
                            If Me.Silent Then 'Im Hintergrund dürfen wir nicht einfach schlucken, weil der User so kein Feedback hat!
                                Throw
                            Else
                                ' In interactive mode the error is kept and handled after the
                                ' Finally, so the hourglass has ended before any prompt appears.
                                exceptionInSave = ex
                            End If
                        End Try
                    End Using
                End If
            Finally
                App.EndHourglass()
            End Try

            If exceptionInSave Is Nothing Then
                '++++++++++++++++++++++++++ Ende Eigentlicher Save
                If IsNewItem Then
                    ' Set only after a save without errors. If the business object has no tables,
                    ' no write happens and the item still counts as saved.
                    Me.m_IsJustCreated = True
                End If

                'FOLGENDE 3 Aktionen können nicht zu Standard-Save gehören, sondern müssen direkt
                'innerhalb der saveInternal-Methode ausgeführt werden.
                'Deswegen bei SaveInternal raiseEvent aufrufen und hier die Folgeaktionen ausführen.

                'AfterSave-Event schicken 
                Try
                    ' AfterSave runs while m_ClassGUID is still set, so its handlers see an open
                    ' item. Their errors are traced and do not stop the close.
                    RaiseEvent AfterSave(Me)
                Catch ex As Exception
                    If Not Me.Portal Is Nothing Then
                        Me.Portal.m_Trace.BW2Trace(ex, Me)
                    End If
                End Try

                ' The item is marked closed only after AfterSave, and before the application-wide
                ' save notification.
                Me.m_ClassGUID = ""

                Try
                    Me.Application.RaiseItemSave(Me)
                Catch ex As Exception
                    If Not Me.Portal Is Nothing Then
                        Me.Portal.m_Trace.BW2Trace(ex, Me)
                    End If
                End Try

                If Not m_Host Is Nothing Then
                    Try
                        Me.Hide()
                    Catch
                        ' A failing Hide returns False after the data was saved and the item was
                        ' marked closed. The rest of the teardown is skipped.
                        Return False
                    End Try
                End If

                Try
                    RemoveHandler Me.m_Menus.Item("Item").OnClick, AddressOf Me.MenusClickHandler
                    RemoveHandler Me.m_Menus.Item("Item").OnAdditionalButtonClicked, AddressOf Me.MenusAdditionalButtonClicked
                    RemoveHandler Me.m_Menus.Item("Item").OnMenuItemAutoComplete, AddressOf Me.MenuItemAutoComplete
                Catch
                    'nothing?!
                End Try

                Me.SaveUniqueId()

                RaiseEvent Closed(Me)
                Try
                    ' Unlike Close, errors from OnDispose are swallowed here without tracing.
                    Me.OnDispose()
                Catch
                End Try

                Me.WriteUserSettings()

                Me.Dispose()

                Return True
            Else
                ' HandleExceptionInSave either throws or returns after the user accepts the
                ' prompt. In the second case the item stays open with m_ClassGUID set, and False
                ' is returned.
                Me.HandleExceptionInSave(exceptionInSave)
                Return False
            End If
        End Function

        <CallableAction(CallableActionMode.Interactive)> _
        Public Sub SaveAndNew()
            ' The business object GUID and the parent are read first, because SaveAndClose
            ' disposes this item. The new item goes under the same parent, or under the current
            ' instance when the parent is missing or closed.
            Dim BOGUID As String = Me.BusinessObject.GUID
            Dim ItemParent As BusinessItem = Me.Parent
            If Me.SaveAndClose Then
                Dim NewItem As BusinessItem
                If ItemParent Is Nothing OrElse ItemParent.IsClosed = True Then
                    NewItem = Portal.CurrentInstance.CreateItem(BOGUID, False)
                Else
                    NewItem = ItemParent.CreateItem(BOGUID, False)
                End If
                NewItem.Show()
            End If
        End Sub

        Public Sub Unlock()
            ' Refuses to unlock while changes are pending. An item that is not reserved is left
            ' alone.
            If Me.NeedsSave Then
                Throw New BW2Exception("Object needs save before unlock!")
            End If

            If Not Me.Reserved Then Exit Sub

            Using DBScript As DBScript = Me.Portal.CreateDBScript()
                DBScript.AddCommitAllTransactionsOnExecute()
                DBScript.AddBeginTransaction()
                ' Deletes only the lock row of this item held by this session, so locks held by
                ' other sessions stay.
                DBScript.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Item_ID=" & Me.ID & " AND ItemLock_Session_Guid='" & Me.Portal.SessionGuid & "'")
                If Me.BusinessObject.AllowServerEventsLockUnlock Then
                    ' AllowServerEventsLockUnlock chooses between the server-wide unlock event and
                    ' the local one. &H7FFFFFFFFFFFFFFFL is Long.MaxValue.
                    Me.PostServerEvent(DBScript, ServerEventEnum.UnlockEvent, Me.Portal.User.ID, &H7FFFFFFFFFFFFFFFL, "")
                Else
                    Me.PostLocalServerEvent(DBScript, ServerEventEnum.UnlockEvent, Me.Portal.User.ID, &H7FFFFFFFFFFFFFFFL, "")
                End If
                DBScript.Execute()
            End Using
            ' Cleared only after Execute returns, so an exception from Execute leaves the item
            ' marked reserved.
            Me.m_Reserved = False
        End Sub

        ''' <summary>
        ''' Saves and unlocks the item.
        ''' </summary>
        ''' <returns>True if everything worked, false if the save was aborted e.g because of some OnSave="cancel" .</returns>
        ''' <remarks></remarks>
        Public Function SaveAndUnlock() As Boolean
            ' Save throws on cancellation and on most errors. A False return comes from a save
            ' error the user accepted in the prompt. Unlock runs only after a successful save, and
            ' it still throws if NeedsSave is true.
            If Me.Save() Then
                Me.Unlock()
                Return True
            Else
                Return False
            End If
        End Function

        <CallableAction(CallableActionMode.Interactive)> _
        Public Overridable Sub SaveAndClone()
            Dim BOGUID As String = Me.BusinessObject.GUID
            Dim ItemParent As BusinessItem = Me.Parent
            If ItemParent Is Nothing OrElse ItemParent.IsClosed = True Then
                ItemParent = Me.Application.StartItem
            End If
            ' The item is saved but stays open, then CopyItem runs on the saved state, and only
            ' then is the original closed.
            If Me.Save Then
                Me.CopyItem()
                Me.Close()
            End If
        End Sub


        Public Function SaveAndCloseToDBScript(ByVal dbs As DBScript, Optional ByVal IgnoreRequiredValues As Boolean = False) As Boolean
            ' Non-interactive save-and-close into the caller's script. Visibility, deletion and
            ' cancellation all throw. IgnoreRequiredValues skips CheckDataComplete. No
            ' RaiseItemSave, Hide or WriteUserSettings happens here, and this method does not
            ' execute dbs itself.
            If Me.Visible Then Throw New BW2CancelledException("cannot save interactive business items to dbscript")
            If m_Deleted Then Throw New BW2CancelledException("item has been deleted")
            If TypeOf Me Is LoginItem Then Return Me.CloseToDBScript(dbs)

            Dim IsNewItem As Boolean = Me.m_ID = 0
            Dim Cancel As Boolean
            RaiseEvent BeforeCheckSave(Me, Cancel)

            If Cancel Then Throw New Exception("Operation cancelled")

            Me.CallOnBeforeSave(Cancel)
            If Cancel Then Throw New Exception("Operation cancelled")

            If Not IgnoreRequiredValues Then
                Me.CheckDataComplete()
            End If

            ' Unlike Save, only modified properties count here, not modified controls. A stored,
            ' unchanged item is handed to CloseToDBScript.
            If Not Me.HasModifiedProperties() AndAlso Not Me.ForceSave AndAlso Me.m_ID <> 0 Then
                Return Me.CloseToDBScript(dbs)
            End If

            Try
                Me.OnCloseWithRaisingClosingEvent(Cancel)
            Catch ex As Exception
                Me.m_Portal.m_Trace.BW2Trace(ex, Me)
                Throw
            End Try
            ' Cancelling from the closing event throws here, where SaveAndClose returns False.
            If Cancel Then Throw New BW2CancelledException("Operation cancelled by OnClose")

            ' Both True flags mark a closing save into a caller-owned script. AfterSave below is
            ' raised after this call, independently of when the caller executes dbs.
            Me.SaveInternal(dbs, True, True, Nothing)

            If IsNewItem Then
                Me.m_IsJustCreated = True
            End If

            Try
                RaiseEvent AfterSave(Me)
            Catch ex As Exception
                Me.Portal.m_Trace.BW2Trace(ex, Me)
            End Try

            Me.m_ClassGUID = ""

            Try
                RemoveHandler Me.m_Menus.Item("Item").OnClick, AddressOf Me.MenusClickHandler
                RemoveHandler Me.m_Menus.Item("Item").OnAdditionalButtonClicked, AddressOf Me.MenusAdditionalButtonClicked
                RemoveHandler Me.m_Menus.Item("Item").OnMenuItemAutoComplete, AddressOf Me.MenuItemAutoComplete
            Catch
                'Nothing
            End Try

            Try
                Me.SaveUniqueId()
                RaiseEvent Closed(Me)
            Catch ex As Exception
                Me.Portal.m_Trace.BW2Trace(ex, Me)
            End Try
            Try
                Me.OnDispose()
            Catch ex As Exception
                Me.Portal.m_Trace.BW2Trace(ex, Me)
            End Try

            Me.Dispose()
            Return True
        End Function

        Public Function SaveToDBScript(ByVal dbs As DBScript, Optional ByVal IgnoreRequiredValues As Boolean = False) As Boolean
            ' Adds the save to the caller's script and leaves the item open. Returns False for a
            ' LoginItem, or when a stored item has nothing to save, meaning nothing was added to
            ' dbs.
            If Not Me.Host Is Nothing Then
                Throw New BW2CancelledException("cannot save interactive business items to dbscript")
            End If

            If m_Deleted Then
                Throw New BW2CancelledException("item has been deleted")
            End If

            If TypeOf Me Is LoginItem Then Return False

            Dim IsNewItem As Boolean = Me.m_ID = 0
            Dim Cancel As Boolean
            RaiseEvent BeforeCheckSave(Me, Cancel)

            If Cancel Then Throw New Exception("Operation cancelled")

            Me.CallOnBeforeSave(Cancel)
            If Cancel Then Throw New Exception("Operation cancelled")

            If Not IgnoreRequiredValues Then
                Me.CheckDataComplete()
            End If

            If Not Me.HasModifiedProperties() AndAlso Not Me.ForceSave AndAlso Me.m_ID <> 0 Then
                Return False
            End If

            ' The False closing flag separates this from SaveAndCloseToDBScript. No AfterSave,
            ' item-save event or close follows.
            Me.SaveInternal(dbs, False, True, Nothing)
            If IsNewItem Then
                Me.m_IsJustCreated = True
            End If

            Return True
        End Function

        ''' <summary>
        ''' funktion speichert das Businessitem (in der Datenbank), d.h. AfterSave wird aufgerufen und FT-Einträge werden synchron gemacht. 
        ''' Der Rest ist Savefunktion identisch
        ''' </summary>
        ''' <param name="NoBackup"></param>
        ''' <param name="AdditionalDBScript">The optional AdditionalDBScript is executed if no transaction has happened. Since don't know if some SQL already has been added to the AdditionalDBScript, we need to execute it separatly. In case anything needs to be executed, we can merge the AdditionalDBScript into the original DBScript and execute the AdditionalDBScript in one call. It is not very clean to merge a SQLScript created by another DBScript this way, but within the API, it is more important that the DBScript is flushed than the ID resolving works. Resolving IDs should be done somewhere were they are known or just use DBScripts with OnExecute Events</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Save(ByVal NoBackup As Boolean, Optional ByVal AdditionalDBScript As DBScript = Nothing) As Boolean
            ' Saves and keeps the item open. A stored, unchanged item returns True without a
            ' write, and only the AdditionalDBScript is executed. Dialog-type objects return True
            ' with no write, and their AdditionalDBScript is not executed. After a successful
            ' write the item is treated as reserved, AfterSave and the item-save event fire, and
            ' the actions and toolbar are rebuilt.
            If Not Me.Host Is Nothing AndAlso Me.Host.Editmode Then Throw New BW2Exception("cannot save in Editmode")

            If Me.m_Host Is Nothing = False Then
                Try
                    Me.m_Host.DeActivateChain()
                Catch ex As Exception
                    Throw New BW2Exception("unable to deactivate activecontrol", ex)
                End Try
            End If

            Dim Cancel As Boolean
            Dim IsNewItem As Boolean = Me.m_ID = 0
            RaiseEvent BeforeCheckSave(Me, Cancel)

            If Cancel Then Throw New Exception("Operation cancelled")

            Me.CallOnBeforeSave(Cancel)
            If Cancel Then Throw New Exception("Operation cancelled")

            Me.CheckDataComplete()

            ' For example, with m_ID 7, nothing modified and ForceSave off, only the
            ' AdditionalDBScript runs. This path skips the Dialog check below.
            If Not Me.HasModifiedProperties() AndAlso Not Me.HasModifiedControls() AndAlso Not Me.ForceSave AndAlso Me.m_ID <> 0 Then
                If Not AdditionalDBScript Is Nothing Then
                    AdditionalDBScript.Execute()
                End If
                Return True
            End If

            If Me.BusinessObject.Type = BusinessObjectInfo.ObjectType.Dialog Then Return True

            Dim App As Application = Me.Application
            App.Hourglass()
            Dim exceptionInSave As Exception = Nothing
            Try
                'Main INSERT/Update
                If Me.BusinessObject.Tables <> "" Then
                    Using DBScript As New DBScript(Me, True)
                        ' Adds 10 * 1000 to the script's default timeout for the main write.
                        DBScript.Timeout += 10 * 1000
                        Try
                            ' The additional script is handed to SaveInternal, so it is flushed as
                            ' part of the main save.
                            Me.SaveInternal(DBScript, False, False, AdditionalDBScript)
                        Catch ex As Exception
                            Me.m_Portal.Trace.BW2Trace(ex, Me)
                            If Me.Silent Then 'Im Hintergrund dürfen wir nicht einfach schlucken, weil der User so kein Feedback hat!
                                Throw
                            Else
                                exceptionInSave = ex
                            End If
                        End Try
                    End Using
                End If

            Finally
                App.EndHourglass()
            End Try

            ' Runs on both the success path and the error path, before the error is handled.
            Me.CheckReadOnly()

            If exceptionInSave Is Nothing Then

                '++++++++++++++++++++++++++ Ende Eigentlicher Save
                If IsNewItem Then
                    Me.m_IsJustCreated = True
                End If

                'FOLGENDE 3 Aktionen können nicht zu Standard-Save gehören, sondern müssen direkt
                'innerhalb der saveInternal-Methode ausgeführt werden.
                'Deswegen bei SaveInternal raiseEvent aufrufen und hier die Folgeaktionen ausführen.

                'Damit wir jetzt sichergehen können, dass Save auch bei einem nachträglich eröffneten Item funktioniert setzen wir m_Reserved=true
                Me.m_Reserved = True

                'AfterSave-Event schicken 
                Try
                    ' AfterSave fires only after m_Reserved was set, so its handlers see the item
                    ' as locked by this session.
                    RaiseEvent AfterSave(Me)
                Catch ex As Exception
                    Me.m_Portal.m_Trace.BW2Trace(ex, Me)
                End Try

                'SaveEvent schicken
                Try
                    App.RaiseItemSave(Me)
                Catch ex As Exception
                    Me.m_Portal.m_Trace.BW2Trace(ex, Me)
                End Try

                ' The action list is rebuilt only when it was already built, so an item that never
                ' built it does not build it here.
                If Me.m_Actions.IsInitialized Then
                    Me.m_Actions.Clear()
                    Me.AddActions()
                End If

                Me.UpdateToolBar()

                Return True
            Else
                Me.HandleExceptionInSave(exceptionInSave)
                Return False
            End If
        End Function

        ''' <summary>
        ''' This will invoke the HandleExceptionInSave call for this session
        ''' </summary>
        ''' <param name="exceptionInSave"></param>
        ''' <remarks></remarks>
        Private Sub HandleExceptionInSave(ByVal exceptionInSave As Exception)
            ' throwEx False means rethrow without prompting. Session errors are rethrown at once.
            ' Locked, security and localizable errors are rethrown as they stand. The
            ' mark-carrying SQL exception may be replaced by one with a translated message. In
            ' non-interactive mode every exception is rethrown.
            Dim errorMessage As String = Nothing
            Dim throwEx As Boolean = True

            'If Portal is initialized we should not throw out of the save call.
            If TypeOf exceptionInSave Is SessionException Then
                Throw exceptionInSave
            ElseIf TypeOf exceptionInSave Is BW2ItemIsLockedException Then
                errorMessage = Portal.Translation.GetFieldCurrentCaption("ItemIsLocked", Nothing)
                throwEx = False
            ElseIf TypeOf exceptionInSave Is BW2SecurityException Then
                errorMessage = exceptionInSave.Message
                throwEx = False
            ElseIf TypeOf exceptionInSave Is Nortavex.LocalizableException Then
                'The exceptionInSave will be translated by its own
                throwEx = False
            ElseIf TypeOf exceptionInSave Is PelriVexException Then
                Dim ex As PelriVexException = CType(exceptionInSave, PelriVexException)
                ' A translation registered under the exception's mark takes priority. Otherwise,
                ' for SQL error codes 2601 or 2627, a translation keyed by the quoted "IX_" name
                ' in the message is tried.
                Dim mark As String = CStr(ex.Mark)

                If Portal.Translation.ContainsTranslation(mark, Nothing) Then
                    errorMessage = Portal.Translation.GetFieldCurrentCaption(mark, Nothing)
                ElseIf ex.SqlErrorCode = 2601 OrElse ex.SqlErrorCode = 2627 Then
                    Dim index As Integer = ex.Message.IndexOf("'IX_")

                    If index >= 0 Then
                        index += 1
                        Dim index2 As Integer = ex.Message.IndexOf("'"c, index)

                        If index2 > index Then
                            Dim value As String = ex.Message.Substring(index, index2 - index)

                            If Portal.Translation.ContainsTranslation(value, Nothing) Then
                                errorMessage = Portal.Translation.GetFieldCurrentCaption(value, Nothing)
                            End If
                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(errorMessage) Then
                    ' The replacement keeps the original mark but carries the translated text.
                    ' Because throwEx is still True, an interactive user is prompted with that
                    ' text.
                    exceptionInSave = New PelriVexException(errorMessage, mark)
                End If
            End If

            If Not Application.Interactive OrElse Not throwEx Then
                Throw exceptionInSave
            Else
                If String.IsNullOrEmpty(errorMessage) Then
                    ' With no specific text found, the generic save-error caption is shown.
                    errorMessage = Portal.Translation.GetFieldCurrentCaption("SaveAndCloseErrorMessage", Nothing)
                End If

                ' Ok is the default answer. Any other answer rethrows, so the caller returns False
                ' only after the user pressed Ok.
                If Ask(Of IInteractive)(OkCancelResult.Ok, errorMessage, "BW2ItemSaveError", True, Nothing, Nothing) <> OkCancelResult.Ok Then 'Sound because of base classes
                    Throw exceptionInSave
                End If
            End If
        End Sub


        Protected Overridable Sub OnAddFTNotification(ByVal dbs As DBScript)
            'useful for extension
        End Sub

        Protected Sub AssertUserHasWritePermission()
            ' The BW2SecurityException thrown here is rethrown by HandleExceptionInSave without a
            ' prompt.
            If Not UserHasWritePermission() Then Throw New BW2SecurityException("no write permission")
        End Sub

        Protected Function UserHasWritePermission() As Boolean
            ' API users always pass. A new item (ID 0) needs WriteMyItem, checked with item id 0.
            ' A stored item needs WriteForAll for its own ID.
            If Me.Portal.User.IsAPIUser Then Return True
            If Me.ID = 0 Then
                Return Me.Portal.User.HasPermission(BusinessObject.SecurityGroupGUID, ItemPermission.WriteMyItem, Me.BusinessObject, 0, Me)
            Else
                Return Me.Portal.User.HasPermission(BusinessObject.SecurityGroupGUID, ItemPermission.WriteForAll, Me.BusinessObject, Me.ID, Me)
            End If
        End Function
#End Region

    End Class

End Namespace
