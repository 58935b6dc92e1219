Imports OblaTec.BW2Browser.BusinessObjects

Namespace Forms
    ''' <summary>
    ''' The controls of a page laid out as a table for the layout export: controls whose tops are
    ''' equal form one row, ordered left column before right column (from the layout hint), and
    ''' each control is one cell.
    ''' </summary>
    Public Class TableInfo

        Private Class CellInfo
            Public Hint As String
            Public Name As String
            Public Top As Integer
            Public Height As Integer
            Public Control As Control

            ''' <summary>
            ''' A hint whose first part starts with "R" places the control in the right column.
            ''' </summary>
            Public ReadOnly Property Column As Integer
                Get
                    If Hint IsNot Nothing AndAlso Hint.StartsWith("R", StringComparison.Ordinal) Then Return 1
                    Return 0
                End Get
            End Property
        End Class

        Private ReadOnly m_Cells As New List(Of CellInfo)

        ''' <summary>
        ''' Adds a control with its uncompressed layout hint, top and height.
        ''' </summary>
        Public Sub CreateControlCellInfo(ByVal hint As String, ByVal name As String, ByVal top As Integer, ByVal height As Integer, ByVal control As Control)
            m_Cells.Add(New CellInfo With {.Hint = hint, .Name = name, .Top = top, .Height = height, .Control = control})
        End Sub

        ''' <summary>
        ''' Writes a Table element with one Row per distinct top and one Cell per control.
        ''' </summary>
        Public Sub ExportToLayout(ByVal tw As System.Xml.XmlTextWriter, ByVal Context As ExportContext)
            tw.WriteStartElement("Table")
            For Each row In m_Cells.GroupBy(Function(c) c.Top).OrderBy(Function(g) g.Key)
                tw.WriteStartElement("Row")
                For Each cell In row.OrderBy(Function(c) c.Column)
                    tw.WriteStartElement("Cell")
                    tw.WriteAttributeString("Name", cell.Name)
                    tw.WriteAttributeString("Hint", cell.Hint)
                    tw.WriteAttributeString("Height", cell.Height.ToString(Globalization.CultureInfo.InvariantCulture))
                    cell.Control.ExportLayout(tw, Context)
                    tw.WriteEndElement()
                Next
                tw.WriteEndElement()
            Next
            tw.WriteEndElement()
        End Sub
    End Class
End Namespace
