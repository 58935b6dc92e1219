' Builds the action menus for one or more selected business items and carries out the chosen
' action when a menu entry is clicked. The AddActionToMenu and AddSharedActionToMenu methods
' create ActionMenuItem entries that hold a reference back to this SharedActions, its business
' object info and its item ID. AddPropertyExpandedActions fills in one entry per candidate
' property value. When an entry is clicked, its handler copies the calling object and the
' index-aligned m_ids/m_boids selection into its ActionCallerInfo. It then takes one of several
' paths: a shared handler called by reflection, a property-set, relation or report service, a
' per-item loop over a multiselection inside a transactional script, or a single opened item.
' GetValueFromSource and ExistsInSource read values from the calling object, and
' GetValueFromSource falls back to a database query that is cached per item ID.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.Library
Imports Newtonsoft.Json
Imports System.Linq

Namespace BusinessObjects

    Partial Public Class SharedActions

#Region " Private Fields "
        ''' <summary>
        ''' Root menu exposed through the MenuItem property; AddPropertyChangeActions looks for the
        ''' "propertychange" entry directly beneath it.
        ''' </summary>
        Private m_RootMenu As Tools.MenuItem
        ''' <summary>
        ''' Calling object whose data the actions work on; GetValueFromSource and ExistsInSource
        ''' only handle a TreeGrid or a BusinessItem here, and any other type yields Nothing or
        ''' False.
        ''' </summary>
        Private m_source As Object
        ''' <summary>
        ''' Passed as the item ID to every ActionMenuItem through SetRelations in AddActionToMenu.
        ''' </summary>
        Protected m_id As Long 'for use by derived classes
        ''' <summary>
        ''' Business object info of the single selection; its Portal is also used for configuration
        ''' lookups and progress display when several items are selected.
        ''' </summary>
        Protected m_boi As BusinessObjectInfo
        ''' <summary>
        ''' Selects per-item business object info lookup through m_boids instead of m_boi, and
        ''' routes clicks to the multiselect loop.
        ''' </summary>
        Private m_multiselect As Boolean
        ''' <summary>
        ''' Selected item IDs; index-aligned with m_boids, so m_boids(i) is the business object info
        ''' ID of the item m_ids(i).
        ''' </summary>
        Private m_ids() As Long
        Private m_boids() As Long
        ''' <summary>
        ''' Per-item cache of query results from FillFromDB, keyed by item ID and created lazily;
        ''' nothing here clears it, so repeated lookups for one ID reuse the first table read.
        ''' </summary>
        Private m_fromDBsHT As Hashtable
#End Region

