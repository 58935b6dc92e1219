Option Explicit On

Namespace Tools

''' <summary>
''' Every method here returns "" (or a zero-length array) when the user does not confirm, so callers
''' test the result instead of the DialogResult.
''' </summary>
Public Class FileDialog

  ' SaveAsDialog
  ' Beschreibung   :   zeigt den SaveAs Dialog
  ' Parameter Text :   ist der Titel des Dialogs
  '            File :   ist der Name des zu öffnenden Files
  '            Path :   ist der Pfad der File-Auswahl
  ' Return         :   erlaubt der User einen FileNamen, dann wird dieser zurückgegeben; andernfalls wird "" retourniert
  Public Shared Function SaveAsDialog(title As String, Optional ByVal file As String = "", Optional ByVal path As String = "", Optional ByVal Filter As String = Nothing) As String
    Dim dlg As New System.Windows.Forms.SaveFileDialog
    dlg.DereferenceLinks = True
    ' CheckFileExists is off so a new file name can be confirmed, while CheckPathExists still
    ' requires the folder to exist.
    dlg.CheckFileExists = False
    dlg.CheckPathExists = True
    dlg.FileName = file
    If Filter IsNot Nothing Then
      dlg.Filter = Filter
    End If
    ' InitialDirectory is set only when a path is given; an empty path leaves the dialog's own
    ' default folder.
    If path <> "" Then
      dlg.InitialDirectory = path
    End If
    ' RestoreDirectory puts the process current directory back after closing, so relative paths
    ' used elsewhere do not follow where the user browsed.
    dlg.RestoreDirectory = True
    dlg.Title = title
    ' Any result other than OK, including Cancel, yields "".
    If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
      Return dlg.FileName
    Else
      Return ""
    End If
  End Function

  ' OpenFile
  ' Beschreibung   :   zeigt einen OpenFile Dialog
  '            Path :   ist der Pfad der File-Auswahl
  '          Filter :   ist ...
  ' Return         :   erlaubt der User einen Filenamen, dann wird der voll-qualifizierende Path zurückgegeben, 
  '                    andernfalls wird "" retourniert
  Public Shared Function OpenFile(Optional ByVal path As String = "", Optional ByVal Filter As String = Nothing) As String
    Dim dlg As New System.Windows.Forms.OpenFileDialog

    ' Only existing files can be confirmed here, unlike SaveAsDialog.
    dlg.CheckFileExists = True
    dlg.CheckPathExists = True
    dlg.DereferenceLinks = True
    ' With Multiselect off, FileName holds the one chosen full path.
    dlg.Multiselect = False

    If path <> "" Then dlg.InitialDirectory = path
    If Filter IsNot Nothing Then
      dlg.Filter = Filter
    End If

    If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
      Return dlg.FileName
    Else
      Return ""
    End If
  End Function

  ' OpenFiles
  ' Beschreibung   :   zeigt einen OpenFiles Dialog
  '            Path :   ist der Pfad der File-Auswahl
  '          Filter :   ist ...
  ' Return         :   erlaubt der User Filename, dann retourniert sie ein StringArray mit voll-qualifizierenden Paths 
  '                    zurückgegeben, ansonsten wird ein Dimension0-Array retourniert
  Public Shared Function OpenFiles(Optional path As String = "", Optional ByVal Filter As String = Nothing) As String()
    Dim dlg As New System.Windows.Forms.OpenFileDialog

    dlg.CheckFileExists = True
    dlg.CheckPathExists = True
    dlg.DereferenceLinks = True
    dlg.Multiselect = True

    If path <> "" Then
      dlg.InitialDirectory = path
    End If

    If Filter IsNot Nothing Then
      dlg.Filter = Filter
    End If

    If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
      ' FileNames holds the full paths of all selected files; cancelling gives an empty array,
      ' never Nothing.
      Return dlg.FileNames
    Else
      Return New String() {}
    End If
  End Function

  ' ChooseFolder
  ' Beschreibung   :   zeigt ein Dialog zum Auswählen eines Ordners
  '            Path :   ist der zu explorierende Pfad
  ' Return         :   erlaubt der User ein Folder, dann wird der voll-qualifizierende Folder retourniert,
  '                    andernfalls wird "" zurückgegeben
  Public Shared Function ChooseFolder(Optional ByVal Path As String = "", _
                                      Optional ByVal Description As String = "Choose Folder", _
                                      Optional ByVal Root As System.Environment.SpecialFolder = System.Environment.SpecialFolder.Desktop, _
                                      Optional ByVal ShowNewFolderButton As Boolean = True _
                                     ) As String
    Dim dlg As New System.Windows.Forms.FolderBrowserDialog
    dlg.ShowNewFolderButton = ShowNewFolderButton
    dlg.Description = Description
    If Path <> "" Then dlg.SelectedPath = Path
    ' RootFolder bounds the tree the user can browse; the default Desktop shows the whole shell
    ' namespace.
    dlg.RootFolder = Root

    If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
      Return dlg.SelectedPath
    Else
      Return ""
    End If
  End Function

End Class

End Namespace
