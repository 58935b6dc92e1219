Imports System.Drawing

Namespace Controls

    ' Chart mode (OLAP style only) and the embedded external control of the TreeGrid. While a chart
    ' is shown it covers the data area; an external control takes the data area the same way.
    Partial Public Class TreeGrid

        ''' <summary>
        ''' True while the grid shows its data as a chart.
        ''' </summary>
        Friend Function IsInChartMode() As Boolean
            Return m_Chart IsNot Nothing
        End Function

        ''' <summary>
        ''' True while an external control is selected and visible over the data area.
        ''' </summary>
        Friend Function IsExternalControlVisible() As Boolean
            Return m_ExternalSelectedControl IsNot Nothing AndAlso m_ExternalSelectedControl.Visible
        End Function

        ''' <summary>
        ''' The embedded control shown over the data area. Setting another control hides the one
        ''' shown before; setting Nothing shows the grid again.
        ''' </summary>
        Public Property ExternalSelectedControl As Forms.Control
            Get
                Return m_ExternalSelectedControl
            End Get
            Set(value As Forms.Control)
                If m_ExternalSelectedControl Is value Then Return
                If m_ExternalSelectedControl IsNot Nothing Then
                    m_ExternalSelectedControl.Visible = False
                End If
                m_ExternalSelectedControl = value
                If value IsNot Nothing Then
                    value.Rect = m_DataRect
                End If
                InvalidateDisplay()
            End Set
        End Property

        ''' <summary>
        ''' The controls (by name) that can be shown instead of the rows, e.g. a thumbnail view.
        ''' Setting a new dictionary disposes the controls of the old one.
        ''' </summary>
        Public Property ExternalControls As Dictionary(Of String, Forms.Control)
            Get
                Return m_ExternalControls
            End Get
            Set(value As Dictionary(Of String, Forms.Control))
                If m_ExternalControls IsNot Nothing AndAlso m_ExternalControls IsNot value Then DisposeExternalControls()
                m_ExternalControls = value
            End Set
        End Property

        ''' <summary>
        ''' True when external controls are registered, so the toolbar offers to switch to them.
        ''' </summary>
        Friend Function IsExternalControlIntegrationEnabled() As Boolean
            Return m_ExternalControls IsNot Nothing AndAlso m_ExternalControls.Count > 0
        End Function

        ''' <summary>
        ''' Creates the chart if there is none yet and places it over the data area.
        ''' </summary>
        Friend Sub ChartConfigure()
            If m_Chart IsNot Nothing Then Return
            m_Chart = New Chart(Container)
            m_Chart.Rect = m_DataRect
            m_Chart.Visible = True
        End Sub

        ''' <summary>
        ''' Builds the chart's toolbar, if a chart is shown.
        ''' </summary>
        Friend Sub ChartConfigureTB()
            If m_Chart IsNot Nothing Then m_Chart.ConfigureTB()
        End Sub

        ''' <summary>
        ''' Disposes the chart so the grid is shown again. Does nothing without a chart.
        ''' </summary>
        Friend Sub ChartDispose()
            If m_Chart Is Nothing Then Return
            Dim c As Chart = m_Chart
            m_Chart = Nothing
            Try
                c.Dispose()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            End Try
            InvalidateDisplay()
        End Sub

        ''' <summary>
        ''' Reloads the data of the grid, which in chart mode also redraws the chart.
        ''' </summary>
        Friend Sub ChartRefresh()
            InvalidateData()
            ChartUpdate()
        End Sub

        ''' <summary>
        ''' Redraws the chart from the data already loaded.
        ''' </summary>
        Friend Sub ChartUpdate()
            If m_Chart Is Nothing Then Return
            Try
                m_Chart.Rect = m_DataRect
                m_Chart.RefreshDataLocal()
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub

    End Class

End Namespace
