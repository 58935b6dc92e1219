Namespace Controls

    Partial Public Class TreeGrid

        ''' <summary>
        ''' Exports the visible columns and rows of a normal (not OLAP) grid to Excel. The container
        ''' gets an OnExcelExport event first and may replace the exporter.
        ''' </summary>
        Private Sub ExcelExportNormal()
            Dim exporter As IExcelExporter = New ExcelExporter(m_Portal, m_ColumnHeaders, m_RowGCHeaders, m_RowNodes, Me)
            Dim args As New OnExcelExport(exporter)
            If Container IsNot Nothing Then Container.RaiseControlEvent(Me, args)
            If args.Exporter Is Nothing Then Return
            m_App.Hourglass()
            Try
                args.Exporter.Export()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
                BalloonBox(ex.Message, GetCaptionByKey("BW2Notification"), "msgbox2", Nothing, Nothing)
            Finally
                m_App.EndHourglass()
            End Try
        End Sub

    End Class

End Namespace