#Region " Public Actions "
        ''' <summary>
        ''' Adds the predefined menu items (set value to propertyvalue of item) to the propertychange menu.
        ''' </summary>
        ''' <param name="boi">the business of the property change</param>
        ''' <param name="props">the property changes which need to be considered</param>
        ''' <remarks></remarks>
        Public Sub AddPropertyChangeActions(ByVal boi As BusinessObjectInfo, ByVal props As IEnumerable(Of PropertyChangeActionInfo))
            ' If the root menu has no "propertychange" entry, nothing is added.
            If Me.MenuItem.KeyExists("propertychange") Then
                Dim propertychange As Tools.MenuItem = Me.MenuItem.Item("propertychange")
                Me.AddPropertyChangeActions(propertychange, 0, boi, props)
            End If
        End Sub

        ''' <summary>
        ''' Adds one entry per candidate value of the related business object under rootMenuItem,
        ''' each keyed by a SetPropertyValueMenuKey built from pi.Name and the value's ID, so the
        ''' click handler routes it to the property-set service; currval marks the matching entry as
        ''' checked, and with more than ten candidates no entries are added and the caption gets
        ''' "..." instead.
        ''' </summary>
        Public Sub AddPropertyExpandedActions(ByVal rootMenuItem As Tools.MenuItem, _
        ByVal relboi As BusinessObjectInfo, _
        ByVal pi As PropertyInfo, _
        ByVal expansionMode As PropertyChangeActionInfo.ExpansionMode, Optional ByVal currval As Object = Nothing, Optional ExcludedIDs() As Long = Nothing)

            Dim itemmenuprovider As IPropertyMenuItemProvider
            ' The provider decides which item IDs are offered: the active-dimension provider for
            ' LoadActiveDimension, the default provider otherwise.
            If expansionMode = PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension Then
                itemmenuprovider = New ActiveDimensionPropertyMenuItemProvider(relboi.GUID)
            Else
                itemmenuprovider = New DefaultPropertyMenuItemProvider(relboi.GUID)
            End If

            Dim spi As PropertyInfo = pi
            ' Materialized into an array so it can be filtered and then sorted in place together
            ' with its captions.
            Dim itmids = itemmenuprovider.GetItemIds.ToArray

            ' Walks backwards so each RemoveAt index still matches the same position in itmids;
            ' e.g. itmids {5,7,9} with ExcludedIDs {7}: k=2 keeps 9, k=1 removes 7, k=0 keeps 5,
            ' giving {5,9}.
            If ExcludedIDs IsNot Nothing AndAlso ExcludedIDs.Length > 0 Then
                Dim newArr = New ArrayList
                newArr.AddRange(itmids)

                For k = itmids.GetUpperBound(0) To 0 Step -1
                    If Array.IndexOf(ExcludedIDs, itmids(k)) >= 0 Then newArr.RemoveAt(k)
                Next

                ' If every ID was excluded, the count is 0 and the array becomes empty.
                ReDim itmids(newArr.Count - 1)
                newArr.CopyTo(itmids)
            End If


            ' The ten-entry limit is checked after exclusions; an empty list still takes this
            ' branch, adds no value entries and may add only the empty-value entry.
            If itmids.Length <= 10 Then
                Dim itmstrings(itmids.GetUpperBound(0)) As String
                For i = 0 To itmids.GetUpperBound(0)
                    ' Display text per ID comes from the portal cache and is used both for sorting
                    ' and as the caption.
                    itmstrings(i) = relboi.Portal.Cache.GetItemTextDropDown(itmids(i))
                Next
                ' Sorts the captions and reorders the IDs the same way, so each ID stays paired
                ' with its text; e.g. texts {"B","A"} with IDs {1,2} become {"A","B"} and {2,1}.
                ' Sorting happens before the "#sort#" prefix is stripped, so the part before that
                ' marker sets the order.
                Array.Sort(itmstrings, itmids)

                ' A property that does not require a value gets a leading entry with value "0" and
                ' an empty caption key, checked when the current value is 0.
                If Not spi.RequiresValue Then
                    Dim menuKey As New SetPropertyValueMenuKey(pi.Name, "0")
                    Dim m = Me.AddActionToMenu(rootMenuItem, menuKey.ToString, "")
                    m.OpenStyle = BusinessItem.OpenStyle.OpenForWrite

                    If currval IsNot Nothing Then
                        m.Checked = CLng(currval) = 0
                    End If
                End If

                For i = 0 To itmids.GetUpperBound(0)
                    ' Drops everything up to and including the six-character "#sort#" marker, e.g.
                    ' "01#sort#Red" becomes "Red"; texts without the marker are kept whole.
                    Dim segmentIndex As Integer = itmstrings(i).IndexOf("#sort#")
                    If segmentIndex >= 0 Then
                        itmstrings(i) = itmstrings(i).Substring(segmentIndex + 6)
                    End If

                    Dim menuKey As New SetPropertyValueMenuKey(pi.Name, itmids(i).ToString)
                    ' The display text is passed as the caption key, and the picture comes from
                    ' the same cache entry.
                    Dim m = Me.AddActionToMenu(rootMenuItem, menuKey.ToString, itmstrings(i), relboi.Portal.Cache.GetItemTextPictureName(itmids(i)))

                    m.OpenStyle = BusinessItem.OpenStyle.OpenForWrite
                    m.CurrentCaption = itmstrings(i)

                    If currval IsNot Nothing Then
                        ' Exactly the entry whose ID equals the current value is checked; others
                        ' are unchecked.
                        m.Checked = itmids(i) = CLng(currval)
                    End If

                Next
            Else
                ' The EndsWith check keeps repeated calls from appending "..." more than once.
                If Not rootMenuItem.CurrentCaption.EndsWith("...") Then
                    rootMenuItem.CurrentCaption &= "..."
                End If
            End If

            spi = Nothing

        End Sub


        ''' <summary>
        ''' Returns the value of prop for item ID from the calling object. For a TreeGrid it first
        ''' tries the grid's loaded row, then a cached or freshly queried database row. For a
        ''' BusinessItem the value is returned only if that item has this ID and the property. In
        ''' every other case the function ends without a return and yields Nothing.
        ''' </summary>
        Function GetValueFromSource(ByVal ID As Long, ByVal prop As String) As Object
            If TypeOf Me.m_source Is TreeGrid Then
                Dim fromdb As Tools.Table
                With DirectCast(Me.m_source, TreeGrid)
                    ' Reads from the grid only when its table has a column named prop and the row
                    ' for ID is loaded.
                    If .InnerTable.Columns(prop) Then
                        Dim idxRow As Integer = .InnerTable.GetBaseRowIndex(ID, .IDColumn)
                        If idxRow >= 0 Then
                            Return .InnerTable.GetBaseRowValue(idxRow, .InnerTable.Columns.Column(prop).Index)
                        End If
                    End If
                End With

                'Value must be filled from DB
                If Me.m_fromDBsHT Is Nothing Then Me.m_fromDBsHT = New Hashtable
                ' A Hashtable returns Nothing for a missing key, so only the first request for an
                ' ID runs FillFromDB; later requests reuse that table even when it lacks prop.
                fromdb = Me.m_fromDBsHT.Item(ID)

                If fromdb Is Nothing Then
                    If Me.m_multiselect Then
                        ' ID must be present in m_ids, because its position selects the matching
                        ' business object info ID from m_boids.
                        Dim idxID As Integer = Array.IndexOf(Me.m_ids, ID)
                        Dim boi As BusinessObjectInfo = m_boi.Portal.ConfigurationInfo.BusinessObjectInfos(Me.m_boids(idxID))

                        fromdb = FillFromDB(ID, boi)
                    Else
                        fromdb = FillFromDB(ID, Me.m_boi)
                    End If
                End If

                ' Only the first row of the query result is used; an empty result or a missing
                ' column yields Nothing.
                If Not fromdb Is Nothing AndAlso fromdb.RowCount > 0 AndAlso
                fromdb.Columns(prop) Then
                    Return fromdb.GetValue(0, prop)
                End If
            ElseIf TypeOf Me.m_source Is BusinessItem Then
                With DirectCast(Me.m_source, BusinessItem)
                    If .ID = ID AndAlso .Properties.Exists(prop) Then Return .Properties(prop).Value
                End With
            End If
        End Function

        ''' <summary>
        ''' Unlike GetValueFromSource, this never queries the database. It returns True only when
        ''' the grid has the column and the row for ID is loaded, or when the BusinessItem source
        ''' has this ID and the property; otherwise it returns the Boolean default False.
        ''' </summary>
        Function ExistsInSource(ByVal ID As Long, ByVal prop As String) As Boolean
            If TypeOf Me.m_source Is TreeGrid Then
                Dim grd As TreeGrid = DirectCast(Me.m_source, TreeGrid)
                If grd.InnerTable.Columns(prop) Then
                    Return grd.InnerTable.GetBaseRowIndex(ID, grd.IDColumn) >= 0
                Else
                    grd = Nothing
                End If
            ElseIf TypeOf Me.m_source Is BusinessItem Then
                With DirectCast(Me.m_source, BusinessItem)
                    If .ID = ID AndAlso .Properties.Exists(prop) Then Return True
                End With
            End If
        End Function

        ''' <summary>
        ''' Selects all columns from the business object info's joined tables for one Item_ID and
        ''' stores the table in the cache, replacing any earlier entry for that ID; itemID is a
        ''' Long, so it enters the SQL as a plain number.
        ''' </summary>
        Function FillFromDB(ByVal itemID As Long, ByVal boi As BusinessObjectInfo) As Tools.Table
            If Me.m_fromDBsHT Is Nothing Then Me.m_fromDBsHT = New Hashtable
            Dim tbl As Tools.Table
            tbl = boi.Portal.GetTableNoCacheUpdate("SELECT * FROM " & boi.GetSQLTablesJoined & " WHERE " & _
            "Item_ID=" & itemID)

            Me.m_fromDBsHT.Item(itemID) = tbl

            Return tbl
        End Function

        Public ReadOnly Property IsMultiselect() As Boolean
            Get
                Return Me.m_multiselect
            End Get
        End Property

        ''' <summary>
        ''' Returns the field's array instance itself; the click handler copies this reference into
        ''' its ActionCallerInfo as RelatedItemIDRange.
        ''' </summary>
        Public ReadOnly Property IDs() As Long()
            Get
                Return Me.m_ids
            End Get
        End Property

        ''' <summary>
        ''' Index-aligned with IDs; the click handler pairs IDs(i) with BOIDs(i) when building item
        ''' identifiers.
        ''' </summary>
        Public ReadOnly Property BOIDs() As Long()
            Get
                Return Me.m_boids
            End Get
        End Property

        Public ReadOnly Property CallingObject() As Object
            Get
                Return Me.m_source
            End Get
        End Property
        ''' <summary>
        ''' Replaces the source read by GetValueFromSource and ExistsInSource; the single-item click
        ''' path sets it to the item it opened.
        ''' </summary>
        Friend Sub SetCallingObject(ByVal obj As Object)
            Me.m_source = obj
        End Sub
#End Region

#Region " Internal "
        Public ReadOnly Property MenuItem() As Tools.MenuItem
            Get
                Return Me.m_RootMenu
            End Get
        End Property

        ''' <summary>
        ''' Returns the distinct business object infos of the selection. With a multiselection,
        ''' entries are de-duplicated by ID through a Hashtable, so m_boids {3,5,3} gives two
        ''' entries in Hashtable key order rather than selection order. Otherwise the result is a
        ''' one-element array holding m_boi.
        ''' </summary>
        Public Function GetSelectedBusinessObjectInfos() As BusinessObjectInfo()
            ' Starts as an empty array; both branches resize it.
            Dim retValue(-1) As BusinessObjectInfo
            If Me.m_multiselect Then
                Dim hash As New Hashtable
                ' Despite its name, id is an index into m_boids.
                For id As Integer = 0 To Me.m_boids.GetUpperBound(0)
                    Dim boiid = Me.m_boids(id)
                    If Not hash.ContainsKey(boiid) Then
                        hash(Me.m_boids(id)) = Me.m_boi.Portal.ConfigurationInfo.BusinessObjectInfos(Me.m_boids(id))
                    End If
                Next

                ReDim retValue(hash.Count - 1)
                Dim i As Integer = 0
                For Each key In hash.Keys
                    retValue(i) = hash(key)
                    i += 1
                Next
            Else
                ReDim retValue(0)
                retValue(0) = Me.m_boi
            End If
            Return retValue
        End Function
#End Region

#Region " Add Actions To Menu (Public) "

        ''' <summary>
        ''' Menu entry that carries the business context of an action and runs it when clicked; its
        ''' state is set by AddActionToMenu, SetRelations and SharedInvokeOnly.
        ''' </summary>
        Public Class ActionMenuItem
            Inherits Tools.MenuItem

            Private m_boi As BusinessObjectInfo
            ''' <summary>
            ''' Item ID taken from the owning SharedActions' m_id when the entry is created.
            ''' </summary>
            Private m_ItemID As Long
            Private m_sharedInvoke As Boolean
            ''' <summary>
            ''' Type on which the shared OnSharedActionInvoke handler is resolved; it may be
            ''' replaced at click time by the business object's own class.
            ''' </summary>
            Private m_type As System.Type
            Friend m_SharedActions As SharedActions
            ''' <summary>
            ''' One caller info per menu entry, reused and overwritten on every click.
            ''' </summary>
            Private m_aci As New ActionCallerInfo
            Private m_openstyle As BusinessItem.OpenStyle

            ''' <summary>
            ''' When set, a shared click is handed to Actions.InvokeAction instead of the reflection
            ''' call on m_type.
            ''' </summary>
            Friend m_MethodInfo As System.Reflection.MethodInfo
            Friend m_CallableActionMode As CallableActionMode = CallableActionMode.None

            Public ReadOnly Property Portal() As Portal
                Get
                    ' Nothing until SetRelations has supplied a business object info.
                    Return Me.m_boi?.Portal
                End Get
            End Property
            Public ReadOnly Property SharedActions() As SharedActions
                Get
                    Return Me.m_SharedActions
                End Get
            End Property

            Public ReadOnly Property ActionCallerInfo() As ActionCallerInfo
                Get
                    Return Me.m_aci
                End Get
            End Property

            Public Property OpenStyle() As BusinessItem.OpenStyle
                Get
                    Return Me.m_openstyle
                End Get
                Set(value As BusinessItem.OpenStyle)
                    Me.m_openstyle = value
                End Set
            End Property

            Friend Property SharedInvokeOnly() As Boolean
                Get
                    Return Me.m_sharedInvoke
                End Get
                Set(ByVal Value As Boolean)
                    ' The flag can only be switched on: once True, later assignments are ignored,
                    ' so setting True then False leaves it True.
                    If Not Me.m_sharedInvoke Then Me.m_sharedInvoke = Value
                End Set
            End Property

            Friend Sub SetRelations(ByVal boi As BusinessObjectInfo, ByVal ItemID As Long, ByVal type As System.Type)
                Me.m_boi = boi
                Me.m_ItemID = ItemID
                Me.m_type = type
            End Sub

            ''' <summary>
            ''' Caption and tooltip are keys, applied after the base item is built with key and
            ''' picture.
            ''' </summary>
            Friend Sub New(ByVal Menus As Tools.Menus, ByVal Key As String, ByVal CaptionKey As String, _
            Optional ByVal PictureName As String = "", Optional ByVal ToolTipTextKey As String = "")
                MyBase.New(Menus, Key, PictureName)

                Me.SetCaptionKey(CaptionKey)
                Me.SetToolTipTextKey(ToolTipTextKey)
            End Sub

            ''' <summary>
            ''' Drops references to business and reflection objects so a disposed entry no longer
            ''' holds them.
            ''' </summary>
            Protected Overrides Sub OnDispose()
                Me.m_boi = Nothing
                Me.m_type = Nothing
                Me.m_SharedActions = Nothing
                Me.m_aci = Nothing
                Me.m_MethodInfo = Nothing
                MyBase.OnDispose()
            End Sub

            ''' <summary>
            ''' Click dispatcher. It fills the caller info, then picks one path: the shared method
            ''' or reflection path when a type is known and SharedInvokeOnly is set, the
            ''' property-set, relation or report services by key, the multiselect loop, or the
            ''' single-item path.
            ''' </summary>
            Private Sub ActionMenuItem_OnClick(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles Me.OnClick
                Dim Portal As Portal
                Dim dtUsage As System.DateTime
                Dim logkey As String

                ' Requires SetRelations to have supplied m_boi; every path uses its Portal.
                Portal = Me.m_boi.Portal
                ' Start time and log key are only set when timing is logged; the Finally block
                ' checks the same flag before using them.
                If Portal.LogGetTables Then
                    dtUsage = System.DateTime.Now
                    logkey = " Invoke method " & sender.Key & " (" & sender.CurrentCaption & ")"
                End If
                Try
                    ' Busy cursor on; the outer Finally turns it off, and error dialogs below
                    ' switch it off and on again so that this pairing still holds.
                    Me.m_boi.Portal.Application.Hourglass()

                    Me.m_aci.ActionName = Key
                    Me.m_aci.m_ControlDataProvider = sender.Menus.m_ControlDataProvider

                    ' When there is no owning SharedActions, the ranges keep whatever the caller
                    ' info held before.
                    If Not Me.m_SharedActions Is Nothing Then
                        Me.m_aci.CallingObject = Me.m_SharedActions.CallingObject
                        Me.m_aci.RelatedItemBOIDRange = Me.m_SharedActions.BOIDs
                        Me.m_aci.RelatedItemIDRange = Me.m_SharedActions.IDs
                    End If

                    If Me.m_type IsNot Nothing AndAlso Me.m_sharedInvoke Then
                        'Evaluate Shared method
                        If Me.m_MethodInfo IsNot Nothing Then
                            ' Method-based shared actions receive the whole selection and the
                            ' entry key.
                            Dim pd2 = New Actions(sender.Menus.m_ControlDataProvider, Me.m_SharedActions.CallingObject)
                            pd2.InvokeAction(Me.m_SharedActions.IDs, Me.m_SharedActions.BOIDs, Me.Key)

                        Else
                            ' The case-insensitive name comparison re-resolves the type from the
                            ' business object's class name, so the handler runs on that class
                            ' rather than on the type recorded when the entry was created.
                            If Not String.Equals(Me.m_boi.ClassName, Me.m_type.FullName, StringComparison.InvariantCultureIgnoreCase) Then
                                Me.m_type = Me.m_boi.Portal.Application.BusinessItems.GetObjectType(Me.m_boi.ClassName)
                            End If
                            ' With no selection range, the action applies to this entry's own item
                            ' alone.
                            If Me.m_aci.RelatedItemIDRange Is Nothing Then
                                Me.m_aci.RelatedItemIDRange = New Long() {Me.m_ItemID}
                                Me.m_aci.RelatedItemBOIDRange = New Long() {Me.m_boi.ID}
                            End If
                            ' Arguments for OnSharedActionInvoke, in order: item ID, business
                            ' object info, and this menu entry.
                            Dim args = New Object() {Me.m_ItemID, Me.m_boi, Me}
                            Dim reflInfo = New Tools.ReflectionInfo(Me.m_type, Me.m_boi.Portal, "OnSharedActionInvoke", args)
                            Try
                                reflInfo.CallRecursive()
                            Catch ex As Exception
                                ' The message is shown with the busy cursor off and then restored;
                                ' the error is rethrown wrapped with the caption, the method name
                                ' and the executing type.
                                Dim exc As Exception = ex
                                Dim s As String = exc.Message

                                Try
                                    Me.m_boi.Portal.Application.EndHourglass()
                                    Me.Menus.m_ControlDataProvider.GetInteractive(Of IInteractive)().ShowInformation(New ShowInformationInfo() With {
                                        .Message = s,
                                        .Title = "Action",
                                        .IsExclamation = True})
                                Finally
                                    Me.m_boi.Portal.Application.Hourglass()
                                End Try
                                Throw New BW2ActionInvocationException(CurrentCaption, "OnSharedActionInvoke", Tools.ReflectionInfo.ExecutingType.FullName, exc)
                            End Try

                            ' Runs only after the reflection call succeeded; item extenders
                            ' receive the same arguments.
                            BusinessItem.InvokeItemExtenderSharedMethod(Me.m_boi, "OnSharedActionInvoke", New Object() {Me.m_ItemID, Me.m_boi, Me})
                        End If
                    Else
                        ' This path assumes an owning SharedActions, which both AddActionToMenu
                        ' overloads always set.
                        Dim IDs = m_SharedActions.IDs
                        Dim BOIDs = m_SharedActions.BOIDs

                        Dim cnt As Integer
                        Dim setProp As New SetPropertyValueMenuKey
                        ' Keys built by SetPropertyValueMenuKey, as in AddPropertyExpandedActions,
                        ' are checked first, so such a key never reaches the prefix tests below;
                        ' all selected items go to the property-value service as one background
                        ' process.
                        If SetPropertyValueMenuKey.TryParse(Me.Key, setProp) Then
                            ' Pairs IDs(i) with BOIDs(i), so BOIDs must be at least as long as
                            ' IDs.
                            Dim items = (From i In Enumerable.Range(0, IDs.Length)
                                         Select New Nortavex.ObjectModel.ItemUniqueId(IDs(i), BOIDs(i))).ToList
                            Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.ISetPropertyValueService)(Nothing).ChangePropertyAsBackgroundProcess(items, Me)
                        ElseIf Me.Key.StartsWith("itemrelation", StringComparison.InvariantCultureIgnoreCase) Then
                            Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.IManageRelationService)(Nothing).ItemRelationActionInvoke(Me)
                        ElseIf Me.Key.StartsWith("invokereport", StringComparison.InvariantCultureIgnoreCase) Then
                            Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.IReportActionService)(Nothing).InvokeReportAction(Me.m_ItemID, Me.m_boi, Me)
                        ElseIf m_SharedActions?.IsMultiselect Then
                            ' cnt starts at the selection size and drops by one for each item
                            ' whose action finishes without a Cancel answer. Any remainder is
                            ' reported after saving, e.g. 5 items with 3 done and 1 failing leaves
                            ' 2.
                            cnt = IDs.Length

                            Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarVisible = True
                            Try
                                ' Opens every selected item with this entry's open style; entries
                                ' may be Nothing and are skipped below.
                                Dim items As BusinessItem() = Me.m_SharedActions.m_boi.Portal.OpenItems(IDs, BOIDs, DirectCast(sender, ActionMenuItem).OpenStyle, Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider, Nothing)

                                ' Closes of failed or skipped items are written into this
                                ' transactional script, which is executed in the Finally block
                                ' after saving.
                                Using bcs As DBScript = Me.m_SharedActions.m_boi.Portal.CreateTransactionalDBScript
                                    Dim aborted As Boolean
                                    Dim firstitem As Boolean = True
                                    Dim textAskContinue As String = Menus.textService.GetTranslationByKey("AskToContinueAction")
                                    Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarText = Me.m_SharedActions.m_boi.Portal.Application.StartItem.GetCaptionByKey("Updating...")
                                    For i = 0 To items.GetUpperBound(0)
                                        ' Maps the loop onto the range from 70 up to just under
                                        ' 80, e.g. 4 items with i=2 gives 75.
                                        Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarPercent = 70 + 10 * i / items.Length
                                        Dim item As BusinessItem = items(i)
                                        If item IsNot Nothing Then
                                            ' After a cancellation, the remaining items are closed
                                            ' into the script without running the action and are
                                            ' removed from the save list.
                                            If aborted Then
                                                items(i) = Nothing
                                                item.CloseToDBScript(bcs)
                                            Else
                                                Try
                                                    Me.m_aci.RelatedItemID = IDs(i)
                                                    Me.m_aci.RelatedItemBOID = BOIDs(i)

                                                    ' The item temporarily gets this entry's caller
                                                    ' info, so its handler sees the current related item
                                                    ' and any earlier multi-item answer; changed answers
                                                    ' and questions are copied back before the item's
                                                    ' own info is restored.
                                                    Dim bc_oldaci As ActionCallerInfo = item.ActionCallerInfo
                                                    item.ActionCallerInfo = Me.m_aci

                                                    Try
                                                        item.CallOnActionInvoke(Me)
                                                    Catch bwex As BW2CancelledException
                                                        Throw
                                                    Catch ex As Exception
                                                        Throw New BW2ActionInvocationException(CurrentCaption, "OnSharedActionInvoke", item.GetType.FullName, ex)
                                                    End Try

                                                    If bc_oldaci.MultiActionAnswer <> item.ActionCallerInfo.MultiActionAnswer Then
                                                        Me.m_aci.MultiActionAnswer = item.ActionCallerInfo.MultiActionAnswer
                                                    End If

                                                    If bc_oldaci.MultiActionQuestion <> item.ActionCallerInfo.MultiActionQuestion Then
                                                        Me.m_aci.MultiActionQuestion = item.ActionCallerInfo.MultiActionQuestion
                                                    End If

                                                    item.ActionCallerInfo = bc_oldaci

                                                    ' A Cancel answer sets cnt to 0 so no summary
                                                    ' appears and stops the loop; items not yet
                                                    ' processed stay in the array and are still passed
                                                    ' to SaveAndCloseItems.
                                                    If Me.m_aci.MultiActionAnswer = MessageBoxButton.Cancel Then
                                                        cnt = 0
                                                        Exit For
                                                    Else
                                                        cnt -= 1
                                                    End If
                                                Catch cex As BW2CancelledException
                                                    ' Only a cancellation without an inner exception
                                                    ' suppresses the summary; in either case the item is
                                                    ' closed into the script and every later item is
                                                    ' skipped.
                                                    If cex.InnerException Is Nothing Then cnt = 0
                                                    items(i) = Nothing
                                                    item.CloseToDBScript(bcs)
                                                    aborted = True
                                                    Continue For
                                                Catch ex As Exception
                                                    ' A failed item is closed into the script and
                                                    ' dropped from the save list. On the first error,
                                                    ' unless it is the last item, the user is asked
                                                    ' whether to continue. Ok with IsForMany makes
                                                    ' firstitem False, so later errors are only shown as
                                                    ' messages. Ok without it asks again on the next
                                                    ' error. Cancel stops the loop.
                                                    items(i) = Nothing
                                                    item.CloseToDBScript(bcs)
                                                    If firstitem AndAlso i <> items.GetUpperBound(0) Then
                                                        ' The exception message is used as a translation
                                                        ' key.
                                                        Dim message = Menus.textService.GetTranslationByKey(ex.Message)
                                                        Dim t = Menus.m_ControlDataProvider.GetInteractive(Of IInteractive)().AskForMany(New AskForManyInformationInfo(Of OkCancelResult) With {.Default = New AskForManyResult(Of OkCancelResult)(True, OkCancelResult.Ok),
                                                                                                         .Message = message & vbNewLine & vbNewLine & textAskContinue,
                                                                                                         .Title = "Action"})

                                                        Dim vbi As OkCancelResult = t.Result
                                                        Select Case vbi
                                                            Case OkCancelResult.Ok
                                                                firstitem = Not t.IsForMany
                                                            Case OkCancelResult.Cancel
                                                                Exit For
                                                        End Select
                                                    Else
                                                        Menus.m_ControlDataProvider.GetInteractive(Of IInteractive)().ShowInformation(New ShowInformationInfo() With {
                                                            .Message = ex.Message,
                                                            .Title = "Action",
                                                            .IsExclamation = True})
                                                    End If
                                                End Try
                                            End If
                                        End If
                                    Next

                                    ' Processed items are saved after the loop. If saving fails,
                                    ' they are closed instead, errors from that close are
                                    ' swallowed, and the save error is rethrown. In both cases
                                    ' bcs.Execute runs, applying whatever was closed into the script.
                                    Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarText = Me.m_SharedActions.m_boi.Portal.Application.m_StartItem.GetCaptionByKey("Saving...")
                                    Try
                                        Me.m_SharedActions.m_boi.Portal.SaveAndCloseItems(items, Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider)
                                    Catch exsave As Exception
                                        Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarText = Me.m_SharedActions.m_boi.Portal.Application.m_StartItem.GetCaptionByKey("Aborting...")
                                        Try
                                            Me.m_SharedActions.m_boi.Portal.CloseItems(items, Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider)
                                        Catch
                                        End Try
                                        Throw
                                    Finally
                                        bcs.Execute()
                                    End Try
                                End Using
                            Finally
                                ' Progress is completed and hidden whether saving succeeded or
                                ' failed.
                                Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarPercent = 100
                                Me.m_SharedActions.m_boi.Portal.Application.ProgressBarProvider.ProgressBarVisible = False
                            End Try

                            ' The remaining count is passed as the "Count" replacement of the
                            ' message key.
                            If cnt > 0 Then
                                Dim replaceTable As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                                replaceTable("Count") = cnt

                                Menus.m_ControlDataProvider.GetInteractive(Of IInteractive)().ShowInformation(New ShowInformationInfo() With {
                                    .Message = "ActionWasNotPerformedOnAllItems",
                                    .Title = "Action",
                                    .ReplaceTable = replaceTable})
                            End If

                        Else  'mulitplesharings
                            ' Single-item path: the item shown by the control data provider is
                            ' reused when it has this entry's ID; otherwise the item is opened
                            ' here.
                            Dim Id As Long = m_aci.m_ControlDataProvider.ID
                            Dim item As BusinessItem
                            If Me.m_ItemID = Id AndAlso TypeOf m_aci.m_ControlDataProvider Is BusinessItem Then
                                item = TryCast(m_aci.m_ControlDataProvider, BusinessItem)
                            Else
                                item = Me.Menus.m_ControlDataProvider.Portal.OpenItem(Me.m_ItemID, DirectCast(sender, ActionMenuItem).OpenStyle, Me.m_boi)
                            End If
                            Me.m_aci.SetRelatedItem(Me.m_ItemID, Me.m_boi.ID)

                            Try
                                Dim bc_oldaci As ActionCallerInfo = item.ActionCallerInfo
                                ' The opened item becomes the calling object, so later source
                                ' lookups read from it.
                                Me.SharedActions.SetCallingObject(item)

                                m_aci.CallingObject = item

                                Try
                                    item.CallOnActionInvoke(Me)
                                Catch bwex As BW2CancelledException
                                    Throw
                                Catch ex As Exception
                                    Throw New BW2ActionInvocationException(CurrentCaption, "OnSharedActionInvoke", item.GetType.FullName, ex)
                                End Try

                                ' Only items opened here are closed afterwards, and only if the
                                ' item or its host form is not visible. Reserved items are saved
                                ' and closed, others are just closed, and items shown to the user
                                ' stay open.
                                If Me.m_ItemID <> Id Then
                                    If Not item.IsClosed Then
                                        If item.Reserved Then
                                            If Not item.Visible OrElse Not item.Host.GetForm.Visible Then
                                                item.SaveAndClose()
                                            End If
                                        Else
                                            If Not item.Visible OrElse Not item.Host.GetForm.Visible Then
                                                item.Close()
                                            End If
                                        End If
                                        item.ActionCallerInfo = bc_oldaci
                                    End If
                                Else
                                    If Not item.IsClosed Then
                                        item.ActionCallerInfo = bc_oldaci
                                    End If
                                End If
                            Catch ex As Exception
                                Dim s As String = ex.Message

                                Try
                                    m_boi.Portal.Application.EndHourglass()

                                    If Not item.IsClosed AndAlso Me.m_ItemID <> Id Then
                                        item.Close()
                                    End If
                                    Me.Menus.m_ControlDataProvider.GetInteractive(Of IInteractive)().ShowInformation(New ShowInformationInfo() With {
                                        .Message = s,
                                        .Title = "Action",
                                        .IsExclamation = True})
                                Finally
                                    m_boi.Portal.Application.Hourglass()
                                End Try
                            End Try
                        End If

                    End If


                Finally
                    ' Always ends the busy cursor; timing is logged with a clock-time prefix and
                    ' elapsed milliseconds, and any logging failure is ignored.
                    Me.m_boi.Portal.Application.EndHourglass()
                    If Portal.LogGetTables Then
                        Try
                            Dim dtEnd = System.DateTime.Now
                            Portal.Trace.LogTiming(Format(dtEnd, "HH:mm:ss.ffff") & logkey, CInt(dtEnd.Subtract(dtUsage).TotalMilliseconds))
                        Catch

                        End Try
                    End If
                End Try
            End Sub

        End Class
        ''' <summary>
        ''' Creates an entry bound to this SharedActions, m_boi and m_id, with the type taken from
        ''' Tools.ReflectionInfo.ExecutingType at the moment of creation, and appends it under the
        ''' parent.
        ''' </summary>
        Public Function AddActionToMenu(ByVal ParentActionMenuItem As Tools.MenuItem, _
            ByVal ActionKey As String, _
            ByVal ActionCaptionKey As String, _
            Optional ByVal ActionPictureName As String = "", _
            Optional ByVal ActionToolTipTextKey As String = "", _
            Optional ByVal CustomData As Object = Nothing, _
            Optional ByVal ShowInToolBar As ActionInfo.ActionShowInToolbar = ActionInfo.ActionShowInToolbar.No, _
            Optional ByVal ShowInControl As ActionInfo.ControlActionAvailability = ActionInfo.ControlActionAvailability.MultipleSelect) As ActionMenuItem

            Dim m As New ActionMenuItem(ParentActionMenuItem.Menus, ActionKey, ActionCaptionKey, _
                ActionPictureName, ActionToolTipTextKey)
            ' Stores CustomData in the entry's default indexed property, keyed by the entry
            ' itself.
            m(m) = CustomData
            m.m_SharedActions = Me

            m.SetRelations(Me.m_boi, Me.m_id, Tools.ReflectionInfo.ExecutingType)

            ParentActionMenuItem.AddItem(m)

            Return m
        End Function

        ''' <summary>
        ''' Like the overload above, but records the method and uses its declaring type; for a
        ''' shared entry, a click then goes to Actions.InvokeAction.
        ''' </summary>
        Public Function AddActionToMenu(ByVal ParentActionMenuItem As Tools.MenuItem, _
            ByVal method As System.Reflection.MethodInfo, _
            ByVal ActionKey As String, _
            ByVal ActionCaptionKey As String, _
            Optional ByVal ActionPictureName As String = "", _
            Optional ByVal ActionToolTipTextKey As String = "", _
            Optional ByVal CustomData As Object = Nothing, _
            Optional ByVal ShowInToolBar As ActionInfo.ActionShowInToolbar = ActionInfo.ActionShowInToolbar.No, _
            Optional ByVal ShowInControl As ActionInfo.ControlActionAvailability = ActionInfo.ControlActionAvailability.MultipleSelect) As ActionMenuItem

            Dim m As New ActionMenuItem(ParentActionMenuItem.Menus, ActionKey, ActionCaptionKey, _
                ActionPictureName, ActionToolTipTextKey)
            m(m) = CustomData
            m.m_MethodInfo = method
            m.m_SharedActions = Me

            m.SetRelations(Me.m_boi, Me.m_id, method.DeclaringType)

            ParentActionMenuItem.AddItem(m)

            Return m
        End Function

        Public Sub AddSeparatorToMenu(ByVal ParentActionMenuItem As Tools.MenuItem)
            ParentActionMenuItem.AddSeparator()
        End Sub

