' Handles reply and forward subject prefixes whose wording comes from translation captions.
' AddPrefix strips every known prefix and writes the chosen one onto a destination property.
' RemovePrefixes performs the same stripping and returns the text, also trimming the spaces left
' behind. CleanFilename hands its argument straight to the browser tools library.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Namespace Common
Public Class StringFunctions

    ''' <summary>
    ''' Add RE or FW prefixes. Remove other prefixes if they exist (recursive)
    ''' </summary>
    Public Shared Sub AddPrefix(pDest As BusinessProperty, SourceString As String, Prefix As String)
        Dim sResult As String = SourceString
        ' These are translation keys, not literal prefixes; every caption index of each key is
        ' tried.
        Dim sPrefixes() As String = {"PrefixRE:", "PrefixFW:"}
        Dim sPrefix As String
        Dim bLoop As Boolean = True
        Dim iCaption As Integer = pDest.BusinessItem.Portal.Translation.CaptionCount
        ' The loop repeats until a full pass removes nothing, so stacked prefixes are all
        ' stripped, ignoring case. Example: with captions "RE:" and "FW:", "re:FW:Hi" loses "re:"
        ' and then "FW:" in the same pass, becoming "Hi", and the next pass ends the loop.
        Do While bLoop
            bLoop = False
            For Each sPrefix In sPrefixes
                ' The translation lookup here is scoped to the item's business solution, whereas
                ' RemovePrefixes looks keys up without it.
                With pDest.BusinessItem.Portal.Translation(sPrefix, pDest.BusinessItem.BusinessObject.BusinessSolutionGUID)
                    ' A zero ID counts as False, so a key without a translation is skipped.
                    If .ID Then
                        For n As Integer = 0 To iCaption - 1
                            Dim sPrefixCaption As String = .Caption(n)
                            If sPrefixCaption <> "" Then
                                If sResult.StartsWith(sPrefixCaption, StringComparison.InvariantCultureIgnoreCase) Then
                                    ' The space after a stripped prefix is kept here, unlike in
                                    ' RemovePrefixes.
                                    sResult = sResult.Substring(sPrefixCaption.Length)
                                    bLoop = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End With
            Next
        Loop

        Dim sPrefixRE As String = pDest.BusinessItem.GetCaptionByKey("PrefixRE:")
        Dim sPrefixFW As String = pDest.BusinessItem.GetCaptionByKey("PrefixFW:")

        Dim sNewPrefix As String = ""
        ' The match is case-sensitive, and it runs after the stripping; any other value throws
        ' before pDest is written.
        Select Case Prefix
            Case "RE"
                sNewPrefix = sPrefixRE
            Case "FW"
                sNewPrefix = sPrefixFW
            Case Else
                Throw New ArgumentException("Parameter Prefix must be 'RE' or 'FW'")
        End Select

        ' The stripping above guarantees that the result carries exactly one prefix, in the item's
        ' current caption.
        pDest.Value = sNewPrefix & sResult
    End Sub

    Public Shared Function RemovePrefixes(portal As OblaTec.BW2Browser.Portal, SourceString As String) As String
        ' A null source is treated as an empty string.
        Dim sResult As String = If(SourceString, "")
        Try
            Dim sPrefixes() As String = {"PrefixRE:", "PrefixFW:"}
            Dim sPrefix As String
            Dim bLoop As Boolean = True
            Dim iCaption As Integer = portal.Translation.CaptionCount
            Do While bLoop
                bLoop = False
                For Each sPrefix In sPrefixes
                    With portal.Translation(sPrefix)
                        If .ID Then
                            For n As Integer = 0 To iCaption - 1
                                Dim sPrefixCaption As String = .Caption(n)
                                If sPrefixCaption <> "" Then
                                    If sResult.StartsWith(sPrefixCaption, StringComparison.InvariantCultureIgnoreCase) Then
                                        sResult = sResult.Substring(sPrefixCaption.Length)
                                        ' Leading spaces are trimmed so that the next prefix can
                                        ' match at the very start.
                                        sResult = sResult.TrimStart(" ".ToCharArray())
                                        bLoop = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End With
                Next
            Loop

        Catch
        End Try
        ' Any failure during the lookups is swallowed, and whatever was stripped up to that point
        ' is returned.
        Return sResult
    End Function

    Public Shared Function CleanFilename(Filename As String) As String
        Return OblaTec.BW2Browser.Tools.StringFunctions.CleanFilename(Filename)
    End Function

End Class

End Namespace
