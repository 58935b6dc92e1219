' Lists .layout and .propdef files in a grid and, on request, pairs each numeric-named layout file
' with its business object and with the propdef file named after that object's GUID. Both button
' handlers share one table: ScanFiles rebuilds it and binds it to the TreeGridFiles control, and
' UpdateDatabase walks the same rows. UpdateDatabase therefore finds nothing until a scan has
' filled the table.
Imports System.Globalization
Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.JobEngine
Imports OblaTec.BW2Browser.Tools
Namespace SystemSolution
Public Class FileScanner
    Inherits BusinessItem

    ''' <summary>
    ''' Holds one row per matched file: Filename (the part before the first dot), Fullname (the
    ''' path), Extension (the text after the first dot) and Numeric. The same instance becomes the
    ''' grid's InnerTable, so the grid and UpdateDatabase see the same rows.
    ''' </summary>
    Private m_tbFiles As Table = New Table

    ''' <summary>
    ''' Routes Click events by sender name: ButtonScan rebuilds the file table and ButtonTo
    ''' processes it. Other events and controls are ignored.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal Sender As Forms.Control, ByVal Args As ControlEventArg)
        Select Case Args.Name
            Case "Click"
                Select Case Sender.Name
                    Case "ButtonScan"
                        Me.ScanFiles()
                    Case "ButtonTo"
                        Me.UpdateDatabase()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' For each layout row whose base name is numeric, uses that number as the key into
    ''' BusinessObjectInfos and reads the whole layout file. It then scans every row again for a
    ''' propdef file whose base name equals the object's GUID, and reads that file too.
    ''' </summary>
    Private Sub UpdateDatabase()
        Dim files(m_tbFiles.RowCount) As String
        Dim c As BusinessItem = Nothing

        For index As Integer = 0 To m_tbFiles.RowCount - 1
            ' Rows with an empty Filename are skipped. The extension test ignores case, so
            ' 42.LAYOUT counts like 42.layout.
            If CStr(Me.m_tbFiles.GetValue(index, "Filename")) <> "" AndAlso String.Equals(Me.m_tbFiles.GetValueAsString(index, "Extension"), "layout", StringComparison.InvariantCultureIgnoreCase) Then
                Dim bo As BusinessObjectInfo = Nothing
                ' Only rows flagged Numeric are looked up, so any name reaching CLng has already
                ' passed IsNumeric. For other rows bo stays Nothing and the row is skipped.
                If CBool(Me.m_tbFiles.GetDisplayValue(index, "Numeric")) Then bo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(CLng(Me.m_tbFiles.GetValue(index, "Filename")))
                If Not bo Is Nothing Then
                    Dim fs As FileStream = New FileStream(CStr(Me.m_tbFiles.GetValue(index, "Fullname")), FileMode.Open, FileAccess.Read)
                    Dim br As BinaryReader = New BinaryReader(fs)
                    Dim buffer() As Byte = New Byte(0) {}
                    ' ReadBytes is given the stream length, so the whole file is read in one call.
                    ' Reader and stream are closed before the propdef search reuses fs and br.
                    buffer = br.ReadBytes(fs.Length)
                    br.Close()
                    fs.Close()

                    For i As Integer = 0 To m_tbFiles.RowCount - 1
                        ' The search covers all rows, but only propdef rows whose Filename equals
                        ' bo.GUID exactly, with case counting, are opened.
                        If CStr(Me.m_tbFiles.GetValue(i, "Extension")) <> "" AndAlso String.Equals(Me.m_tbFiles.GetValueAsString(i, "Extension"), "propdef", StringComparison.InvariantCultureIgnoreCase) AndAlso CStr(Me.m_tbFiles.GetValue(i, "Filename")) = bo.GUID Then
                            fs = New FileStream(CStr(Me.m_tbFiles.GetValue(i, "Fullname")), FileMode.Open, FileAccess.Read)
                            br = New BinaryReader(fs)
                            br.ReadBytes(fs.Length)
                            br.Close()
                            fs.Close()
                        End If
                    Next

                    If Not c Is Nothing Then c.Close()
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the table from scratch and redefines its four columns, then writes one row for each
    ''' file whose extension is propdef or layout.
    ''' </summary>
    Private Sub ScanFiles()
        Dim files() As FileInfo

        Me.m_tbFiles.Clear()
        Me.m_tbFiles.Columns.Add("Filename", BW2Global.DataTypeEnum.tString)
        Me.m_tbFiles.Columns.Add("Fullname", BW2Global.DataTypeEnum.tString)
        Me.m_tbFiles.Columns.Add("Extension", BW2Global.DataTypeEnum.tString)
        Me.m_tbFiles.Columns.Add("Numeric", BW2Global.DataTypeEnum.tBoolean)

        ' Rows are allocated for every file, but only matched files are written, at positions 0 to
        ' j-1. Later rows have no Filename written.
        Me.m_tbFiles.Rows.Add(files.Length)
        Dim i1, j As Integer
        For i1 = 0 To files.GetUpperBound(0)
            ' InStr is 1-based: for "42.layout" pos is 3, so Substring(pos) gives "layout" and
            ' Substring(0, pos - 1) gives "42". A name without a dot gives 0 and is skipped.
            Dim pos = InStr(files(i1).Name, ".")
            If pos > 0 Then
                ' The split is at the first dot, so "a.b.layout" yields the extension "b.layout"
                ' and is not matched.
                Select Case files(i1).Name.Substring(pos).ToLower(CultureInfo.InvariantCulture)
                    Case "propdef", "layout"

                        Me.m_tbFiles.SetValue(j, "Extension", files(i1).Name.Substring(pos))
                        Me.m_tbFiles.SetValue(j, "Filename", files(i1).Name.Substring(0, pos - 1))
                        Me.m_tbFiles.SetValue(j, "Fullname", files(i1).FullName)

                        ' Numeric is written only when true; for other names the cell is left as
                        ' the table set it up.
                        If IsNumeric(files(i1).Name.Substring(0, pos - 1)) Then
                            Me.m_tbFiles.SetValue(j, "Numeric", True)
                        End If

                        j += 1
                End Select
            End If
        Next

        ' Points the grid at the same table instance and refreshes it so the new rows show.
        Dim TreeGridFiles As TreeGrid = CType(Me.Host.Control("TreeGridFiles"), TreeGrid)

        TreeGridFiles.InnerTable = Me.m_tbFiles
        TreeGridFiles.RefreshData()

    End Sub

End Class
End Namespace