#End Region
#Region " Add ** Shared ** Actions To Menu (Public) "

        ''' <summary>
        ''' Same entry as AddActionToMenu, but with SharedInvokeOnly switched on, so a click takes
        ''' the shared path whenever a type is known.
        ''' </summary>
        Public Function AddSharedActionToMenu(ByVal ParentActionMenuItem As Tools.MenuItem, _
            ByVal ActionKey As String, _
            ByVal ActionCaptionKey As String, _
            Optional ByVal ActionPictureName As String = "", _
            Optional ByVal ActionToolTipTextKey As String = "", _
            Optional ByVal CustomData As Object = Nothing, _
            Optional ByVal ShowInToolBar As ActionInfo.ActionShowInToolbar = ActionInfo.ActionShowInToolbar.No, _
            Optional ByVal ShowInControl As ActionInfo.ControlActionAvailability = ActionInfo.ControlActionAvailability.MultipleSelect) As ActionMenuItem

            Dim m = Me.AddActionToMenu(ParentActionMenuItem, ActionKey, ActionCaptionKey, ActionPictureName, _
            ActionToolTipTextKey, CustomData, ShowInToolBar, ShowInControl)
            m.SharedInvokeOnly = True

            Return m
        End Function

        ''' <summary>
        ''' Method-based variant of the shared entry; with m_MethodInfo set, a click is handed to
        ''' Actions.InvokeAction.
        ''' </summary>
        Public Function AddSharedActionToMenu(ByVal ParentActionMenuItem As Tools.MenuItem, _
            ByVal method As System.Reflection.MethodInfo, _
            ByVal ActionKey As String, _
            ByVal ActionCaptionKey As String, _
            Optional ByVal ActionPictureName As String = "", _
            Optional ByVal ActionToolTipTextKey As String = "", _
            Optional ByVal CustomData As Object = Nothing, _
            Optional ByVal ShowInToolBar As ActionInfo.ActionShowInToolbar = ActionInfo.ActionShowInToolbar.No, _
            Optional ByVal ShowInControl As ActionInfo.ControlActionAvailability = ActionInfo.ControlActionAvailability.MultipleSelect) As ActionMenuItem

            Dim m = Me.AddActionToMenu(ParentActionMenuItem, method, ActionKey, ActionCaptionKey, ActionPictureName, _
            ActionToolTipTextKey, CustomData, ShowInToolBar, ShowInControl)
            m.SharedInvokeOnly = True

            Return m
        End Function
#End Region
    End Class

End Namespace
