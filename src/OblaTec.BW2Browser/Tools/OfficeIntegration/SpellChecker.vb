' Runs Word's spelling check on a piece of text through late-bound COM automation and returns the
' text as the user left it. A hidden Word instance gets a new document holding the text,
' optionally tagged with a language; CheckSpelling then waits for the user, and the corrected text
' is read back before Word quits without saving.
Namespace Tools.OfficeIntegration
    Public Class SpellChecker

        Public Shared Function SpellCheckBlocking(ByVal Text As String, ByVal LanguageCode As Integer) As String
            ' Empty text is returned unchanged without starting Word; Text must not be Nothing,
            ' because its Length is read first.
            If Text.Length > 0 Then
                OfficeStandIn.EnsureLoaded()
                Dim WordApp As Object = CreateObject("Word.Application")
                Try
                    WordApp.Visible = False
                    Dim VisibleObject As Object = System.Reflection.Missing.Value
                    Dim WriteBookmarksObject As Object = System.Reflection.Missing.Value
                    Dim OptimizeForBrowserObject As Object = System.Reflection.Missing.Value
                    Dim AddToRecentFilesObject As Object = True
                    Dim EditRiskObject As Object = System.Reflection.Missing.Value

                    ' hide word window
                    WordApp.WindowState = 2 'Word.WdWindowState.wdWindowStateMinimize

                    Dim wordDoc As Object
                    wordDoc = WordApp.Documents.Add(VisibleObject, WriteBookmarksObject, OptimizeForBrowserObject, AddToRecentFilesObject)

                    'insert text
                    Try
                        ' An insertion failure is ignored and the check runs on whatever the
                        ' document holds.
                        wordDoc.Words.First.InsertBefore(Text)
                    Catch
                    End Try

                    ' Set language
                    If LanguageCode <> -1 Then
                        ' A LanguageCode of -1 skips this step and leaves the document's default
                        ' language in place.
                        wordDoc.Range(0, wordDoc.Characters.Count - 1).LanguageID = Word.Application.GetWordLanguageID(LanguageCode)
                    End If

                    ' Each optional argument is passed as Missing so Word uses its defaults; the
                    ' call returns once the check, including any dialog shown to the user, has
                    ' finished.
                    wordDoc.CheckSpelling(EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject, EditRiskObject)
                    WordApp.Visible = False

                    Dim Start As Object = 0
                    ' Word counts a final paragraph mark in Characters, so ending the range at
                    ' Count - 1 leaves it out: "teh cat" gives 8 characters and the range 0 to 7.
                    Dim Len As Object = wordDoc.Characters.Count - 1
                    Dim r As Object = wordDoc.Range(Start, Len)
                    ' Word separates paragraphs with a lone CR, which is widened back to CRLF.
                    Text = Replace(r.Text, Chr(13), Chr(13) & Chr(10))
                Finally
                    Dim SaveChangesObject As Object = False
                    Dim OriginalFormatObject As Object = System.Reflection.Missing.Value
                    Dim RouteDocumentObject As Object = System.Reflection.Missing.Value
                    WordApp.Quit(SaveChangesObject, OriginalFormatObject, RouteDocumentObject)
                    ' release word application object
                    WordApp = Nothing
                    ' Dropping the reference and forcing a collection lets the runtime release the
                    ' COM object that holds Word.
                    GC.Collect()
                End Try
            End If
            Return Text
        End Function

    End Class

End Namespace
