' Adds two behaviours to a business suite item: a confirmed bulk delete for the TGSecurity tree
' grid, and a shared action that queues e-mail archiving jobs. The delete path reacts to the
' grid's delete menu event after the base class has seen it, asks once for all selected rows and
' removes them in one script. ArchiveEmails asks for a day count, rejects non-numeric input and
' adds one job per related item to a single script.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms

Namespace Personnels
    Public Class TeamBase
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Only the TGSecurity grid's delete menu item is handled here; other controls and
            ' events get only the base handling.
            If sender.Name = "TGSecurity" Then
                If e.Name = "MenuItem.DeleteItem" Then
                    Dim tg As TreeGrid = CType(sender, TreeGrid)
                    ' An empty selection still reaches the prompt with the singular text, and a
                    ' Yes then executes a script with no deletes.
                    Dim ids As Int64() = tg.GetSelectedIDs
                    Dim msg As String = "BW2ItemDeletePrompt"
                    If ids.Length > 1 Then
                        msg = "BW2ItemsDeletePrompt"
                    End If

                    Dim answer As MessageBoxButton = MsgBox(msg, "BW2ItemDeleteTitle", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "")

                    If answer = MessageBoxButton.Yes Then

                        ' All deletions share one script that begins a transaction and commits
                        ' when executed.
                        Using dbs As DBScript = Portal.CreateDBScript
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()
                        For Each id As Int64 In ids
                            Dim row As Integer = tg.GetRowIndex(id)
                            ' Each ID is mapped to its grid row so that the row's BOID column
                            ' supplies the second argument.
                            dbs.AddDeleteItemUnchecked(id, CType(tg.InnerTable.GetValue(row, tg.BOIDColumn), Int64))
                        Next
                        dbs.Execute()
                        End Using
                    End If
                    ' Set whatever the answer was, so the delete request counts as dealt with
                    ' either way.
                    e.Handled = True
                End If

            End If
        End Sub

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ArchiveEmails(ByVal aci As ActionCallerInfo)
            ' The day count stays the entered text; IsNumeric is its only check, and the same text
            ' goes into every job.
            Dim days As String = Portal.CurrentInstance.Application.StartItem.InputBox("DaysCountNotEdited", "Prime")
            If Not IsNumeric(days) Then
                Portal.CurrentInstance.Application.StartItem.MsgBox("ErrorNotIntegerInput", "ErrorFormat")
                Return
            End If
            Using dbs = Portal.CurrentInstance.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                ' Each related item ID gets its own job under a new GUID string, all added to the
                ' same script before it executes once.
                For Each ItemID As Long In aci.RelatedItemIDRange
                    Dim params As New Specialized.NameValueCollection
                    params("ItemID") = ItemID.ToString()
                    params("Days") = days
                    params("Action") = "archive"
                    OblaTec.BW2Browser.JobEngine.JobEngine.AddJobToDBScript(dbs, "ArchiveEmails", System.Guid.NewGuid.ToString, params)
                Next
                dbs.Execute()
            End Using

        End Sub
    End Class
End Namespace
