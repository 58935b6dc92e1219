' Drives the form for an email rule that pairs a condition with an action. Choosing a condition or
' action item shows the matching input controls or action page, looked up by the chosen item's
' GUID. Layout and property changes both route through the two visibility helpers, so the form
' stays in step whether values are loaded or edited. A toolbar button on the identifier grid lets
' the user pick identifiers and stores each new choice as an additional relation of this rule,
' saving the rule first if it is new.
Imports System.Security
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms.Components
Imports OblaTec.BW2Browser.Tools

Public Class EmailRule
    Inherits BusinessSuiteBase


#Region " Constants "

    'Bedingungen
    Public Const CheckValueGuidPriority = "af03429b-21fb-4a46-8654-66bd81536afd"
    ''' <summary>
    ''' Condition item GUIDs, compared against Portal.GetItemGUIDbyID of the selected condition in
    ''' SetRuleContainerVisibility.
    ''' </summary>
    Public Const CheckValueGuidSender = "4018ccf0-76fb-4e86-a816-45c8fe74bd72"
    Public Const CheckValueGuidSubjectContains = "dbc40bd0-516e-4427-9191-c3139835a97e"
    Public Const CheckValueGuidBodyContains = "bd921fef-3caa-4682-a3d3-b18165199f77"

    'Action Guids
    Public Const ActionGuidAssignProject = "9c83aa16-3afe-425f-b04e-d3c4ceb64838"
    Public Const ActionGuidAssignEmployee = "84f293b7-1973-4f64-b33d-0c452dadb950"
    Public Const ActionGuidAssignTeam = "f71ac9e4-9f37-493b-82af-4ea26882a5bb"
    Public Const ActionGuidAssignIdentifiers = "fb43c99b-d945-4c2c-971f-526b2779fed4"
    Public Const ActionGuidAssignFlag = "1543c499-8a3a-4d8d-b062-3e3533c0ab07"

#End Region

#Region " Fields"

    ''' <summary>
    ''' Parallel arrays: ActionGuids(i) is shown on page ActionPages(i), so both must keep the same
    ''' length and order.
    ''' </summary>
    Private Shared ReadOnly ActionGuids() As String = {ActionGuidAssignProject, ActionGuidAssignEmployee, ActionGuidAssignTeam, ActionGuidAssignIdentifiers, ActionGuidAssignFlag}
    Private Shared ReadOnly ActionPages() As String = {"pageAssignProject", "pageAssignEmployee", "pageAssignTeam", "pageAssignIdentifiers", "pageAssignFlag"}

#End Region

