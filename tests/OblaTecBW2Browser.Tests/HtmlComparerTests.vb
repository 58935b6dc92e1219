Imports OblaTec.BW2Browser.Tools.HTMLComparer

Public Class HtmlComparerTests

    <Fact>
    Public Sub SameText_IsLeftUnchanged()
        Assert.Equal("<p>Hello world</p>", New Merger("<p>Hello world</p>", "<p>Hello world</p>").merge())
    End Sub

    <Fact>
    Public Sub ChangedWord_IsShownDeletedThenInserted()
        Dim merged As String = New Merger("<p>red car</p>", "<p>blue car</p>").merge()
        ' Only the changed word is marked, first as deleted and then as inserted, and the shared "
        ' car" stays outside the marks.
        Assert.Equal("<p>" & Merger.DeletedStart & "red" & Merger.MarkEnd & Merger.InsertedStart & "blue" & Merger.MarkEnd & " car</p>", merged)
    End Sub

    <Fact>
    Public Sub AddedWord_IsMarkedInserted()
        Dim merged As String = New Merger("a c", "a b c").merge()
        ' The inserted run includes the space token after "b", so the whole run "b " sits inside
        ' one pair of marks before "c".
        Assert.Equal("a " & Merger.InsertedStart & "b " & Merger.MarkEnd & "c", merged)
    End Sub

    <Fact>
    Public Sub MarkupFollowsTheNewText()
        Dim merged As String = New Merger("<b>x</b>", "<i>x</i>").merge()
        ' When only the tags differ, the result takes the new text's markup and has no marks at
        ' all.
        Assert.Equal("<i>x</i>", merged)
    End Sub

    <Fact>
    Public Sub Tokenize_SplitsTagsSpacesAndWords()
        ' Each tag, each space and each run of letters is its own token, and empty input yields no
        ' tokens.
        Assert.Equal(New String() {"<p>", "a", " ", "bc", "</p>"}, Merger.Tokenize("<p>a bc</p>"))
        Assert.Empty(Merger.Tokenize(""))
    End Sub

End Class
