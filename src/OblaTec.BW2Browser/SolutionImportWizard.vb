' A modal wizard that imports one or more solution files into the portal in five steps: it reads
' the file headers, waits for item locks to clear under a maintenance lock, closes user sessions,
' imports each solution, then waits for the web server to restart. SolutionImport picks the files
' and shows the form, and the Shown handler runs SolutionImportInternal on the UI thread. That
' method never returns between steps; it pumps messages with DoEvents and polls the m_continue and
' m_cancel flags set by the Continue and Cancel buttons. The form is also handed to each import as
' its IProgressBarProvider. With Option Compare Text, string comparisons here, including
' placeholder matching in Replace, ignore case.
Option Compare Text

Public Class SolutionImportWizard
  Implements IProgressBarProvider
  ''' <summary>
  ''' Portal taken from the SystemSolution portal given to the constructor; every service call below
  ''' acts on it.
  ''' </summary>
  Private m_p As Portal
  Public Function Portal() As Portal
    Return Me.m_p
  End Function
  ''' <summary>
  ''' Every visible caption except the Kill Sessions status line is looked up through the
  ''' application's start item.
  ''' </summary>
  Public Function GetCaptionByKey(key As String) As String
    Return Portal.Application.StartItem.GetCaptionByKey(key)
  End Function
  Public Sub New(p As SystemSolution.Portal)
    m_p = p.Portal
    InitializeComponent()

    If True Then
      Me.Icon = p.GetIcon("import")
    End If
    Me.Text = GetCaptionByKey("SolutionImportWizard")
    Me.ButtonContinue.Text = GetCaptionByKey("Continue")
    Me.ButtonCancel.Text = GetCaptionByKey("Cancel")
    Me.ButtonKillSessions.Text = GetCaptionByKey("Kill Sessions...")

  End Sub
  ''' <summary>
  ''' Resets the form to step 1, then offers a multi-select file dialog rooted at Exports\Solutions
  ''' under the startup path. If the dialog is not confirmed, the method returns without showing the
  ''' form.
  ''' </summary>
  Public Sub SolutionImport()
    PrepareSolutionImport("Select solution(s) to import")
    Dim dlog As New OpenFileDialog
    dlog.Multiselect = True
    dlog.CheckFileExists = True
    dlog.CheckPathExists = True
    dlog.DereferenceLinks = True
    dlog.AddExtension = True
    dlog.RestoreDirectory = True
    dlog.InitialDirectory = Me.Portal.Application.StartupPath & "\Exports\Solutions"
    dlog.Filter = "CYRIVO Business-Solution (*.bw2solution)|*.bw2solution"
    dlog.DefaultExt = "bw2solution"
    If dlog.ShowDialog = Windows.Forms.DialogResult.OK Then
      ' Clears any earlier result so the modal form does not close as soon as it opens.
      Me.DialogResult = Windows.Forms.DialogResult.None
      ' Running the import from Shown means the form is on screen before the blocking loops start;
      ' the lambda captures the dialog to reach the chosen files.
      AddHandler Me.Shown, Sub(s, e) SolutionImportInternal(dlog.FileNames)
      Me.ShowDialog()
    End If
  End Sub
  ''' <summary>
  ''' Disables or hides every control so nothing can be clicked until SolutionImportInternal enables
  ''' it; the step text here uses a fixed format, while later steps use the localized
  ''' SolutionImportStep caption.
  ''' </summary>
  Private Sub PrepareSolutionImport(text As String)
    Dim formatstring = "Step {0} of 5"

    StepLabel.Text = String.Format(formatstring, 1)
    ProgressLabel.Text = GetCaptionByKey(text)
    ListUsers.Visible = False
    ButtonCancel.Enabled = False
    ButtonContinue.Enabled = False
    ButtonKillSessions.Visible = False
    Progress.Visible = False
  End Sub
  Public Sub SolutionImportInternal(fileNames As String())
    Dim fileIndex As Integer
    Try


      Dim stepName = GetCaptionByKey("SolutionImportStep")

      Dim text = ""
      Dim errorOccured As Boolean = False
      Dim service As New SystemSolution.SolutionImportService

      Dim solutions As SystemSolution.SolutionFileHeader() = Nothing
      Try
        ' The headers are read in the given order; fileIndex follows the file being read.
        solutions = service.ReadSolutionFileHeaders(fileNames.Select(Function(f, i)
                                                                       fileIndex = i
                                                                       Return f
                                                                     End Function)).ToArray
        ' Once all headers are read, fileIndex is re-pointed at each solution's position in
        ' fileNames, so a failed version check names the right file.
        For Each solution In solutions
          fileIndex = Array.IndexOf(fileNames, solution.FilePath)
          ' The first throw ends the loop; the summaries gathered so far stay in text, and one
          ' error line is appended.
          service.AssertSolutionVersionNewer(solution, Portal)
          Dim solutiontext = GetCaptionByKey("Importing Solution")
          ' Fills the [{...}] placeholders of the caption, e.g. "Import [{SolutionName}]
          ' [{SolutionVersion}]" with CRM and 2.1 gives "Import CRM 2.1".
          solutiontext = Replace(solutiontext, "[{SolutionName}]", solution.SolutionName)
          solutiontext = Replace(solutiontext, "[{SolutionVersion}]", solution.SolutionVersion)
          solutiontext = Replace(solutiontext, "[{PortalName}]", solution.PortalName)
          solutiontext = Replace(solutiontext, "[{ExportUserName}]", solution.UserName)
          solutiontext = Replace(solutiontext, "[{ExportDateTime}]", solution.TimeStamp.ToShortDateString & " " & solution.TimeStamp.ToShortTimeString)
          text &= solutiontext & vbNewLine
        Next
      Catch ex As Exception
        Dim solutiontext = GetCaptionByKey("Importing Solution failed")
        solutiontext = Replace(solutiontext, "[{FileName}]", fileNames(fileIndex))
        text &= solutiontext & ": " & ex.Message & vbNewLine
        errorOccured = True

      End Try

      StepLabel.Text = String.Format(stepName, 1)
      InfoText.Text = text
      InfoText.Visible = True
      ButtonCancel.Visible = True
      ButtonCancel.Enabled = True
      ' After any header error, Continue stays disabled, so only Cancel leaves step 1.
      ButtonContinue.Enabled = Not errorOccured
      ButtonContinue.Visible = True
      Me.CancelButton = ButtonCancel
      Me.AcceptButton = ButtonContinue

      ProgressLabel.Text = GetCaptionByKey("Selected solution(s)")

      ' Polls every 100 ms; DoEvents lets the button handlers set the flags while this loop holds
      ' the thread. A Cancel result closes the modal form once the handler returns.
      m_continue = False
      m_cancel = False
      Try
        While m_continue = False
          Portal.Application.DoEvents(False)
          If m_cancel Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Exit Sub
          End If

          If m_continue Then
            Exit While
          End If
          Threading.Thread.Sleep(100)
        End While
      Catch skip As Exception
      End Try

      ' Resets the flags so the click that ended step 1 does not also end step 2.
      m_continue = False
      m_cancel = False

      ProgressLabel.Text = GetCaptionByKey("Preparing shutdown.")
      StepLabel.Text = String.Format(stepName, 2)
      InfoText.Visible = False
      ListUsers.Visible = True
      ListUsers.Items.Clear()
      Progress.Maximum = 100
      ButtonContinue.Enabled = False


      Dim lockId As String = Nothing

      errorOccured = False
      Dim hourglass As Boolean = False
      Dim server As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)(Nothing)
      server.Init(Portal.Application.StartItem)
      Try

        ' The lock is taken before sessions are listed, and the Finally block releases it.
        lockId = service.CreateMaintenanceLock(Portal)
        Dim activeSessions = service.GetActiveSessions(Portal)

        ButtonKillSessions.Visible = True
        ButtonCancel.Visible = True
        ButtonCancel.Enabled = True
        ' Continue is enabled only when no session holds item locks; sessions with lock counts 0
        ' and 2 sum to 2 and keep it disabled.
        ButtonContinue.Enabled = (activeSessions.Sum(Function(x) x.LockCount) = 0)
        ButtonContinue.Visible = True
        Me.CancelButton = ButtonCancel
        Me.AcceptButton = ButtonContinue
        ListUsers.Sorted = True
        ' Each pass redraws the list, waits up to 11 × 100 ms (waitInterval 0 to 10), then
        ' refetches the sessions. Rows start with "*" and the lock count when a session holds
        ' locks, otherwise "-"; names are padded to 32 characters.
        While m_continue = False
          ProgressLabel.Text = String.Format(GetCaptionByKey("Solution Import Locks"), activeSessions.Count, activeSessions.Sum(Function(x) x.LockCount))
          ListUsers.SuspendLayout()
          ListUsers.BeginUpdate()
          ListUsers.Items.Clear()
          If activeSessions.Any Then
            For Each item As SystemSolution.SolutionImportService.PendingSession In activeSessions
              If item.LockCount > 0 Then
                ListUsers.Items.Add("* " & Portal.Cache.GetItemTextMedium(item.UserId).PadRight(32) & " [" & item.LockCount & "] (" & item.UserLocation & ")")
              Else
                ListUsers.Items.Add("- " & Portal.Cache.GetItemTextMedium(item.UserId).PadRight(32) & "     (" & item.UserLocation & ")")
              End If
            Next
          End If
          ListUsers.EndUpdate()
          ListUsers.ResumeLayout()
          For waitInterval As Integer = 0 To 10
            Portal.Application.DoEvents(False)
            If m_cancel Then
              ' Leaving here still runs the Finally block: the failover flag is reset, the restart
              ' wait runs and the lock is deleted.
              Exit Sub
            End If
            If m_continue Then
              Exit While
            End If
            Threading.Thread.Sleep(100)
          Next
          activeSessions = service.GetActiveSessions(Portal)
          ButtonContinue.Enabled = (activeSessions.Sum(Function(x) x.LockCount) = 0)
        End While
        ButtonKillSessions.Visible = False
        ListUsers.Visible = False
        ButtonCancel.Enabled = False
        ButtonContinue.Enabled = False

        StepLabel.Text = String.Format(stepName, 3)
        ProgressLabel.Text = GetCaptionByKey("Shutting down all user sessions")
        Progress.Value = 0
        Progress.Visible = True
        Portal.Application.DoEvents(False)

        ' A short animation before sessions close: i takes 0, 50, … 450, showing 0 to 90 percent
        ' at 50 ms each.
        Dim max = 500
        For i = 0 To max - 1 Step 50
          Portal.Application.DoEvents(False)
          Progress.Value = CInt(100 * i / max)
          Threading.Thread.Sleep(50)
        Next

        ' Sets a NoFailover setting keyed by the portal GUID in the shared table while sessions
        ' close and solutions import; Finally sets it back to False.
        Portal.Application.SharedHashTable.Item("Settings." & Portal.GUID & ".NoFailover") = True
        service.CloseActiveSessions(Portal)

        Progress.Value = 100
        Portal.Application.DoEvents(False)

        StepLabel.Text = String.Format(stepName, 4)

        ProgressLabel.Text = GetCaptionByKey("Importing solution(s)")
        Progress.Value = 0

        ' The hourglass flag lets Finally end the hourglass only if it was started.
        Portal.Application.Hourglass()
        hourglass = True
        Dim formtext As String = Me.Text
        For i = 0 To solutions.GetUpperBound(0)
          Me.Text = formtext & " " & solutions(i).SolutionName
          StepLabel.Text = String.Format(stepName, 4) & " - " & GetCaptionByKey("Importing") & " " & solutions(i).SolutionName & " (" & solutions(i).SolutionVersion & ")"
          ' Places the bar 30% into each file's share, e.g. two files give 15 and then 65.
          Progress.Value = CInt(100 * (0.3 + i) / (fileNames.Length))
          Portal.Application.DoEvents(False)
          ' The third argument is True only for the last solution; the form itself receives
          ' progress updates.
          Portal.ImportSolution(solutions(i).FilePath, Me, (i = solutions.GetUpperBound(0)), Nothing)
        Next
        StepLabel.Text = String.Format(stepName, 5)
        Portal.UpdateCache(Me, -1)
        Progress.Value = 100
      Catch ex As Exception
        errorOccured = True
        Portal.Trace.Log(ex, Me)
        server.ShowInformation(New ShowInformationInfo() With {.Message = GetCaptionByKey("Update failed. See tracefile for details.") & vbNewLine & ex.Message, .IsExclamation = True})
      Finally
        Portal.Application.SharedHashTable.Item("Settings." & Portal.GUID & ".NoFailover") = False

        Dim waitText = GetCaptionByKey("Waiting for web server restart.") & " "
        ProgressLabel.Text = waitText & GetCaptionByKey("Please wait.")
        Portal.Application.DoEvents(False)

        ' While waiting, a Continue click cancels the token through this extra handler, letting
        ' the user stop waiting; the button is enabled just below for that.
        Dim cts = New Threading.CancellationTokenSource
        AddHandler ButtonContinue.Click, Sub() cts.Cancel()


        ' Runs the wait on the thread pool and swallows its errors, so the task always completes.
        ' The UI loop polls it about once a second and refreshes the label.
        Dim t = Task.Run(Async Function()
                           Try
                             Await service.WaitForServerRestartAsync(Portal, cts.Token)
                           Catch skip As Exception
                           End Try
                         End Function)
        ButtonContinue.Enabled = True

        While Not t.IsCompleted
          For i = 1 To 10
            Portal.Application.DoEvents(False)
            Try
              Threading.Thread.Sleep(100)
            Catch skip As Exception
            End Try
          Next
          ProgressLabel.Text = waitText & GetCaptionByKey("Trying to request.")
        End While

        service.DeleteMaintenanceLock(Portal, lockId)
        If hourglass Then
          Portal.Application.EndHourglass()
        End If
        ' Closes the modal form once the Shown handler returns, whatever the outcome.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Portal.Application.DoEvents(False)
      End Try
      ' After a clean import the user is told, logged out, and the process ends with exit code 3.
      If errorOccured = False Then
        server.ShowInformation(New ShowInformationInfo() With {.Message = GetCaptionByKey("Update complete. You must logout and restart to complete.")})
        Portal.Application.Logout()
        Environment.Exit(3)
      End If
    Catch ex As Exception
      Portal.Trace.Log(ex, Me)
    End Try

  End Sub

  ''' <summary>
  ''' Builds one transactional DB script that posts a save-and-close shutdown event and deletes item
  ''' locks that do not survive session close, except those of this session (quotes in the GUID are
  ''' doubled). The next poll in step 2 then sees the reduced lock counts.
  ''' </summary>
  Private Sub ButtonKillSessions_Click(sender As Object, e As EventArgs) Handles ButtonKillSessions.Click
    Try
      ProgressLabel.Text = "Shutting down all user sessions"
      Dim script = Portal.Application.CreateDBScript
      script.AddBeginTransaction()
      script.AddCommitAllTransactionsOnExecute()
      Portal.PostServerEvent(script, BW2Global.ServerEventEnum.ShuttingDownEvent_SaveAndClose, Long.MaxValue, Long.MaxValue, Portal.User.ID, Long.MaxValue, "Solution upgrade", "")
      script.AddSQL("DELETE FROM tbw2ItemsLocks WHERE ItemLock_SurviveSessionClose = 0 AND ItemLock_Session_Guid<>'" & Replace(Convert.ToString(Portal.SessionGuid), "'", "''") & "'")
      script.Execute()
    Catch ex As Exception
      Portal.Trace.Log(ex, Me)
      MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try

  End Sub

  ''' <summary>
  ''' Only sets the flag; the polling loops act on it.
  ''' </summary>
  Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
    m_cancel = True
  End Sub


  ''' <summary>
  ''' Only sets the flag; the polling loops act on it.
  ''' </summary>
  Private Sub ButtonContinue_Click(sender As Object, e As EventArgs) Handles ButtonContinue.Click
    m_continue = True
  End Sub


  Public Property ProgressBarText As String Implements IProgressBarProvider.ProgressBarText
    Get
      Return ProgressLabel.Text
    End Get
    Set(value As String)
      ProgressLabel.Text = value
    End Set
  End Property
  ''' <summary>
  ''' The setter clamps to 0..100 before rounding, e.g. 120 gives 100, -5 gives 0 and 42.6 gives 43.
  ''' </summary>
  Public Property ProgressBarPercent As Double Implements IProgressBarProvider.ProgressBarPercent
    Get
      Return Progress.Value
    End Get
    Set(value As Double)
      If value > 100 Then
        value = 100
      End If
      If value < 0 Then
        value = 0
      End If
      Progress.Value = CInt(value)
    End Set
  End Property

  ''' <summary>
  ''' The getter always reports True, and the setter ignores its value.
  ''' </summary>
  Public Property ProgressBarVisible As Boolean Implements IProgressBarProvider.ProgressBarVisible
    Get
      Return True
    End Get
    Set(value As Boolean)
    End Set
  End Property

  ''' <summary>
  ''' Set by the button handlers and read and reset by the polling loops in SolutionImportInternal.
  ''' </summary>
  Private m_continue As Boolean = False
  Private m_cancel As Boolean = False
End Class
