Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

''' <summary>
''' The requests controls make of the interaction component that are built from the other
''' requests: showing items (opened or created on the caller's portal) and reporting errors.
''' </summary>
Public Module InteractiveExtensions

    ''' <summary>
    ''' Creates a new item of BOInfo on behalf of source (its container's item creates it, inside
    ''' the script dbs when one is given) and shows it. Returns the item, or Nothing.
    ''' </summary>
    <Extension()>
    Public Function ShowInsert(ByVal interactive As IInteractive, ByVal source As Forms.Control, ByVal BOInfo As IBrowseable, ByVal dbs As Database.DBScript) As BusinessItem
        If BOInfo Is Nothing OrElse source Is Nothing OrElse source.Container Is Nothing OrElse source.Container.BusinessItem Is Nothing Then Return Nothing
        Dim owner As BusinessItem = source.Container.BusinessItem
        Dim item As BusinessItem = If(dbs Is Nothing, owner.CreateItem(BOInfo.GUID), owner.CreateItem(BOInfo.GUID, dbs))
        If item IsNot Nothing Then item.Show()
        Return item
    End Function

    ''' <summary>
    ''' Opens item ID of business object BOID (0: looked up) in OpenStyle and shows it.
    ''' </summary>
    <Extension()>
    Public Function ShowPropertiesEx(ByVal interactive As IInteractive, ByVal source As Forms.Control, ByVal ID As Long, ByVal BOID As Long, ByVal OpenStyle As BusinessItem.OpenStyle) As BusinessItem
        Return ShowBrowse(interactive, source, ID, BOID, OpenStyle)
    End Function

    ''' <summary>
    ''' Opens item ID of business object BOID (0: looked up) in OpenStyle and shows it.
    ''' </summary>
    <Extension()>
    Public Function ShowBrowse(ByVal interactive As IInteractive, ByVal source As Forms.Control, ByVal ID As Long, ByVal BOID As Long, ByVal OpenStyle As BusinessItem.OpenStyle) As BusinessItem
        If ID = 0 Then Return Nothing
        Dim portal As Portal = PortalOf(source)
        If portal Is Nothing Then Return Nothing
        Dim item As BusinessItem = If(BOID = 0, portal.OpenItem(ID, OpenStyle), portal.OpenItem(ID, BOID, OpenStyle))
        If item IsNot Nothing Then item.Show()
        Return item
    End Function

    ''' <summary>
    ''' Opens item ID in OpenStyle and shows it.
    ''' </summary>
    <Extension()>
    Public Function ShowBrowse(ByVal interactive As IInteractive, ByVal source As Forms.Control, ByVal ID As Long, ByVal OpenStyle As BusinessItem.OpenStyle) As BusinessItem
        Return ShowBrowse(interactive, source, ID, 0, OpenStyle)
    End Function

    ''' <summary>
    ''' Opens the item with GUID ItemGuid in OpenStyle and shows it.
    ''' </summary>
    <Extension()>
    Public Function ShowBrowseByGuid(ByVal interactive As IInteractive, ByVal source As Forms.Control, ByVal ItemGuid As String, ByVal OpenStyle As BusinessItem.OpenStyle) As BusinessItem
        If String.IsNullOrEmpty(ItemGuid) Then Return Nothing
        Dim portal As Portal = PortalOf(source)
        If portal Is Nothing Then Return Nothing
        Dim item As BusinessItem = portal.OpenItem(ItemGuid, OpenStyle)
        If item IsNot Nothing Then item.Show()
        Return item
    End Function

    ''' <summary>
    ''' Follows a link value: an absolute http, https, mailto or file URI is handed to the
    ''' system; a GUID opens that item; a number opens the item with that ID.
    ''' </summary>
    <Extension()>
    Public Sub RequestFollowHyperLink(ByVal interactive As IInteractive, ByVal value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        Dim target As Uri = Nothing
        If Uri.TryCreate(value, UriKind.Absolute, target) AndAlso
           (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeMailto OrElse target.Scheme = Uri.UriSchemeFile) Then
            Process.Start(New ProcessStartInfo(target.AbsoluteUri) With {.UseShellExecute = True})
            Return
        End If
        Dim portal As Portal = portal.CurrentInstance
        If portal Is Nothing Then Return
        Dim g As Guid
        Dim id As Long
        Dim item As BusinessItem = Nothing
        If Guid.TryParse(value, g) Then
            item = portal.OpenItem(value)
        ElseIf Long.TryParse(value, id) AndAlso id <> 0 Then
            item = portal.OpenItem(id)
        End If
        If item IsNot Nothing Then item.Show()
    End Sub

    ''' <summary>
    ''' Reports an exception the caller could not handle.
    ''' </summary>
    <Extension()>
    Public Sub DisplayException(ByVal interactive As IInteractive, ByVal ex As Exception)
        interactive.OnException(ex)
    End Sub

    ''' <summary>
    ''' Reports an exception after which the caller cannot go on.
    ''' </summary>
    <Extension()>
    Public Sub FatalError(ByVal interactive As IInteractive, ByVal ex As Exception)
        interactive.OnException(ex)
    End Sub

    ''' <summary>
    ''' Tells the user that something failed (ex) with message and title; the only answer is OK.
    ''' </summary>
    <Extension()>
    Public Sub ConfirmOKOnly(ByVal interactive As IInteractive, ByVal ex As Exception, ByVal message As String, ByVal title As String)
        interactive.ShowInformation(New ShowInformationInfo() With {
            .Message = If(String.IsNullOrEmpty(message), ex?.Message, message),
            .Title = title,
            .IsExclamation = True})
    End Sub

    ''' <summary>
    ''' Runs action with this component. An exception it throws is reported through OnException
    ''' (with component as the source) and not passed on.
    ''' </summary>
    <Extension()>
    Public Sub ExecuteAsInteractive(ByVal interactive As IInteractive, ByVal action As Action(Of IInteractive), ByVal component As Object)
        Try
            action(interactive)
        Catch ex As Nortavex.LocalizableException
            interactive.OnException(ex, component)
        Catch ex As BW2DataException
            interactive.OnException(ex, component)
        Catch ex As BW2Global.SessionException
            interactive.OnException(ex, component)
        Catch ex As BW2Global.BW2Exception
            interactive.OnException(ex, component)
        Catch ex As Exception
            interactive.OnException(ex, component)
        End Try
    End Sub

    Private Function PortalOf(ByVal source As Forms.Control) As Portal
        If source IsNot Nothing AndAlso source.Container IsNot Nothing AndAlso source.Container.BusinessItem IsNot Nothing Then
            Return source.Container.BusinessItem.Portal
        End If
        Return Portal.CurrentInstance
    End Function

End Module
