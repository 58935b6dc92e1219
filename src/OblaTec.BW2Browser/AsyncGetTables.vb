' Adapters that receive table results from an AsyncGetTableProvider through IAsyncGetTableConsumer
' and republish them as events. AsyncGetTableConsumer forwards each callback one to one and adds
' itself as the consumer argument. AsyncGetMultipleTablesConsumer collects one table per expected
' name and raises its data event only once every name has been filled. Failures are forwarded with
' the ByRef retry flag, so handlers can set it and the provider can read it back.
Imports OblaTec.BW2Browser.Tools

Public Class AsyncGetTableConsumer
    Implements IAsyncGetTableConsumer
    Public Event AsyncDataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal customObject As Object, ByVal table As OblaTec.BW2Browser.Tools.Table)
    Public Event AsyncDataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal customObject As Object, ByVal ex As Exception, ByRef retry As Boolean)
    Public Event Disposed(ByVal sender As Object, ByVal e As EventArgs) Implements IAsyncGetTableConsumer.Disposed

    Public Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Table) Implements IAsyncGetTableConsumer.DataAvailable
        RaiseEvent AsyncDataAvailable(AsyncGetTableProvider, Me, customObject, t)
    End Sub

    Public Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As Exception, ByRef retry As Boolean) Implements IAsyncGetTableConsumer.DataRequestFailed
        ' Retry is passed ByRef through the event, so a handler's change reaches the provider that
        ' called this method.
        RaiseEvent AsyncDataRequestFailed(AsyncGetTableProvider, Me, customObject, ex, retry)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RaiseEvent Disposed(Me, New EventArgs)
    End Sub

End Class

Public Class AsyncGetMultipleTablesConsumer
    Implements IAsyncGetTableConsumer
    ''' <summary>
    ''' Both dictionaries are keyed by the constructor's table names and hold the same keys; a
    ''' duplicate name makes Add throw.
    ''' </summary>
    Private tables As Dictionary(Of String, Table)
    Private tablesLoaded As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Handed back unchanged in AsyncDataAvailable in place of the per-request custom objects.
    ''' </summary>
    Private customData As Object

    Public Sub New(ByVal tableNames As String(), ByVal customData As Object)
        tables = New Dictionary(Of String, Table)(tableNames.Length - 1)
        tablesLoaded = New Dictionary(Of String, Boolean)(tableNames.Length - 1)
        For i As Integer = 0 To tableNames.Length - 1
            tables.Add(tableNames(i), Nothing)
            tablesLoaded.Add(tableNames(i), False)
        Next
        Me.customData = customData
    End Sub

    Public Event AsyncDataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTablesConsumer As AsyncGetMultipleTablesConsumer, ByVal customObject As Object, ByVal tables As Dictionary(Of String, OblaTec.BW2Browser.Tools.Table))
    Public Event AsyncDataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTablesConsumer As AsyncGetMultipleTablesConsumer, ByVal ex As Exception, ByRef retry As Boolean)
    Public Event Disposed(ByVal sender As Object, ByVal e As EventArgs) Implements IAsyncGetTableConsumer.Disposed

    Public Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Table) Implements IAsyncGetTableConsumer.DataAvailable
        ' The per-request custom object is matched by its string form against the expected table
        ' names.
        Dim key As String = Convert.ToString(customObject)
        If tables.ContainsKey(key) Then
            tables(key) = t
            tablesLoaded(key) = True
        Else
            ' This flag is local, so whatever a handler sets it to is discarded.
            Dim retry As Boolean = False
            DataRequestFailed(AsyncGetTableProvider, customObject, New Exception(String.Format("Table name [{0}] not expected", key)), retry)
        End If
        ' Logical AND over all load flags: once one is False, it stays False.
        Dim allDone As Boolean = True
        For Each b As Boolean In tablesLoaded.Values
            allDone = If(Not allDone, False, b)
        Next
        If Not allDone Then Return
        ' With names A and B, A's arrival returns early and B's arrival raises. Flags are never
        ' reset, so any later arrival raises again.
        RaiseEvent AsyncDataAvailable(AsyncGetTableProvider, Me, customData, tables)
    End Sub

    Public Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As Exception, ByRef retry As Boolean) Implements IAsyncGetTableConsumer.DataRequestFailed
        ' The per-request custom object is not passed on, so handlers get only the exception.
        RaiseEvent AsyncDataRequestFailed(AsyncGetTableProvider, Me, ex, retry)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RaiseEvent Disposed(Me, New EventArgs)
    End Sub

End Class
