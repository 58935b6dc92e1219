Imports System.Globalization
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects

    Partial Public Class ObjectActions

        ''' <summary>
        ''' The actions of BOInfo to show for item ID, in their configured order. Left out are:
        ''' actions the user's roles protect, actions not offered for the selection mode (single or
        ''' multiple rows) or place (context menu or ribbon), and actions whose SQL restriction fails
        ''' and whose restriction style is Hide. An action whose restriction fails with style Disable
        ''' stays, and restrictionStyles holds Disable at its position. noEnabledActions and
        ''' noDisabledActions are set True: the list is shown enabled, and ObjectAction wrappers are
        ''' made for it.
        ''' </summary>
        Private Shared Function GetActionsToAdd(ByVal anItem As IControlDataProvider, ByVal BOInfo As BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem,
                                                ByVal dict As System.Collections.IDictionary, ByVal context As ObjectActionsRequestContext, ByVal source As Object,
                                                ByVal oa As ObjectActions, ByRef noEnabledActions As Boolean, ByRef noDisabledActions As Boolean,
                                                ByRef restrictionStyles() As ActionInfo.ActionRestrictionStyle) As IReadOnlyList(Of ActionInfo)
            noEnabledActions = True
            noDisabledActions = True
            Dim result As New List(Of ActionInfo)
            Dim styles As New List(Of ActionInfo.ActionRestrictionStyle)

            For i As Integer = 0 To BOInfo.ActionInfos.Count - 1
                Dim AI As ActionInfo = BOInfo.ActionInfos(i)
                If AI Is Nothing Then Continue For

                Dim isProtected As Boolean = False
                Try
                    isProtected = AI.Protected(anItem, dict)
                Catch
                    isProtected = False
                End Try
                If isProtected Then Continue For

                If Not IsAvailableIn(AI.m_ControlActionStyle, context) Then Continue For

                Dim style As ActionInfo.ActionRestrictionStyle = Nothing
                If Not String.IsNullOrEmpty(AI.m_SQLRestriction) AndAlso Not RestrictionHolds(anItem.Portal, AI.m_SQLRestriction, dict) Then
                    If AI.m_RestrictionStyle = ActionInfo.ActionRestrictionStyle.Hide Then Continue For
                    style = AI.m_RestrictionStyle
                End If

                result.Add(AI)
                styles.Add(style)
            Next

            restrictionStyles = styles.ToArray()
            Return result
        End Function

        ''' <summary>
        ''' Whether an action with availability flags is offered in the context: a multiple
        ''' selection needs MultipleSelect, a single one SingleSelect; a context menu needs
        ''' ContextMenu and the ribbon Ribbon, where no place flag at all means everywhere.
        ''' </summary>
        Friend Shared Function IsAvailableIn(ByVal flags As ActionInfo.ControlActionAvailability, ByVal context As ObjectActionsRequestContext) As Boolean
            If context.MultipleRowsSelected Then
                If (flags And ActionInfo.ControlActionAvailability.MultipleSelect) = 0 Then Return False
            Else
                If (flags And (ActionInfo.ControlActionAvailability.SingleSelect Or ActionInfo.ControlActionAvailability.MultipleSelect)) = 0 Then Return False
            End If
            Dim places As ActionInfo.ControlActionAvailability = flags And (ActionInfo.ControlActionAvailability.ContextMenu Or ActionInfo.ControlActionAvailability.Ribbon)
            If places = 0 Then Return True
            If context.ContextMenuActivated Then Return (places And ActionInfo.ControlActionAvailability.ContextMenu) <> 0
            Return (places And ActionInfo.ControlActionAvailability.Ribbon) <> 0
        End Function

        ''' <summary>
        ''' Evaluates an SQL restriction. The placeholders [{Field}] are replaced with the record's
        ''' values from dict (already in SQL form), then the server evaluates the condition. A
        ''' condition that cannot be evaluated does not hold.
        ''' </summary>
        Friend Shared Function RestrictionHolds(ByVal portal As Portal, ByVal restriction As String, ByVal dict As System.Collections.IDictionary) As Boolean
            Dim sql As String = restriction
            If dict IsNot Nothing Then
                For Each key As Object In dict.Keys
                    Dim value As Object = dict(key)
                    sql = sql.Replace("[{" & CStr(key) & "}]", If(value Is Nothing, "NULL", CStr(value)))
                Next
            End If
            Try
                Dim tb As Table = portal.GetTable("SELECT CASE WHEN (" & sql & ") THEN 1 ELSE 0 END AS Result")
                Return tb IsNot Nothing AndAlso tb.RowCount > 0 AndAlso CInt(tb.GetValue(0, 0)) = 1
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A create action on a business object group: one entry per member the user may create
        ''' items of, keyed by the member's GUID (Invoke reads it back as "guid"). More members than
        ''' MaxChildrenCount get their own submenu.
        ''' </summary>
        Private Shared Function AddCreateBusinessGroupItemObjectAction(ByVal anItem As IControlDataProvider, ByVal BOInfo As BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem,
                                                                       ByVal bEnabled As Boolean, ByVal LastLevelKey() As String, ByVal AI As ActionInfo) As IEnumerable(Of MenuItem)
            Dim p As Portal = anItem.Portal
            If Not p.ConfigurationInfo.BusinessObjectGroupInfos.Exists(AI.CreateItemGuid) Then Return Array.Empty(Of MenuItem)()
            Dim bogi As BusinessObjectGroupInfo = p.ConfigurationInfo.BusinessObjectGroupInfos(AI.CreateItemGuid)

            Dim members As New List(Of BusinessObjectInfo)
            For Each member As BusinessObjectInfo In bogi.Members()
                Dim sg As String = member.SecurityGroupGUID
                If String.IsNullOrEmpty(sg) OrElse sg = "@!ADMIN" OrElse p.User.HasPermission(sg, ItemPermission.ViewCreate, member, 0, anItem) Then
                    members.Add(member)
                End If
            Next
            If members.Count = 0 Then Return Array.Empty(Of MenuItem)()

            Dim parent As MenuItem
            If members.Count > AI.MaxChildrenCount Then
                parent = AddActionMenuItem(aMi, LastLevelKey(AI.Level - 1), AI)
            Else
                parent = aMi(LastLevelKey(AI.Level - 1))
            End If

            Dim result As New List(Of MenuItem)
            For Each member As BusinessObjectInfo In members.OrderBy(Function(m) m.CurrentCaption)
                Dim mi As MenuItem = parent.Add(member.GUID.ToLower(CultureInfo.InvariantCulture), member.CurrentCaption, member.PictureKey, AI.ToolTipTextKey)
                If Not bEnabled Then mi.Enabled = False
                result.Add(mi)
            Next
            Return result
        End Function

        ''' <summary>
        ''' A property-change action: one entry under the parent level.
        ''' </summary>
        Private Shared Function AddChangePropertyObjectAction(ByVal aMi As MenuItem, ByVal LastLevelKey() As String, ByVal AI As ActionInfo) As MenuItem
            Return AddActionMenuItem(aMi, LastLevelKey(AI.Level - 1), AI)
        End Function

        ''' <summary>
        ''' A method action. A shared method (taking an ActionCallerInfo) goes through the shared
        ''' actions so it runs once for the whole selection; any other action is a plain entry.
        ''' </summary>
        Private Shared Function AddMethodCallObjectAction(ByVal BOInfo As BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem, ByVal sha As SharedActions,
                                                          ByVal LastLevelKey() As String, ByVal AI As ActionInfo) As MenuItem
            Dim method As Reflection.MethodInfo = Nothing
            Try
                method = AI.GetMethod()
            Catch
                method = Nothing
            End Try
            If method IsNot Nothing AndAlso method.IsStatic AndAlso sha IsNot Nothing Then
                Return AddSharedActionMenuItem(sha, aMi, LastLevelKey(AI.Level - 1), method,
                                               AI.Key.ToLower(CultureInfo.InvariantCulture), AI.CurrentCaptionKey, AI.CurrentPictureID, AI.ToolTipTextKey)
            End If
            Return AddActionMenuItem(aMi, LastLevelKey(AI.Level - 1), AI)
        End Function

    End Class

End Namespace
