' Formats an inventory report whose quantity and stock value fields can be hidden. The constructor
' reads Runtime_ShowItemsOnStockInReport from the engine's runtime properties and shows the fields
' when the key is absent. When the flag is off, OnFormat hides the four listed controls in every
' section as it is formatted.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Reports.ActiveReport

Imports OblaTec.BW2Browser
Imports OblaTec.BusinessSuite.Reports

Imports System.Collections.Generic
Imports GrapeCity.ActiveReports.SectionReportModel
Namespace Products.Reports
Public Class InventoryReport
    Inherits OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase


#Region "Members"
    Private showQuantity As Boolean
    ''' <summary>
    ''' Controls are matched by exact name, so a renamed control in the layout stays visible.
    ''' </summary>
    Private Shared ReadOnly QualtityControlNames As HashSet(Of String) = New HashSet(Of String)(New String() {"txtTotalAmountBCOnPlace", "txtTotalAmountBCOnWarehouse", "txtQuantityOnPlace", "txtQuantityOnWarehouse"})
#End Region

#Region "Constructor"
    Public Sub New(ByVal R As OblaTec.BusinessSuite.Reports.ReportEngine)
        MyBase.New(R)
        If ReportEngine.RuntimeProperties.ContainsKey("Runtime_ShowItemsOnStockInReport") Then
            showQuantity = CBool(ReportEngine.RuntimeProperties("Runtime_ShowItemsOnStockInReport"))
        Else
            showQuantity = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Provides the ability to control when and how a report section formats.
    ''' </summary>
    Protected Overrides Sub OnFormat(ByVal Section As OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase.ARSections.ARSection)
        MyBase.OnFormat(Section)
        ' This runs for each section, so a control with one of these names is hidden in whichever
        ' section it occurs.
        If Not showQuantity Then
            For Each _control As OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase.ARControls.ARControl In Section.Controls().SelectControls(Function(x) QualtityControlNames.Contains(x.Name))
                _control.Visible = False
            Next
        End If
    End Sub
End Class
End Namespace
