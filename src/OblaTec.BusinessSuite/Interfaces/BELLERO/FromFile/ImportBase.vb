' Runs a file-based import as one guarded sequence: ImportData starts a fresh log, asks ShowWizard
' whether to stop, opens a script m_dbs that starts a transaction and commits it on execute, lets
' the subclass's OnImportData queue its changes there, and then executes it. The Finally block
' always ends the hourglass, closes the log, writes it next to the source file and disposes the
' script. RenameFile and GetItemIDByCode are helpers for subclasses and report failures in the log
' instead of throwing.
Imports System.Text
Imports System.IO
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Interfaces.BELLERO

Namespace Interfaces.BELLERO.FromFile
    Public MustInherit Class ImportBase
        Inherits OblaTec.BusinessSuite.Interfaces.BELLERO.ImportBase
        ''' <summary>
        ''' Must be set before ImportData; while it is empty, no log file is written.
        ''' </summary>
        Public FilePath As String = ""
        Protected MustOverride Sub OnImportData()
        Protected MustOverride Function ShowWizard() As OblaTec.BW2Browser.Forms.MessageBoxButton

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            MyBase.New(BItem)
        End Sub

        ''' <summary>
        ''' Imports the data
        ''' </summary>
        Public Overrides Sub ImportData()
            ' Each run starts a new log, so text from an earlier run is not carried over.
            m_LogText = new StringBuilder
            'Log Start
            m_LogText.Append("START - Log Import: " & DateTime.Now.ToString).Append(vbCrLf)
            m_LogText.Append("-----------------------------------------------------------------------").Append(vbCrLf)
            Try
                'Show wizard
                If ShowWizard() Then
                    Exit Sub
                End If
                'Log File
                m_LogText.Append("File: " & FilePath).Append(vbCrLf)
                m_LogText.Append("-----------------------------------------------------------------------").Append(vbCrLf)
                'Show hour glass
                m_BItem.Application.Hourglass
                m_dbs = Portal.CreateDBScript
                m_IdentifierHelper.AsThreadSafe = AsThreadSafe
                ' In thread-safe mode, the script's automatic cache update is turned off.
                If AsThreadSafe = True Then
                    m_dbs.AutomaticCacheUpdate = False
                End If
                ' Everything OnImportData queues runs in one transaction that is committed when
                ' Execute runs.
                m_dbs.AddBeginTransaction
                m_dbs.AddCommitAllTransactionsOnExecute
                'Import data from text file
                OnImportData()
                ' Reached only if OnImportData returns without throwing; a thrown exception means
                ' none of the queued changes run.
                m_dbs.Execute

            Catch FileEx As FileLoadException
                'Log failure
                m_LogText.Append("File: " & FilePath).Append(vbCrLf)
                m_LogText.Append("-----------------------------------------------------------------------").Append(vbCrLf)
                m_LogText.Append(FileEx.Message).Append(vbCrLf)
            Finally
                'End hour glass
                m_BItem.Application.EndHourglass
                'Log End
                m_LogText.Append("-----------------------------------------------------------------------").Append(vbCrLf)
                m_LogText.Append("END - Log Import: " & DateTime.Now.ToString).Append(vbCrLf)
                ' Write Log File
                If Me.IgnoreWriteLogFile = False AndAlso FilePath <> "" Then
                    Dim FI As New FileInfo(FilePath)
                    If AsThreadSafe = True Then
                        WriteFile(FI.DirectoryName, LogFileName(), m_LogText.ToString())
                    Else
                        WriteAndOpenFile(FI.DirectoryName, LogFileName(), m_LogText.ToString())
                    End If
                End If
                If m_dbs IsNot Nothing Then
                    m_dbs.Dispose()
                    m_dbs = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Inserts the postfix before the extension, e.g. "data.txt" with "_x" becomes "data_x.txt"
        ''' in the same folder; failures are logged and never thrown.
        ''' </summary>
        Public Sub RenameFile(ByVal FilePath As String, ByVal FileNamePostfix As String)
            Try
                'Get file
                Dim fi As New IO.FileInfo(FilePath)

                'Build new filename
                Dim name As String = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
                name = name & FileNamePostfix & fi.Extension

                'Move file
                IO.File.Move(fi.FullName, fi.Directory.FullName & "\" & name)

            Catch ex As IO.FileNotFoundException
                'Log the error
                m_LogText.Append("File rename failed for " & FilePath & " - Source file does not exist").Append(vbCrLf)
            Catch ex As IO.IOException
                'Log the error
                m_LogText.Append("File rename failed for " & FilePath & " - Destination not acceptable").Append(vbCrLf)
            Catch ex As Security.SecurityException
                'Log the error
                m_LogText.Append("File rename failed for " & FilePath & " - You do not have permission for this operation").Append(vbCrLf)
            Catch ex As Exception
                'Log the error
                m_LogText.Append("File rename failed for " & FilePath & " - " & ex.Message).Append(vbCrLf)
            End Try
        End Sub

        ''' <summary>
        ''' Returns 0 for an empty code, the code "0", an empty or missing table, a code not found,
        ''' or any exception, so callers cannot tell these cases apart by the result.
        ''' </summary>
        Protected Overridable Function GetItemIDByCode(CodeToFind As String, tb As Table, 
                                                       Optional ByVal IDColumn As String = "Dimension_ID", Optional ByVal CodeColumn As String = "Dimension_Code", 
                                                       Optional ErrorPrefix As String = "") As Long
            Dim lRes As Long = 0
            Try
                If CodeToFind <> "" AndAlso CodeToFind <> "0" Then
                    If tb Is Nothing OrElse tb.RowCount <=0 Then
                        m_LogText.Append(ErrorPrefix & ": ID for code '" & CodeToFind & "' not found. List is empty.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                        Return lRes
                    End If

                    ' The value is first looked up as a code; if it is numeric and no code
                    ' matches, it is tried as an ID, so a code of "17" with no match returns 17
                    ' when a row has ID 17.
                    Dim r As Integer = tb.GetRowIndex(CodeToFind, CodeColumn)
                    If r >= 0 Then
                        lRes = CLng(tb.GetValue(r, IDColumn))
                    Else
                        ' A non-numeric code keeps the negative index of the first search, so it
                        ' falls through to the not-found message.
                        If IsNumeric(CodeToFind) Then
                            r = tb.GetRowIndex(CodeToFind, IDColumn)
                        End If

                        If r >= 0 Then
                            lRes = CLng(tb.GetValue(r, IDColumn))
                        Else
                            m_LogText.Append("Error GetItemIDByCode, " & ErrorPrefix & ": ID for code '" & CodeToFind & "' not found.").Append(" - At " & m_LogAtRow).Append(vbCrLf)
                        End If
                    End If
                End If
            Catch ex As Exception
                m_LogText.Append("Error GetItemIDByCode, " & ErrorPrefix & ": " & ex.Message).Append(" - At " & m_LogAtRow).Append(vbCrLf)
            End Try
            Return lRes
        End Function
    End Class
End Namespace
