''' <summary>
''' Fills the tooltip's form through the tooltip's own FillData, the way Show does.
''' </summary>
Public Class TooltipPanelTests

    ''' <summary>
    ''' Exposes the protected FillData so tests can build the panels without Show; one panel is
    ''' added to the container per param.
    ''' </summary>
    Private Class TestTooltip
        Inherits Tooltip
        Public Function Fill(ParamArray params As BaseParams()) As Control.ControlCollection
            FillData(params)
            Return Container.Controls
        End Function
    End Class

    <Fact>
    Public Sub HtmlTextIsShownAsFormattedRichText()
        Using t As New TestTooltip
            ' (0) is the first panel, and its first child is the RichTextBox holding the converted
            ' text.
            Dim panel = t.Fill(New RichText.Params("<b>Total</b> due" & vbCrLf & "<i>today</i>"))(0)
            Dim box = DirectCast(panel.Controls(0), System.Windows.Forms.RichTextBox)
            Assert.Contains("Total due", box.Text)
            Assert.Contains("today", box.Text)
            ' No "<" remains, so the tags became formatting rather than shown text.
            Assert.DoesNotContain("<", box.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("<b>Saved</b> to C:\Export\june.csv", "Saved to C:\Export\june.csv")>
    <InlineData("3 <b>open</b> items", "3 open items")>
    Public Sub HtmlTextKeepsBackslashesAndLeadingDigits(html As String, shown As String)
        Using t As New TestTooltip
            ' The two cases put a Windows path and a leading number next to tags; both must come
            ' through as text unchanged.
            Dim panel = t.Fill(New RichText.Params(html))(0)
            Assert.Contains(shown, DirectCast(panel.Controls(0), System.Windows.Forms.RichTextBox).Text)
        End Using
    End Sub

    <Fact>
    Public Sub PanelsFollowTheParamsInOrder()
        Using t As New TestTooltip
            ' Three params give three panels in the same order.
            Dim panels = t.Fill(New Caption.Params("Title"), New Text.Params("Body"), New Text.Params(""))
            Assert.IsType(Of Caption)(panels(0))
            Assert.IsType(Of Text)(panels(1))
            Assert.Equal("Title", panels(0).Controls(0).Text)
            Assert.Equal("Body", panels(1).Controls(0).Text)
            ' empty text adds no label
            Assert.Equal(0, panels(2).Controls.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TableLaysOutHeaderAndRowsInTheStyledColumns()
        ' The first row has three cells and the second one; with two styles the table has two
        ' columns, so "ignored" is dropped and "b1" gets an empty cell beside it.
        Dim data As New Table.CellsCollection From {
            New List(Of Table.Cell) From {New Table.Cell("a1"), New Table.Cell("Open", "item-7"), New Table.Cell("ignored")},
            New List(Of Table.Cell) From {New Table.Cell("b1")}}
        ' One header cell, column 0 fixed at 40, column 1 auto-sized, and AutoSizeColumns off for
        ' the table.
        Dim p As New Table.Params(data) With {
            .Styles = New List(Of Table.ColumnStyle) From {
                New Table.ColumnStyle() With {.AutoSize = False, .Width = 40},
                New Table.ColumnStyle() With {.AutoSize = True}},
            .Header = New List(Of Table.HeaderCell) From {New Table.HeaderCell("Name")},
            .AutoSizeColumns = False}
        Using t As New TestTooltip
            Dim table = DirectCast(t.Fill(p)(0), Table)
            Assert.Equal(2, table.ColumnCount)
            ' header in row 0 (bold), data rows shifted down, short rows padded, extra cells dropped
            Assert.Equal("Name", table.GetControlFromPosition(0, 0).Text)
            Assert.True(table.GetControlFromPosition(0, 0).Font.Bold)
            Assert.Equal("a1", table.GetControlFromPosition(0, 1).Text)
            Dim link = Assert.IsType(Of LinkLabel)(table.GetControlFromPosition(1, 1))
            ' A cell built with a second argument becomes a LinkLabel whose LinkData is that
            ' argument.
            Assert.Equal("item-7", link.Links(0).LinkData)
            Assert.Equal("b1", table.GetControlFromPosition(0, 2).Text)
            Assert.Equal("", table.GetControlFromPosition(1, 2).Text)
            ' Six controls are 3 rows of 2 columns: the header row is padded too, as is the short
            ' data row.
            Assert.Equal(6, table.Controls.Count)
            ' a column keeps its absolute width only when neither it nor the table auto-sizes
            Assert.Equal(SizeType.Absolute, table.ColumnStyles(0).SizeType)
            Assert.Equal(40.0F, table.ColumnStyles(0).Width)
            Assert.Equal(SizeType.AutoSize, table.ColumnStyles(1).SizeType)
        End Using
    End Sub
End Class
