' Collects the items of one delete run together with the SQL and selects that go with it. Callers
' enter through DeleteItem, which passes the item to the portal's CollectDeleteItem, or through
' DeleteItemUnchecked, which checks permissions and runs the business object's own delete handler.
' Once that handler returns, the item is recorded in delHT, IDlist and coll; DeleteLater only
' notes candidates in todelHT. SQL gathers in the DBScript passed in, in a lazily created
' before-delete script and in m_selects, while a shared custom-item table carries per-run values
' such as force-delete marks and the caller info used to ask once for a delete reason.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.ObjectModel


Public Class DeleteInfo
    Implements IDisposable

    Public Event AfterDeletePerformed(ByVal DeleteInfo As DeleteInfo)

    Friend m_portal As Portal
    Friend m_dbs As DBScript
    Friend m_dbsBeforeDelete As DBScript
    ''' <summary>
    ''' Maps item id to its BusinessObjectInfo; the default IsDeleting property reads it.
    ''' </summary>
    Friend coll As New Hashtable
    ''' <summary>
    ''' Ids queued by DeleteLater, mapped to their business object id; an id leaves this table once
    ''' DeleteItemUnchecked records it as deleted.
    ''' </summary>
    Friend todelHT As New Hashtable
    ''' <summary>
    ''' Ids whose delete handler has finished, mapped to their business object id; a hit here makes
    ''' a repeated DeleteItemUnchecked return at once.
    ''' </summary>
    Friend delHT As New Hashtable
    ''' <summary>
    ''' Ids whose delete handler is running right now, so that a nested request for the same id
    ''' returns instead of recursing.
    ''' </summary>
    Friend deletingHT As New Hashtable
    ''' <summary>
    ''' Finished ids in the order their handlers completed.
    ''' </summary>
    Friend IDlist As New ArrayList
    Friend refcollstm As New Hashtable
    Friend checkstms As New Hashtable
    Friend tsnodes As New Hashtable
    Friend parentUpdates As New Dictionary(Of String, (Parent As ItemUniqueId, Old As ItemUniqueId))

    Friend Sub New(ByVal portal As Portal, ByVal dbs As DBScript)

        m_portal = portal
        m_dbs = dbs
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        ' Resume Next keeps every later release step running even if one of them throws.
        On Error Resume Next
        m_portal = Nothing
        If m_dbs IsNot Nothing Then
            m_dbs.Dispose()
        End If
        m_dbs = Nothing
        If m_dbsBeforeDelete IsNot Nothing Then
            m_dbsBeforeDelete.Dispose()
        End If
        m_dbsBeforeDelete = Nothing
        m_resultset = Nothing
        coll.Clear()
        todelHT.Clear()
        delHT.Clear()
        deletingHT.Clear()
        IDlist.Clear()
        refcollstm.Clear()
        checkstms.Clear()
        tsnodes.Clear()
        parentUpdates.Clear()
        m_customHT.Clear()
        coll = Nothing
        delHT = Nothing
        deletingHT = Nothing
        IDlist = Nothing
        refcollstm = Nothing
        checkstms = Nothing
        tsnodes = Nothing
        parentUpdates = Nothing
        m_customHT = Nothing

    End Sub

    Public Function GetCallingBusinessItem() As BusinessObjects.BusinessItem
        Dim aci As BusinessObjects.ActionCallerInfo = m_customHT("ActionCallerInfo")
        If aci IsNot Nothing Then Return aci.GetCallingBusinessItem(False)
        Return Nothing
    End Function

    Friend Sub DeletePerformed()

        RaiseEvent AfterDeletePerformed(Me)
    End Sub

    Public Sub DeleteLater(ByVal itemID As Long, ByVal itemBOID As Long)

        todelHT(itemID) = itemBOID
    End Sub

    Public Sub DeleteItem(ByVal uniqueId As ItemUniqueId)
        ' Both parts must be non-zero, and the Boid is only looked up after this check.
        If uniqueId.Id = 0 OrElse uniqueId.Boid = 0 Then
            Throw New ArgumentException("uniqueId")
        End If
        DeleteItem(uniqueId.Id, m_portal.ConfigurationInfo.BusinessObjectInfos(uniqueId.Boid))
    End Sub
    Public Sub DeleteItem(ByVal itemID As Long, ByVal itemBOID As Long)

        ' A zero id means no item and is ignored silently, unlike the ItemUniqueId overload, which
        ' throws.
        If itemID = 0 Then Return
        DeleteItem(itemID, m_portal.ConfigurationInfo.BusinessObjectInfos(itemBOID))
    End Sub

    Public Sub DeleteItem(ByVal itemID As Long, ByVal boi As BusinessObjectInfo)

        If itemID = 0 Then Return

        ' The flag is cleared so IsDeletingUnchecked reads False while the portal collects.
        ' Finally restores it, so a call nested inside an unchecked delete gets its state back
        ' even when collection throws.
        Dim b = m_deletingUnchecked
        m_deletingUnchecked = False

        Try
            m_portal.CollectDeleteItem(itemID, boi, Me)
        Finally
            m_deletingUnchecked = b
        End Try
    End Sub

    Private m_deletingUnchecked As Boolean = False

    Public Sub DeleteItemUnchecked(ByVal itemID As Long, ByVal itemBOID As Long)
        If itemID = 0 Then Return
        DeleteItemUnchecked(itemID, m_portal.ConfigurationInfo.BusinessObjectInfos(itemBOID))
    End Sub

    Public Sub DeleteItemUnchecked(ByVal itemID As Long, ByVal boi As BusinessObjectInfo)

        If itemID = 0 Then Return
        ' Already deleted in this run, so the permission checks are not repeated.
        If delHT.ContainsKey(itemID) Then Return
        ' Both permission checks must pass; either failure throws a BW2SecurityException that
        ' carries a dependency on the business object id.
        If Not m_portal.User.HasPermission(boi.SecurityGroupGUID, ItemPermission.delete, boi, itemID, Nothing) Then
            Throw New BW2SecurityException("no delete permission", New PelriVexException("no delete permission", New Portal.Dependency(boi.ID, 0)))
        End If
        If Not m_portal.User.HasItemPermissionDelete(boi, itemID) Then
            Throw New BW2SecurityException("no delete permission", New PelriVexException("no delete permission", New Portal.Dependency(boi.ID, 0)))
        End If
        ' The re-entry guard sits after the permission checks, so a nested call for the same id is
        ' still checked before it returns.
        If deletingHT.ContainsKey(itemID) Then Return

        deletingHT(itemID) = boi.ID
        Dim b = m_deletingUnchecked
        m_deletingUnchecked = True
        Try
            boi.DeleteItem(itemID, Me)
        Finally
            m_deletingUnchecked = b
            ' The running mark is removed even when the handler throws, so a later attempt for the
            ' same id is not blocked.
            deletingHT.Remove(itemID)
        End Try

        ' The item is recorded only when the handler returned without throwing, and recording also
        ' drops any queued DeleteLater entry for it.
        If Not delHT.ContainsKey(itemID) Then
            delHT(itemID) = boi.ID
            IDlist.Add(itemID)
            todelHT.Remove(itemID)
            If Not coll.ContainsKey(itemID) Then coll.Add(itemID, boi)
        End If
    End Sub

    ''' <summary>
    ''' True only once a handler has finished for the id, so it is still False while that id's own
    ''' handler runs.
    ''' </summary>
    Default Public ReadOnly Property IsDeleting(ByVal id As Long) As Boolean
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return coll.ContainsKey(id)
        End Get
    End Property

    Public ReadOnly Property IsDeletingUnchecked As Boolean
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_deletingUnchecked
        End Get
    End Property

    Friend m_hardDelete As Boolean = False

    Public Property HardDelete As Boolean
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_hardDelete
        End Get
        <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Boolean)
            m_hardDelete = Value
        End Set
    End Property

    ''' <summary>
    ''' The item (and its business object) whose delete this run carries out, as the item's own
    ''' delete handler names it.
    ''' </summary>
    Public Property OwnerItemID As Long
    Public Property OwnerBusinessObjectID As Long

    Public ReadOnly Property AdditionalDBScript As DBScript
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_dbs
        End Get
    End Property

    Public ReadOnly Property BeforeDeleteDBScript As DBScript
        <System.Diagnostics.DebuggerStepThrough()> Get
            ' Created on first read; Dispose releases it only if it was created.
            If m_dbsBeforeDelete Is Nothing Then
                m_dbsBeforeDelete = Portal.CreateDBScript()
            End If
            Return m_dbsBeforeDelete
        End Get
    End Property

    Private m_customHT As New Hashtable
    ''' <summary>
    ''' Replaces the table outright, so later CustomItem reads and writes go to the caller's table.
    ''' </summary>
    Public Sub SetCustomItems(ByVal ht As Hashtable)

        m_customHT = ht
    End Sub

    Public Sub AddSQL(ByVal stm As String)

        m_dbs.AddSQL(stm)
    End Sub

    Friend m_resultset As ResultSet = Nothing
    Friend m_selects As New ArrayList

    Public Sub AddSelect(ByVal key As String, ByVal selectStatement As String)

        m_selects.Add(New DictionaryEntry(key, selectStatement))
    End Sub

    Public Sub AddSelectIgnoreException(ByVal key As String, ByVal selectStatement As String)
        ' Goes into the same list as AddSelect, so both kinds keep their order of addition; the
        ' '!' prefix marks the entry.
        m_selects.Add(New DictionaryEntry(key, "!" & selectStatement))
    End Sub


    Public ReadOnly Property Portal As Portal
        <System.Diagnostics.DebuggerStepThrough()> Get

            Return m_portal
        End Get
    End Property

    Public Property CustomItem(ByVal key) As Object
        <System.Diagnostics.DebuggerStepThrough()> Get

            Return m_customHT(key)
        End Get
        <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Object)

            ' Setting Nothing removes the key, and reading a missing key from a Hashtable yields
            ' Nothing.
            If Value Is Nothing Then
                m_customHT.Remove(key)
            Else
                m_customHT(key) = Value
            End If
        End Set
    End Property

    Public ReadOnly Property ResultSet As ResultSet
        Get

            Return m_resultset
        End Get
    End Property

    Public Sub SetForceDelete(ByVal itemID As Long)

        CustomItem("FORCE_DELETE_" & itemID) = itemID
    End Sub

    Public Function IsForceDelete(ByVal itemID As Long) As Boolean

        ' CInt(Nothing) is 0, so an id never marked gives False; SetForceDelete(42) stores 42
        ' under "FORCE_DELETE_42", which gives True.
        Return CInt(CustomItem("FORCE_DELETE_" & itemID)) <> 0
    End Function

    ''' <summary>
    ''' Loops until the user enters a non-empty reason of at most 200 characters, or cancels.
    ''' </summary>
    Private Function GetReason(Optional aci As BusinessObjects.ActionCallerInfo = Nothing) As String
        Dim answer As String = String.Empty
        Dim app As IInteractive = ContainerFactory.GetItem(Of IInteractive)
        Do
            ' The previous answer is prefilled, and a Nothing result is taken as cancel.
            answer = Application.InputTextBox(Portal.Application.StartItem, "DeleteReasonForAll", "Prime", "msgbox2", answer)?.Trim()
            If answer Is Nothing Then
                If aci IsNot Nothing Then
                    aci.MultiActionAnswer = Forms.MessageBoxButton.Cancel
                End If

                Throw New BusinessObjects.BW2CancelledByUserException("User cancelled")
            ElseIf answer = String.Empty Then
                Portal.Application.StartItem.ShowInformation(Of IInteractive)("DeleteReasonMandatory", "Prime", False)
            ElseIf answer.Length > 200 Then
                Portal.Application.StartItem.ShowInformation(Of IInteractive)("DeleteReasonTooLong", "Prime", False)
                answer = answer.Substring(0, 200)
            Else
                Exit Do
            End If
        Loop
        Return answer
    End Function

    Public Function GetDeleteReason() As String
        Dim aci = DirectCast(CustomItem("ActionCallerInfo"), BusinessObjects.ActionCallerInfo)
        If aci Is Nothing Then
            Return GetReason()
        End If


        Dim result As String = String.Empty
        ' In a multi-item action, only the first call asks. Its answer is stored on the caller
        ' info and YesToAll is set, so later items reuse the stored reason.
        If aci.MultiActionAnswer <> Forms.MessageBoxButton.YesToAll Then
            result = GetReason(aci)
            aci("DeleteReason") = result
            aci.MultiActionAnswer = Forms.MessageBoxButton.YesToAll
        Else
            result = aci("DeleteReason").ToString()
        End If
        Return result

    End Function

End Class
