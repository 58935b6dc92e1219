' Creates attachment items, either under a parent business item or standalone on the portal. It
' also tracks per-item busy counters that raise an event when an item changes between idle and
' busy, and queues SQL that recounts attachment-count columns when a parent item is deleted. A
' null manager answers every member with nothing. Subclasses supply the attachment business object
' guid and the delete, query, lookup and cleanup members. The constructor wires application logoff
' to the OnExit hook. The short CreateAttachmentItem overload wraps its parent and delegates to
' the full overload, which links the new item to its parent before the OnCreateAttachmentItem hook
' runs.
Imports System.Globalization

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects
    Public MustInherit Class AttachmentManagerBase
        Implements OblaTec.BW2Browser.BusinessObjects.AttachmentManager

        Private m_portal As Portal
        ''' <summary>
        ''' Maps an item ID to an Integer counter. A missing key reads as Nothing, which CInt turns
        ''' into 0, so unknown items count as idle without needing an entry.
        ''' </summary>
        Protected m_busyItems As Hashtable = New Hashtable()
        Private m_allowBGProcessing As Boolean = True

        Public Sub New(portal As Portal)
            m_portal = portal

            ' Subscribed once per instance, so OnExit runs for every Logoff the portal's
            ' application raises after construction.
            AddHandler m_portal.Application.Logoff, AddressOf Application_Logoff
        End Sub

        Protected ReadOnly Property Portal As Portal
            Get
                Return m_portal
            End Get
        End Property

        Public MustOverride ReadOnly Property AttachmentBusinessObjectGuid() As String Implements AttachmentManager.AttachmentBusinessObjectGuid

        Private Sub Application_Logoff()
            OnExit()
        End Sub

        ''' <summary>
        ''' Empty hook that subclasses override to release their state at logoff.
        ''' </summary>
        Protected Overridable Sub OnExit()

        End Sub

        ''' <summary>
        ''' Empty hook called last in the full CreateAttachmentItem, after parent linking and the
        ''' parent's adding notification. It receives the parent's BusinessItem, or Nothing for a
        ''' standalone item.
        ''' </summary>
        Protected Overridable Sub OnCreateAttachmentItem(ByVal item As AttachmentItem, Optional parent As BusinessItem = Nothing)

        End Sub

        Public Overloads Overridable Function CreateAttachmentItem(Optional parent As BusinessItem = Nothing) As AttachmentItem Implements AttachmentManager.CreateAttachmentItem
            ' A parent that already implements IAttachmentParent is passed through unchanged; any
            ' other value, including Nothing, is wrapped in AttachmentParent. This path therefore
            ' never hands the full overload a Nothing parent.
            Dim ap As IAttachmentParent = Nothing
            If TypeOf parent Is IAttachmentParent Then
                ap = parent
            End If

            If ap Is Nothing Then
                ap = New AttachmentParent(parent)
            End If

            ' Uses no subrequest suppression and no predefined document guid.
            Return CreateAttachmentItem(ap, False, Nothing)
        End Function

        Public Overloads Overridable Function CreateAttachmentItem(parent As IAttachmentParent, suppressSubrequests As Boolean, documentGuid As String) As AttachmentItem Implements AttachmentManager.CreateAttachmentItem
            Dim item As AttachmentItem

            ' With a business item, the item is created through that parent. Otherwise it is
            ' created on the portal, which is the only branch that can use documentGuid; a
            ' non-empty guid in the parent branch throws.
            If parent IsNot Nothing AndAlso parent.BusinessItem IsNot Nothing Then 'attachment with parent
                If Not String.IsNullOrEmpty(documentGuid) Then
                    Throw New NotImplementedException("Attachment with a predefined guid cannot be created on in the context of an item")
                End If

                item = parent.BusinessItem.CreateItem(AttachmentBusinessObjectGuid, suppressSubrequests)
            Else 'standalone attachment
                item = m_portal.CreateItem(AttachmentBusinessObjectGuid, documentGuid, suppressSubrequests)
            End If

            If parent IsNot Nothing Then
                item.SetAttachmentParent(parent)

                ' The numeric ID is preferred. When it is 0, a non-empty guid is wrapped in a
                ' ResolveID instead, and when both are absent no attached-to ID is set.
                If parent.UniqueId.Id <> 0 Then
                    item.SetAttachedToID(parent.UniqueId.Id)
                ElseIf Not String.IsNullOrEmpty(parent.UniqueId.Guid) Then
                    item.SetAttachedToID(New ResolveID(parent.UniqueId))
                End If

                If parent.BusinessItem IsNot Nothing Then
                    ' The parent business item is notified only after the attachment is fully
                    ' linked, so handlers see the parent and attached-to ID already in place.
                    parent.BusinessItem.RaiseOnAddingAttachment(item)
                End If
            End If

            OnCreateAttachmentItem(item, If(parent IsNot Nothing, parent.BusinessItem, Nothing))

            Return item
        End Function

        ''' <summary>
        ''' Only queues statements in dbs and executes nothing itself. The first pass maps each
        ''' table name, lower-cased, to its ID property. The second pass recounts every property
        ''' ending in "_attachmentcount" whose table has such an ID. Example: parentID 42, count
        ''' property C in table T with ID property K gives "UPDATE T SET C=(SELECT COUNT(*) FROM
        ''' terpDocumentsLinks WHERE DocumentLink_Item_ID=42) WHERE K=42".
        ''' </summary>
        Public Shared Sub OnDeleteParentItemUpdateAttachmentCount(ByVal portal As Portal, ByVal dbs As DBScript, ByVal parentID As Long, ByVal parentBOID As Long)
            Dim BOI As BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos(parentBOID)
            Dim PI As PropertyInfo
            Dim IDProperties As Hashtable = New Hashtable
            Dim i As Integer
            Dim updateSQL As Boolean

            'Fill Hashtable with all ID properties for this BusinessItem
            For i = 0 To BOI.PropertyInfos.Count - 1
                PI = BOI.PropertyInfos(i)

                If PI.m_PropertyType = PropertyInfo.PropertyTypeEnum.ID Then
                    ' If several ID properties share one table, the last one in PropertyInfos
                    ' wins.
                    IDProperties(PI.m_Table.ToLower(CultureInfo.InvariantCulture)) = PI.m_Name
                End If
            Next

            'Update all AttachmentCount properties
            For i = 0 To BOI.PropertyInfos.Count - 1
                PI = BOI.PropertyInfos(i)

                If PI.m_Name.EndsWith("_attachmentcount", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Count properties whose table has no ID property are skipped, because no
                    ' WHERE clause can be built for them.
                    If IDProperties.ContainsKey(PI.m_Table.ToLower(CultureInfo.InvariantCulture)) Then
                        dbs.AddSQL("UPDATE " + PI.m_Table + " SET " + PI.m_Name + "=(SELECT COUNT(*) FROM terpDocumentsLinks WHERE DocumentLink_Item_ID=" + CStr(parentID) + ") WHERE " + CStr(IDProperties(PI.m_Table.ToLower(CultureInfo.InvariantCulture))) + "=" + CStr(parentID))

                        updateSQL = True
                    End If
                End If
            Next

            ' An update event is posted only if at least one UPDATE was queued.
            ' AllowServerEventsCreateUpdateDelete chooses between a server event and a local
            ' event.
            If updateSQL Then
                If BOI.AllowServerEventsCreateUpdateDelete Then
                    portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, parentID, BOI.ID, portal.User.ID)
                Else
                    portal.PostLocalServerEvent(dbs, ServerEventEnum.UpdateEvent, parentID, BOI.ID, portal.User.ID)
                End If
            End If
        End Sub

        Public Overridable Function IsBusy(ByVal ItemID As Long) As Boolean Implements AttachmentManager.IsBusy
            ' Busy means a counter above zero, so nested operations on one item keep it busy until
            ' all of them finish.
            Return CInt(m_busyItems(ItemID)) > 0
        End Function

        ''' <summary>
        ''' Counts nested begin/end calls per item and raises BusyStateChanged only on a transition.
        ''' Example: increment, increment, decrement, decrement gives counters 1, 2, 1, 0. Events
        ''' fire only at 1 (busy True) and at 0 (busy False).
        ''' </summary>
        Public Sub ModifyBusy(ByVal ItemID As Long, increment As Boolean)
            Dim delta As Integer = -1

            If increment Then
                delta = 1
            End If

            Dim newState As Integer = CInt(m_busyItems(ItemID)) + delta

            m_busyItems(ItemID) = newState

            If (Not increment AndAlso newState = 0) OrElse (increment AndAlso newState = 1) Then
                RaiseEvent BusyStateChanged(ItemID, newState > 0)
            End If
        End Sub

        Public Event BusyStateChanged(ByVal ItemID As Long, ByVal isBusy As Boolean) Implements AttachmentManager.BusyStateChanged

        ''' <summary>
        ''' Only stored here; this class reads it nowhere, so any effect comes from subclasses or
        ''' callers.
        ''' </summary>
        Property AllowBackgroundProcessing() As Boolean Implements AttachmentManager.AllowBackgroundProcessing
            Get
                Return m_allowBGProcessing
            End Get
            Set(value As Boolean)
                m_allowBGProcessing = value
            End Set
        End Property

        Public MustOverride Sub OnDeleteParentItems(ByVal ItemIDs() As Long, ByVal DeleteInfo As DeleteInfo) Implements AttachmentManager.OnDeleteParentItems
        Public MustOverride Sub OnDeleteParentItemsSQL(ByVal SelectItemIDSubQuery As String, ByVal dbs As DBScript) Implements AttachmentManager.OnDeleteParentItemsSQL
        Public MustOverride Function OnGetAttachedItemsSQL(ByVal itemID As Long, ByVal BOI As BusinessObjectInfo) As String Implements AttachmentManager.OnGetAttachedItemsSQL
        Public MustOverride Sub OnSetAttachedItem(ByRef attachment As BusinessItem.AttachmentStruct, ByVal t As Table, ByVal index As Integer) Implements AttachmentManager.OnSetAttachedItem
        Public MustOverride Function GetAttachment(ByVal AttachmentOf_Item_ID As Long, Optional filename As String = "") As AttachmentItem Implements AttachmentManager.GetAttachment
        Public MustOverride Sub CleanupCachedDocuments(policy As AttachmentManager.CleanupPolicy) Implements AttachmentManager.CleanupCachedDocuments
    End Class

    ''' <summary>
    ''' Every member returns Nothing, an empty string or False, or does nothing, and
    ''' BusyStateChanged is never raised.
    ''' </summary>
    Public Class NullAttachmentManagerBase
        Implements AttachmentManager

        Public ReadOnly Property AttachmentBusinessObjectGuid As String Implements AttachmentManager.AttachmentBusinessObjectGuid
            Get
                Return "5ca5cde0-907e-4ef8-833b-b7a5877682b8"
            End Get
        End Property

        Public Function CreateAttachmentItem(Optional parent As BusinessItem = Nothing) As AttachmentItem Implements AttachmentManager.CreateAttachmentItem
            Return Nothing
        End Function

        Public Function CreateAttachmentItem(parent As IAttachmentParent, suppressSubrequests As Boolean, documentGuid As String) As AttachmentItem Implements AttachmentManager.CreateAttachmentItem
            Return Nothing
        End Function

        Public Sub OnDeleteParentItems(ItemIDs() As Long, DeleteInfo As DeleteInfo) Implements AttachmentManager.OnDeleteParentItems
            'do nothing
        End Sub

        Public Sub OnDeleteParentItemsSQL(SelectItemIDSubQuery As String, dbs As DBScript) Implements AttachmentManager.OnDeleteParentItemsSQL
            'do nothing
        End Sub

        Public Function OnGetAttachedItemsSQL(ByVal itemID As Long, BOI As BusinessObjectInfo) As String Implements AttachmentManager.OnGetAttachedItemsSQL
            Return ""
        End Function

        Public Sub OnSetAttachedItem(ByRef attachment As BusinessItem.AttachmentStruct, t As Table, index As Integer) Implements AttachmentManager.OnSetAttachedItem
            'do nothing
        End Sub

        Public Function GetAttachment(AttachmentOf_Item_ID As Long, Optional filename As String = "") As AttachmentItem Implements AttachmentManager.GetAttachment
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike the other members here, this one is Overridable, so a subclass can report busy
        ''' items.
        ''' </summary>
        Public Overridable Function IsBusy(ByVal ItemID As Long) As Boolean Implements AttachmentManager.IsBusy
            Return False
        End Function

        Public Event BusyStateChanged(ByVal ItemID As Long, ByVal isBusy As Boolean) Implements AttachmentManager.BusyStateChanged

        Public Sub CleanupCachedDocuments(policy As AttachmentManager.CleanupPolicy) Implements AttachmentManager.CleanupCachedDocuments
            'do nothing
        End Sub

        ''' <summary>
        ''' The setter discards its value, so reads always return False.
        ''' </summary>
        Property AllowBackgroundProcessing As Boolean Implements AttachmentManager.AllowBackgroundProcessing
            Get
                Return False
            End Get
            Set(value As Boolean)
                'do nothing
            End Set
        End Property
    End Class
End Namespace
