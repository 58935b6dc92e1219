Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Portal

Namespace Reports.SpreadSheet
    ''' <summary>
    ''' Report viewer with zoom and refresh buttons on its toolbar.
    ''' </summary>
    Public Class Viewer
        Inherits BusinessItem

#Region "Fields"
        ''' <summary>
        ''' Caption shown until a report engine is assigned.
        ''' </summary>
        Private m_ReportName As String = "ActiveReport"
        ''' <summary>
        ''' Set only through the ReportEngine property. OnLayout reads its ReportName into
        ''' m_ReportName.
        ''' </summary>
        Private m_ReportEngine As ReportEngine
        Private m_SpreadSheet As OblaTec.BusinessSuite.Reports.SpreadSheet.Reports.BW2SpreadSheet
#End Region

#Region "Methods"
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Toolbar entries are created here so that OnFillToolBar can look them up by these
            ' same keys. Renaming a key here requires the same change there.
            Me.Menus.Add("ZoomOut", "ZoomOut", "zoom_minus", "ZoomOut")
            ' The zoom input starts with the text "100 %".
            Me.Menus.AddInput("ShowSelectZoom", 50, "100 %")
            Me.Menus.Add("ZoomIn", "ZoomIn", "zoom_plus", "ZoomIn")
            Me.Menus.Add("RefreshReport", "", "refresh", "RefreshReport")
        End Sub
#End Region

#Region "Layout"
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' The engine is assigned through the property after creation, so layout can run
            ' without one. The caption then shows the last known report name.
            If Me.m_ReportEngine Is Nothing Then
                Me.Host.CurrentCaption = m_ReportName
            Else
                ' The name is copied into m_ReportName on every layout. If the engine is later set
                ' back to Nothing, the caption keeps the last report's name instead of the
                ' default.
                Me.m_ReportName = Me.m_ReportEngine.ReportName
                Me.Host.CurrentCaption = m_ReportName
            End If
        End Sub
#End Region

#Region "Properties"
        Public Property ReportEngine As ReportEngine
            Get
                Return m_ReportEngine
            End Get
            Set(value As ReportEngine)
                ' Assigning an engine does not update the caption. The new report name shows at
                ' the next layout.
                m_ReportEngine = value
            End Set
        End Property
#End Region

#Region "Toolbar proc"
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            ' The order of the Add calls sets the toolbar order: zoom out, zoom input, zoom in, a
            ' separator, then refresh.
            Me.Host.ToolBar.Add(Me.Menus("ZoomOut"), False)
            Me.Host.ToolBar.Add(Me.Menus("ShowSelectZoom"), False)
            Me.Host.ToolBar.Add(Me.Menus("ZoomIn"), False)

            Me.Host.ToolBar.AddSeparator()
            Me.Host.ToolBar.Add(Me.Menus("RefreshReport"), True, 0)

            ' This runs after the buttons are added because UpdateZoomCaption looks for
            ' ShowSelectZoom on the toolbar.
            Me.UpdateZoomCaption()
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As System.Windows.Forms.MouseButtons)

        End Sub

        Private Sub UpdateZoomCaption()
            If Me.Visible Then
                If Me.Host.ToolBar.Exists("ShowSelectZoom") Then

                End If
            End If
        End Sub
#End Region

    End Class
End Namespace
