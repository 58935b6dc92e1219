Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace PublicObjects

    Partial Public Class VirtualItem

        ''' <summary>
        ''' Prepares vitem for row index of table (index -1: a new row): the table gets a column
        ''' for every property of business object BOID (SetupTable), vitem gets every property it
        ''' lacks, and for an existing row the values of the row are loaded (the item starts
        ''' unchanged).
        ''' </summary>
        Private Shared Sub Setup(ByVal vitem As VirtualItem, ByVal table As Table, ByVal index As Integer, ByVal BOID As Long)
            SetupTable(vitem.Portal, table, BOID)
            Dim boi As BusinessObjectInfo = vitem.Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
            For i As Integer = 0 To boi.PropertyInfos.Count - 1
                Dim pi As PropertyInfo = boi.PropertyInfos(i)
                If Not vitem.Properties.Exists(pi.Name) Then
                    vitem.Properties.Add(pi.Name, pi.DataType)
                End If
            Next
            If index < 0 OrElse index >= table.RowCount Then Return
            For c As Integer = 0 To table.Columns.Count - 1
                Dim name As String = table.Columns.Column(c).Name
                If String.IsNullOrEmpty(name) OrElse Not vitem.Properties.Exists(name) Then Continue For
                Dim p As BusinessProperty = vitem.Properties(name)
                p.Value = table.GetValue(index, c)
                p.OriginalValue = p.Value
            Next
        End Sub

    End Class

End Namespace
