' Manages the grid of sent-email recipients: a delete toolbar button removes selected address/user
' rows from the sent-emails table, and the grid's search box filters by address. The button is
' created disabled in OnCreate and inserted into the grid toolbar once. After each data refresh it
' is enabled only when rows are selected. Deletions run as one transaction script and are followed
' by a grid refresh.
Imports System.Web
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms

Public Class EmailRecipients
    Inherits BusinessItem

    Private Const DeleteActionKey As String = "EmailRecipientsDelete"

    Private WithEvents tgEmailRecepients As OblaTec.BW2Browser.Controls.TreeGrid

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Menus.Add(DeleteActionKey, "GridDeleteItem", "delete", "TTTGridDeleteItem").Enabled = False
    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        tgEmailRecepients = DirectCast(Host.Control("TGEmailsRecipients"), OblaTec.BW2Browser.Controls.TreeGrid)
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()

        ' The position check keeps repeated toolbar fills from inserting the delete button twice.
        If tgEmailRecepients IsNot Nothing AndAlso tgEmailRecepients.Toolbar.GetPosition(Menus(DeleteActionKey), 0) < 0 Then
            tgEmailRecepients.Toolbar.AddAtPosition(Menus(DeleteActionKey), 0, False, 0)
            tgEmailRecepients.Toolbar.AddSeparatorAfter(Menus(DeleteActionKey), 0)
        End If

    End Sub

    Private Sub UpdateGridToolbar(ByVal sender As Forms.Control) Handles tgEmailRecepients.DataRefreshed
        ' Re-evaluated on each data refresh; a null or empty selection leaves delete disabled.
        Dim ids As Long() = tgEmailRecepients.GetSelectedIDs()
        Menus(DeleteActionKey).Enabled = ids IsNot Nothing AndAlso ids.Length > 0
    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)
        If sender.Key = DeleteActionKey Then
            Dim innerTable As Tools.Table = tgEmailRecepients.InnerTable
            If innerTable IsNot Nothing AndAlso innerTable.RowCount > 0 Then

                Using ts As Database.DBScript = Portal.CreateDBScript()
                    ts.AddBeginTransaction()
                    ts.AddCommitAllTransactionsOnExecute()
                    ' Each selected row queues one DELETE into the single transaction opened
                    ' above.
                    For i As Integer = 0 To innerTable.RowCount - 1
                        If innerTable.Rows(i).Selected Then
                            Dim address As String = CStr(innerTable.GetValue(i, "EmailSent_Address"))
                            Dim userid As Long = CLng(innerTable.GetValue(i, "EmailSent_User_ID"))
                            ' Matches on address plus user ID, so every stored row sharing that
                            ' pair is removed, not just the displayed one.
                            Dim sql As String = "DELETE FROM terpEmailsSent WHERE EmailSent_Address = @1 AND EmailSent_User_ID = @2"
                            ts.AddSQL(sql, address, userid)
                        End If
                    Next
                    ts.Execute()
                End Using

                tgEmailRecepients.RefreshData()
            End If
        End If

    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        If sender.Name = "TGEmailsRecipients" AndAlso e.Name = "MenuItem.SearchText" Then
            Dim search As String = DirectCast(sender.MenuItem("SearchText"), Tools.InputMenuItem).Text.Trim()
            If Not String.IsNullOrEmpty(search) Then
                ' Quotes are doubled and * becomes the SQL wildcard, e.g. *smith* gives LIKE
                ' '%smith%'; without a *, the match is exact.
                tgEmailRecepients.SQLRestriction = "EmailSent_Address LIKE '" & search.Replace("'", "''").Replace("*", "%") & "'"
                tgEmailRecepients.RefreshData()
                e.Handled = True
            ElseIf Not String.IsNullOrEmpty(tgEmailRecepients.SQLRestriction) Then
                tgEmailRecepients.SQLRestriction = Nothing
                tgEmailRecepients.RefreshData()
                e.Handled = True
            End If
        End If

    End Sub

End Class
