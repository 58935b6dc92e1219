' OLAPBaseController is a form controller that, on layout, finds the pivot control named by
' m_PivotName and keeps its settings in a field. Any failure while doing so is logged, and the
' field keeps its previous value.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports BusinessProperty = OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports Nortavex.Controls.Pivot

Namespace OLAPBase
    Public Class OLAPBaseController
        Inherits BusinessSuiteBase

        Private m_PivotName As String = "PivotControlData"
        Private m_pivotControllerSettings As PivotControllerSettings = Nothing

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            Try
                Dim PivotControlData As PivotControl = CType(Host.Control(m_PivotName), PivotControl)
                ' Reloaded on every layout, so the field always reflects the control's most recent
                ' settings.
                m_pivotControllerSettings = PivotControlData.GetPivotControlSettings()
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub
    End Class
End Namespace