#Region " Overrides "
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' A new item has no condition or action yet, so both containers stay hidden.
        If ID = 0 Then
            Host.Container("ContainerRule").Visible = False
            Host.Container("ContainerAction").Visible = False
        Else
            SetRuleContainerVisibility(CLng(Properties("EmailRuleOld_Rule_ID").Value))
            SetActionContainerVisibility(CLng(Properties("EmailRuleOld_Action_ID").Value))
        End If

        'Füge Buttons zur Toolbar des TreeGrids für die Kenung hinzu 
        Dim Grid As BW2Browser.Controls.TreeGrid = DirectCast(Host.Control("TGKennung"), BW2Browser.Controls.TreeGrid)

        Dim Position As Integer = Grid.Toolbar.AddCell(False)
        Grid.Toolbar.AddSeparator(Position)

        ' The click is handled in OnMenuItemClickInternal under the same key.
        Dim menuIdentifier As MenuItem = Menus.Add("EmailIdentifier", "EmailIdentifier", "folder", "")


        Grid.Toolbar.Add(menuIdentifier, False, Position)


    End Sub
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        If ID = 0 Then
            ' A new rule starts with no priority selected.
            Properties("EmailRuleOld_EmailPriority_ID").Value = Nothing
        End If
    End Sub
    Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)
        Dim browseResult As BW2Browser.Forms.MessageBoxButton

        If sender.Key = "EmailIdentifier" Then
            ' Relations need this rule's ID, so a new rule is saved first; any save failure is
            ' reported and aborts the action.
            If ID = 0 Then
                Try
                    Save()
                Catch ex As BusinessObjects.BW2DataException
                    OnDataException(ex, Silent)
                    Exit Sub
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Exit Sub
                End Try

            End If

            Dim BSTR As String = String.Empty

            ' The filter limits the choice to active dimensions registered as identifiers for the
            ' given business object.
            BSTR = "[{IDFIELD}] IN (SELECT Identifier_ID FROM twofIdentifiers JOIN terpDimensions ON Identifier_ID = Dimension_ID "
            BSTR &= "WHERE Identifier_BOID = " & Portal.GetItemIDbyGUID("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b") & " AND Identifier_BusinessObject_Guid ='bfd1956b-b80d-48e6-8df8-39fbd936b3db') AND Dimension_Active = 1"

            Dim IDs() As Long = BrowseMultiSelect("bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b", BSTR, "", browseResult, Nothing)
            If browseResult = BW2Browser.Forms.MessageBoxButton.OK AndAlso IDs.Length > 0 Then

                ' Loads the IDs already related to this rule so the loop below adds only new ones;
                ' e.g. existing 5 and 7 with picked 5 and 9 adds only 9.
                Dim table As Table = GetTable("SELECT ItemAdditionalRelation_Related_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=" & ID)

                Dim s As DBScript = Portal.CreateDBScript()
                With s
                    .AddBeginTransaction()
                    .AddCommitAllTransactionsOnExecute()
                End With

                For Each relatedId As Long In IDs
                    If table.GetRowIndex(relatedId, 0) < 0 Then
                        Dim newItem As BusinessItem = CreateItem("395e4af5-ce01-443d-be1d-0670331f27b7", True)
                        newItem.Properties("ItemAdditionalRelation_Item_ID").Value = Me.ID
                        newItem.Properties("ItemAdditionalRelation_Related_Item_ID").Value = relatedId
                        ' Each new relation is queued into script s rather than saved alone, so
                        ' all are written by the single Execute below.
                        newItem.SaveAndCloseToDBScript(s, False)
                    End If
                Next
                s.Execute()
            End If

        End If

    End Sub
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If sender.Name = "EmailRuleOld_Rule_ID" Then
            SetRuleContainerVisibility(CLng(sender.Value))
        ElseIf sender.Name = "EmailRuleOld_Action_ID" Then
            SetActionContainerVisibility(CLng(sender.Value))
        End If
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        ' Rejects every save of this item by throwing instead of setting Cancel.
        Throw New Exception("Operation cancelled")
    End Sub
#End Region

    Protected Sub SetRuleContainerVisibility(ByVal ruleId As Long)
        ' Without a Host there is no form to adjust, so the call does nothing.
        If Host IsNot Nothing Then
            ' Zero means no condition selected, which hides the whole container.
            If ruleId = 0 Then
                Host.Container("ContainerRule").Visible = False
            Else
                Host.Container("ContainerRule").Visible = True
                ' Text conditions (subject, body, sender) use the general rule input; the priority
                ' condition uses the priority picker instead; any other GUID leaves both inputs as
                ' they were.
                Select Case Portal.GetItemGUIDbyID(ruleId)
                    Case CheckValueGuidSubjectContains, CheckValueGuidBodyContains, CheckValueGuidSender
                        DirectCast(Host.Control("InputControlPriority"), BW2Browser.Controls.InputControl).Visible = False
                        DirectCast(Host.Control("InputControlRule"), BW2Browser.Controls.InputControl).Visible = True
                    Case CheckValueGuidPriority
                        DirectCast(Host.Control("InputControlPriority"), BW2Browser.Controls.InputControl).Visible = True
                        DirectCast(Host.Control("InputControlRule"), BW2Browser.Controls.InputControl).Visible = False
                End Select
            End If
        End If
    End Sub


    Protected Sub SetActionContainerVisibility(ByVal actionId As Long)

        If Host IsNot Nothing Then
            If actionId = 0 Then
                Host.Container("ContainerAction").Visible = False
            Else
                Host.Container("ContainerAction").Visible = True
                Dim actionGuid As String = Portal.GetItemGUIDbyID(actionId)
                For i As Integer = 0 To ActionGuids.Length - 1
                    ' Shows only the page whose GUID matches; an action GUID not in ActionGuids
                    ' hides every page while the container itself stays visible.
                    Host.Container("ContainerAction").Pages(ActionPages(i)).Visible = (ActionGuids(i) = actionGuid)
                Next
            End If
        End If

    End Sub


End Class
