' Fills the base class's add-entry menu with four sources: an employee group, private contacts, an
' account-contact group and an account group. Each key is "AddListEntry:" followed by the
' configuration GUID, which the base class strips off and passes to the browse as the entry type.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Namespace Activities

    Public Class PersonalMailDistributionList
        Inherits MailDistributionListBase

        Private Const AccountsGroupGUID As String = "995837f1-b13f-4010-aef1-85d6b56b8797"
        Private Const AccountsContactsGroupGUID As String = "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab"
        Private Const PrivateContactsGUID As String = "7316f2e8-b2ae-41df-a657-053080a3f79d"
        Private Const EmployeeGroupGUID As String = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"

        Private m_ListID As Long = 0

        Protected Overrides Sub OnInitToolbarButtons(ByRef mi As MenuItem)
            ' Three sources are group infos and one is a single business object info, so both
            ' kinds are read. Each item passes the info's current caption in both caption
            ' positions, together with its picture key.
            Dim o As BusinessObjectGroupInfo
            Dim oo As BusinessObjectInfo

            o = Portal.ConfigurationInfo.BusinessObjectGroupInfos(EmployeeGroupGUID)
            mi.Add("AddListEntry:" & EmployeeGroupGUID, o.CurrentCaption, o.PictureKey, o.CurrentCaption)

            oo = Portal.ConfigurationInfo.BusinessObjectInfos(PrivateContactsGUID)
            mi.Add("AddListEntry:" & PrivateContactsGUID, oo.CurrentCaption, oo.PictureKey, oo.CurrentCaption)

            o = Portal.ConfigurationInfo.BusinessObjectGroupInfos(AccountsContactsGroupGUID)
            mi.Add("AddListEntry:" & AccountsContactsGroupGUID, o.CurrentCaption, o.PictureKey, o.CurrentCaption)

            o = Portal.ConfigurationInfo.BusinessObjectGroupInfos(AccountsGroupGUID)
            mi.Add("AddListEntry:" & AccountsGroupGUID, o.CurrentCaption, o.PictureKey, o.CurrentCaption)
        End Sub

    End Class
End Namespace
