' Lets the user pick activity templates for a group and schedules an ActivityGenerate job for the
' source documents. After layout the template grid is restricted to RelatedGroupId. A double-click
' on a template row or the OK button then checks the data, writes the job with the user id, target
' ids and selected template ids, and closes the wizard. RelatedGroupId and SourceDocumentIds must
' be set before layout and before the job is created.
Imports System.Linq
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.JobEngine.JobEngine

Namespace Activities

    Public Class GenerateActivityWizard : Inherits BusinessSuiteBase

        Public RelatedGroupId As Long
        Public SourceDocumentIds() As Long

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            CType(Host.Control("TGTemplates"), TreeGrid).SQLRestriction = "ActivityTemplateSelector_SourceGroup_BusinessObject_ID = " & RelatedGroupId
        End Sub

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            ' A double-click is marked handled before the base runs; the OK click is handled after
            ' the base has processed it.
            If e.Name = "DoubleClickRow" AndAlso sender.Name = "TGTemplates" Then
                CheckDataAndCreateJob()
                e.Handled = True
            End If

            MyBase.OnControlEvent(sender, e)

            If e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
                CheckDataAndCreateJob()
            End If
        End Sub

        Private Sub CheckDataAndCreateJob()
            Dim app = Application
            Try
                ' If the check or job creation throws, Close is skipped and the wizard stays open;
                ' Finally still ends the hourglass.
                app.Hourglass()
                CheckDataComplete()
                CreateJob()
                Close()
            Finally
                app.EndHourglass()
            End Try
        End Sub

        Private Sub CreateJob()
            Dim selectedTemplateIdentifiers As Long() = CType(Host.Control("TGTemplates"), TreeGrid).GetSelectedIDs()
            If selectedTemplateIdentifiers.Count() = 0 Then
                Throw New Nortavex.LocalizableException("AtLeastOneItemShouldBeSelected", "At least one item should be selected")
            End If

            Dim i = 0
            ' c starts at the full length, so all ids go into one job and the clamp only matters
            ' for a remainder. Example: 5 ids give c = 5, one job, then i = 5. With no ids, no job
            ' is written.
            Dim c = SourceDocumentIds.Length
            Do While i < SourceDocumentIds.Length
                If c > SourceDocumentIds.Length - i Then
                    c = SourceDocumentIds.Length - i
                End If

                Dim sourceIds As Long() = New Long(c - 1) {}
                Array.Copy(SourceDocumentIds, i, sourceIds, 0, c)

                ' Each job gets its own script and transaction, committed when Execute runs.
                Using dbs = Portal.CurrentInstance.CreateDBScript()
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    Dim args = New Specialized.NameValueCollection()
                    args("ScheduledByUserID") = Portal.User.ID.ToString()
                    args("TargetsIDs") = String.Join(",", sourceIds)
                    args("TemplateSelectorIDs") = String.Join(",", selectedTemplateIdentifiers)
                    AddJobToDBScript(dbs, "ActivityGenerate", System.Guid.NewGuid().ToString(), args)
                    dbs.Execute()
                End Using

                i += c
            Loop
        End Sub

    End Class


End Namespace
