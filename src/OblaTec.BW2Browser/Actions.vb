' Runs a named action, or the default action, on a set of business items given as parallel arrays
' of item IDs and business-object IDs. Items that already have an open control data provider get
' the action directly through that provider. The rest are handled in one of three ways, chosen by
' the CallableActionMode flags of the action: one shared call made by reflection, opening and
' running the items one at a time, or opening and running them in batches. One ActionCallerInfo is
' shared by every item, so its success count, error count and progress bar add up over the whole
' run.
Imports OblaTec.BW2Global.NortavexWrapper
Imports System.Reflection
Imports System.Web.HttpUtility
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports Nortavex
Imports Nortavex.ObjectModel

Public Class Actions
    Private ReadOnly portal As Portal
    Private ReadOnly sourceControlDataProvider As IControlDataProvider
    ''' <summary>
    ''' Passed on as the CallingObject of the ActionCallerInfo built for each run.
    ''' </summary>
    Private ReadOnly source As Object

    Public Sub New(sourceControlDataProvider As IControlDataProvider, source As Object)
        ' Portal is read from the provider here, so the provider must not be Nothing at
        ' construction, even though IsSourceDataProviderClosed also accepts Nothing.
        Me.portal = sourceControlDataProvider.Portal
        Me.sourceControlDataProvider = sourceControlDataProvider
        Me.source = source
    End Sub
    Private ReadOnly Property IsSourceDataProviderClosed As Boolean
        Get
            Return Me.sourceControlDataProvider Is Nothing OrElse Me.sourceControlDataProvider.IsClosed
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when ids is empty. ids(n) and boids(n) describe the same item, so the two
    ''' arrays must be the same length.
    ''' </summary>
    Public Sub InvokeAction(ids As Long(), boids As Long(), actionKey As String)

        If ids.Any Then
            If ids.Length <> boids.Length Then
                Throw New ArgumentException($"Length of IDs {ids.Length} and BOIDs {boids.Length} differ")
            End If
            ' If the source provider is already gone, no item is touched, not even the ones that
            ' are open.
            If IsSourceDataProviderClosed Then
                Exit Sub
            End If

            Dim NotOpenItems As New List(Of ItemUniqueId)
            For idx As Integer = 0 To ids.Length - 1
                ' The provider is looked up from the item's GUID and its ID; Nothing means the
                ' item has no open provider.
                Dim cdp = ContainerFactory.GetItem(Of IControlDataProviderFactory)(Nothing).GetControlDataProvider(portal.GetItemGUIDbyID(boids(idx)), ids(idx))
                If cdp IsNot Nothing Then
                    cdp.InvokeAction(actionKey)
                Else
                    NotOpenItems.Add(New ItemUniqueId(ids(idx), boids(idx)))
                End If
            Next
            ' Both arrays are rebuilt from the same list, so they stay paired and now hold only
            ' the items that were not open.
            ids = NotOpenItems.Select(Function(x) x.Id).ToArray
            boids = NotOpenItems.Select(Function(x) x.Boid).ToArray

            'Nothing to do
            If Not ids.Any Then
                Exit Sub
            End If

            'Grundeinstellungen ermitteln
            Dim bInfo As BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos(boids(0))
            ' bInfo belongs to the first remaining item, and it supplies the settings for every
            ' remaining item. If actionKey names no action of that business object, the mode stays
            ' None and the caption stays empty.
            Dim actionInfo As ActionInfo = Nothing
            Dim callableActionMode As BusinessObjects.CallableActionMode = BusinessObjects.CallableActionMode.None
            Dim caption As String = ""

            'Is the default action to be used
            If String.Equals(actionKey, "defaultaction", StringComparison.InvariantCultureIgnoreCase) Then
                callableActionMode = BusinessObjects.CallableActionMode.Interactive
                caption = ContainerFactory.GetItem(Of ITranslationService)(Nothing).GetTranslationByKey("DefaultAction")
            Else
                'Action anhand ihres Namens ermitteln, aufrufen und speichern (es wird sofort geprüft, ob diese überhaupt existiert)
                actionInfo = bInfo.ActionInfos(actionKey)
                If actionInfo IsNot Nothing Then
                    callableActionMode = actionInfo.CallableActionMode
                    caption = actionInfo.CurrentCaption
                End If
            End If

            ' A bitwise test. Having either the Interactive or the DisableJobEngine flag is enough
            ' to refuse the call outside an interactive application. The default action always
            ' sets Interactive.
            If (callableActionMode And (BusinessObjects.CallableActionMode.Interactive Or BusinessObjects.CallableActionMode.DisableJobEngine)) <> 0 _
                    AndAlso Not portal.Application.Interactive Then
                Throw New BW2SecurityException("Interactive command called from service")
            End If

            Dim aci As New BusinessObjects.ActionCallerInfo() With {
                .CallingObject = source,
                .RelatedItemIDRange = ids,
                .RelatedItemBOIDRange = boids,
                .ActionName = actionKey
            }
            aci.ProgressBarProvider.ProgressBarText = caption

            ' Checked again before anything is opened: if the source provider has closed by now,
            ' the items that were not open are left alone.
            If IsSourceDataProviderClosed Then
                Exit Sub
            End If

            If callableActionMode.HasFlag(BusinessObjects.CallableActionMode.SharedAction) Then
                aci.ActionHistoryRelevant = False
                aci.ProgressBarProvider.ProgressBarVisible = True
                Try
                    ' One reflective call on the patched type covers the whole ID range. No item
                    ' is opened one by one. aci is the only argument.
                    Dim r As New ReflectionInfo(bInfo.GetPatchedType, portal, actionInfo.GetMethod().Name, New Object() {aci})
                    r.CallRecursive()
                Finally
                    aci.ProgressBarProvider.ProgressBarVisible = False
                End Try
            Else
                'Sonst, wenn Datentypabhängig...
                '1. Öffnen der Objekte
                Dim oct = BusinessObjects.BusinessItem.OpenStyle.Normal
                ' OpenReadOnly wins when both open flags are set; with neither flag set, items
                ' open in Normal style.
                If callableActionMode.HasFlag(BusinessObjects.CallableActionMode.OpenReadOnly) Then
                    oct = BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly
                ElseIf callableActionMode.HasFlag(BusinessObjects.CallableActionMode.OpenForWrite) Then
                    oct = BusinessObjects.BusinessItem.OpenStyle.OpenForWrite
                End If

                Dim pbp = aci.ProgressBarProvider
                pbp.ProgressBarVisible = True
                ' Items are opened through the source provider when it is a BusinessItem;
                ' otherwise it stays Nothing.
                Dim parentDataProvider = TryCast(sourceControlDataProvider, BusinessObjects.BusinessItem)
                'Only one item or don't open in batches
                Try
                    Dim bi As BusinessObjects.BusinessItem
                    If callableActionMode.HasFlag(BusinessObjects.CallableActionMode.DisableBatchOpen) Then
                        For i As Integer = 0 To ids.GetUpperBound(0)
                            ' While the parent item is still open, child items open through it;
                            ' otherwise they open through the portal.
                            If Not (parentDataProvider Is Nothing OrElse parentDataProvider.IsClosed) Then
                                bi = parentDataProvider.OpenItem(ids(i), boids(i), oct)
                            Else
                                bi = portal.OpenItem(ids(i), boids(i), oct)
                            End If
                            Try
                                If Me.InvokeAction(bi, actionKey, aci, ids, boids) Then
                                    'Save and close
                                    If Not bi.Visible AndAlso Not bi.IsClosed Then
                                        ' Items that are visible, already closed or read-only are
                                        ' not saved. Invisible items are still closed in the
                                        ' Finally block.
                                        If oct <> BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly Then
                                            bi.SaveAndClose()
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure on one item is counted and the loop goes on to the
                                ' next item.
                                aci.ErrorCount += 1
                            Finally
                                If Not bi.Visible Then
                                    BusinessObjects.BusinessItem.CloseItemIfOpen(bi)
                                End If
                            End Try
                            ' With 4 items the percent goes 25, 50, 75, 100.
                            pbp.ProgressBarPercent = 100 * (i + 1) / ids.Length
                        Next

                        pbp.ProgressBarPercent = 100
                        Exit Sub
                    End If
                    'Batches are allowed
                    Dim partialSize As Integer = 10
                    If callableActionMode.HasFlag(BusinessObjects.CallableActionMode.DisablePartialBatches) Then
                        ' Without this flag, batches hold 10 items; with it, a single batch holds
                        ' all of them.
                        partialSize = ids.Length
                    End If

                    Dim CaptionText = caption
                    Dim j As Integer
                    ' For example, 23 items give batch starts i = 0, 10 and 20, and Math.Min gives
                    ' sizes 10, 10 and 3.
                    For i As Integer = 0 To ids.GetUpperBound(0) Step partialSize
                        Dim partialItemCount As Integer = Math.Min(partialSize, ids.Length - i)
                        If ids.Length > partialSize Then
                            ' Shown only when there is more than one batch, for example "Caption
                            ' (10 / 23)", where 10 is the start index of the batch and not a count
                            ' of finished items.
                            pbp.ProgressBarText = CaptionText & " (" & i & " / " & ids.Length & ")"
                        End If
                        Dim partialIDs(partialItemCount - 1) As Long
                        Dim partialBOIDs(partialItemCount - 1) As Long
                        Array.Copy(ids, i, partialIDs, 0, partialItemCount)
                        Array.Copy(boids, i, partialBOIDs, 0, partialItemCount)
                        Dim PartialBIs As BusinessObjects.BusinessItem() = portal.OpenItems(partialIDs, partialBOIDs, oct, Nothing, parentDataProvider)

                        Try
                            For j = 0 To PartialBIs.GetUpperBound(0)
                                Dim itm = PartialBIs(j)
                                If itm IsNot Nothing Then                                   'Object found
                                    Try
                                        If Me.InvokeAction(PartialBIs(j), actionKey, aci, ids, boids) Then
                                            If PartialBIs(j).Visible Then
                                                ' A visible item's entry is set to Nothing before
                                                ' the array is handed to CloseItems.
                                                PartialBIs(j) = Nothing
                                            ElseIf Not itm.IsClosed Then
                                                If oct <> BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly Then
                                                    itm.SaveAndClose()
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        aci.ErrorCount += 1
                                    End Try
                                Else
                                    ' An entry left empty by OpenItems counts as an error.
                                    aci.ErrorCount += 1
                                End If
                                ' j counts within the batch, so i + j + 1 is the item's position
                                ' overall; item 13 of 23 gives 100 * 13 / 23.
                                pbp.ProgressBarPercent = 100 * (i + j + 1) / ids.Length
                            Next
                        Finally
                            portal.CloseItems(PartialBIs, pi:=Nothing)
                        End Try
                    Next

                    pbp.ProgressBarPercent = 100
                Finally
                    pbp.ProgressBarVisible = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the item has an action with this key, or when the key is
    ''' "defaultaction". Either way it adds one to the success count or one to the error count of
    ''' the shared aci.
    ''' </summary>
    Private Function InvokeAction(bi As BusinessObjects.BusinessItem, ByVal actionKey As String, aci As BusinessObjects.ActionCallerInfo, IDs() As Long, BOIDs() As Long) As Boolean
        ' Sets the current item on the shared aci. The ranges are set again to the full arrays
        ' passed in.
        aci.SetRelatedItem(bi.ID, bi.BusinessObject.ID)
        aci.RelatedItemIDRange = IDs
        aci.RelatedItemBOIDRange = BOIDs

        '4. Aktionen aufrufen und speichern
        bi.ActionCallerInfo = aci
        Dim success As Boolean = False

        ' An action the item itself has is used before the default-action fallback, even when the
        ' key is "defaultaction".
        If bi.Actions.Exists(actionKey) Then
            bi.InvokeAction(actionKey)
            success = True
        ElseIf String.Equals(actionKey, "defaultaction", StringComparison.InvariantCultureIgnoreCase) Then
            bi.InvokeDefaultAction()
            success = True
        End If

        If success Then
            aci.SuccessCount += 1
        Else
            aci.ErrorCount += 1
        End If

        Return success
    End Function

End Class
