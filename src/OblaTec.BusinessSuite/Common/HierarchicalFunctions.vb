' Works with semicolon-separated paths of parent IDs. CleanPath strips one separator from each end
' of a path. GetParentPath turns the IDs into a readable chain of item texts from the portal
' cache, and GetLevel counts the entries in a path. Both public methods clean the path first, so
' the outer separators do not produce empty entries.
Imports OblaTec.BW2Browser

Namespace Common
Public Class HierarchicalFunctions
    Private Shared Function CleanPath(ByVal Path As String) As String
        ' Only one separator is removed at each end, so ";;5;" becomes ";5".
        If Path.StartsWith(";") Then Path = Right(Path, Len(Path) - 1)
        If Path.EndsWith(";") Then Path = Left(Path, Len(Path) - 1)
        Return Path
    End Function

    Public Shared Function GetParentPath(ByVal Portal As OblaTec.BW2Browser.Portal, ByVal ParentIDs As String, ByVal Seperator As String, Optional ByVal Count As Integer = -1) As String
        Dim sResult As String = ""

        ParentIDs = CleanPath(ParentIDs)

        If ParentIDs <> "" Then
            Dim sParentIDs() As String = Split(ParentIDs, ";")
            Dim iParentCount As Integer = sParentIDs.Length
            ' -1 means all levels, but at most seven levels are ever rendered.
            If Count = -1 Then Count = iParentCount

            With Portal.Cache
                ' The first two levels use the short item text and deeper levels use the medium
                ' text; appending "" turns a null text into an empty string before trimming.
                ' Example: "1;2;3" with Count 2 gives short(1) & Seperator & short(2).
                If iParentCount > 0 AndAlso Count > 0 Then sResult = Trim(.GetItemTextShort(sParentIDs(0)) & "")
                If iParentCount > 1 AndAlso Count > 1 Then sResult = sResult & Seperator & Trim(.GetItemTextShort(sParentIDs(1)) & "")
                If iParentCount > 2 AndAlso Count > 2 Then sResult = sResult & Seperator & Trim(.GetItemTextMedium(sParentIDs(2)) & "")
                If iParentCount > 3 AndAlso Count > 3 Then sResult = sResult & Seperator & Trim(.GetItemTextMedium(sParentIDs(3)) & "")
                If iParentCount > 4 AndAlso Count > 4 Then sResult = sResult & Seperator & Trim(.GetItemTextMedium(sParentIDs(4)) & "")
                If iParentCount > 5 AndAlso Count > 5 Then sResult = sResult & Seperator & Trim(.GetItemTextMedium(sParentIDs(5)) & "")
                If iParentCount > 6 AndAlso Count > 6 Then sResult = sResult & Seperator & Trim(.GetItemTextMedium(sParentIDs(6)) & "")
            End With
        End If

        Return sResult
    End Function

    Public Shared Function GetLevel(ParentPath As String) As Integer
        Dim iResult As Integer
        ParentPath = CleanPath(ParentPath)
        If ParentPath = "" Then
            iResult = 0
        Else
            ' An empty entry between separators still counts, so "1;;2" gives level 3.
            iResult = Split(ParentPath, ";").Length
        End If

        Return iResult
    End Function

End Class
End Namespace
