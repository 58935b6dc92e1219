Imports Nortavex
Imports OblaTec.BW2Global
Imports Newtonsoft.Json

Namespace SystemCoreObjects
''' <summary>
''' Come base, eredita tutti gli stereotipi necessari
''' </summary>
Public Class BusinessObjectBrowse
    Inherits BusinessObjects.BusinessItem

    Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
        'Conosco l'elenco dei controlli che hanno una funzionalita' integrata
        If ((e.Name = "SelectRow") AndAlso (sender.Name = "TreeGridBusinessObjects")) Then
            Dim mh As Tools.Table = CType(sender, Controls.TreeGrid).InnerTable
            ' GetValue reads the current row, so the call is skipped when no row is current or the
            ' index is out of range.
            If ((mh.CurrentRowIndex >= 0) AndAlso (mh.CurrentRowIndex < mh.RowCount)) Then
                Dim stream_ID As Long = CLng(mh.GetValue("Stream_ID"))
                ' A Stream_ID of 0 means no stream, so no layout is opened.
                If (stream_ID <> 0L) Then CType(Host("FormHostBusinessObjects"), Forms.FormHost).ShowBrowseLayout(stream_ID)
            End If
        End If
    End Sub

End Class
End Namespace
