' Adds item-security rules and toolbar entries to a mail distribution list form. While
' MailDistributionList_ItemSecurityActive is set, it blocks deleting the last row of the
' TGSecurity grid. It also refuses to turn the setting on while that grid is empty, showing an
' information message in each case. The toolbar offers entries to add employees, account contacts
' and accounts, built from their business object groups.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Commands
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Constants

Namespace Activities

    Public Class GlobalMailDistributionList : Inherits MailDistributionListBase

        ''' <summary>
        ''' Keys of business object groups in the portal configuration.
        ''' </summary>
        Private Const AccountsGroupGUID = "995837f1-b13f-4010-aef1-85d6b56b8797"
        Private Const AccountsContactsGroupGUID = "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab"
        Private Const EmployeeGroupGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"
        Private Const TeamsGroupGUID = "c9ad4121-91b8-482e-b48c-4254d3ec7ed7"

        Private Const TGSecurityName = "TGSecurity"

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Select Case sender.Name
                Case TGSecurityName
                    If e.Name = "MenuItem.DeleteItem" Then
                        ' Fewer than two rows means the delete would leave none. Example: with one
                        ' row the delete is marked handled; with two it goes ahead.
                        If CBool(Properties("MailDistributionList_ItemSecurityActive").Value) Then
                            Dim tgSecurity = CType(sender, TreeGrid)
                            If tgSecurity.InnerTable.RowCount < 2 Then
                                e.Handled = True
                                MsgBox("SecuritySettingActiveWithoutAssignments", "Prime", Forms.MessageBoxStyle.Information)
                            End If
                        End If
                    End If
            End Select
        End Sub

        Protected Overrides Sub OnPropertyValidate(sender As BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            ' Applies only when the form is visible and the base has not cancelled; switching the
            ' setting off is never blocked.
            If Not cancel AndAlso Visible AndAlso sender.Name = "MailDistributionList_ItemSecurityActive" Then
                If CBool(NewValue) AndAlso Host IsNot Nothing AndAlso Host.Control(TGSecurityName) IsNot Nothing Then
                    Dim tgSecurity = CType(Host.Control(TGSecurityName), TreeGrid)
                    ' A missing grid or table lets the change through; only an existing empty
                    ' table cancels it.
                    If tgSecurity.InnerTable IsNot Nothing AndAlso tgSecurity.InnerTable.RowCount = 0 Then
                        cancel = True
                        MsgBox("SecuritySettingActiveWithoutAssignments", "Prime", Forms.MessageBoxStyle.Information)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each key carries the group GUID after AddListEntry:, and entries are added as employees,
        ''' account contacts, accounts.
        ''' </summary>
        Protected Overrides Sub OnInitToolbarButtons(ByRef mi As MenuItem)
            Dim grp as OblaTec.BW2Browser.Infos.BusinessObjectGroupInfo = Portal.ConfigurationInfo.BusinessObjectGroupInfos(EmployeeGroupGUID)
            mi.Add("AddListEntry:" & EmployeeGroupGUID, grp.CurrentCaption, grp.PictureKey, grp.CurrentCaption)

            grp = Portal.ConfigurationInfo.BusinessObjectGroupInfos(AccountsContactsGroupGUID)
            mi.Add("AddListEntry:" & AccountsContactsGroupGUID, grp.CurrentCaption, grp.PictureKey, grp.CurrentCaption)

            grp = Portal.ConfigurationInfo.BusinessObjectGroupInfos(AccountsGroupGUID)
            mi.Add("AddListEntry:" & AccountsGroupGUID, grp.CurrentCaption, grp.PictureKey, grp.CurrentCaption)
        End Sub
    End Class

End Namespace
