' Links a user to a role while keeping two pairs of properties equal: the RoleUser and
' RoleGroupRole versions of the user/group ID and of the role ID.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace SystemSolution
Public Class RoleUser
    Inherits BusinessObjects.BusinessItem

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessObjects.BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        ' Whichever property of a pair changes, its partner receives the same value. For example,
        ' setting RoleUser_Role_ID to 7 also sets RoleGroupRole_Role_ID to 7.
        Select Case sender.Name
            Case "RoleGroupRole_RoleGroup_ID"
                'Keep IDs Equal
                Properties.Item("RoleUser_User_ID").Value = Properties.Item("RoleGroupRole_RoleGroup_ID").Value

            Case "RoleUser_User_ID"
                'Keep IDs Equal
                Properties.Item("RoleGroupRole_RoleGroup_ID").Value = Properties.Item("RoleUser_User_ID").Value


            Case "RoleGroupRole_Role_ID"
                'Keep IDs Equal
                Properties.Item("RoleUser_Role_ID").Value = Properties.Item("RoleGroupRole_Role_ID").Value

            Case "RoleUser_Role_ID"
                'Keep IDs Equal
                Properties.Item("RoleGroupRole_Role_ID").Value = Properties.Item("RoleUser_Role_ID").Value

        End Select

    End Sub
End Class


End Namespace
