Imports System.Drawing
Imports System.Reflection
Imports GrapeCity.ActiveReports.SectionReportModel
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Designer

''' <summary>
''' The report designer's edit page for the selected control, as the designer opens it (OpenControl,
''' then SetControl): an edit on the page is written to the control in the report.
''' </summary>
Public Class ReportDesignerTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    <Fact>
    Public Sub TheEditedStartAndEndOfACrossSectionBoxAreWrittenToTheBox()
        LoggedInPortal.Begin()
        ' The designer with a new report in centimetres, its data fields as loaded for the report.
        Dim designer = LoggedInPortal.OpenedItem(GetType(Designer), 1, 0)
        Dim inner = Activator.CreateInstance(GetType(Designer).Assembly.GetType("OblaTec.BusinessSuite.Reports.ActiveReport.Designer.BW2ReportDesigner"), Flags, Nothing, {"", ""}, Nothing)
        GetType(Designer).GetProperty("m_Designer", Flags).SetValue(designer, inner)
        GetType(Designer).GetField("m_DataFields", Flags).SetValue(designer, New Hashtable())
        Dim editorType As Type = GetType(Designer).Assembly.GetType("OblaTec.BusinessSuite.Reports.ActiveReport.Designer.EditCrossSectionBox")
        Dim editor = LoggedInPortal.OpenedItem(editorType, 1, 0)
        editorType.GetMethod("OnCreate", Flags, Nothing, Type.EmptyTypes, Nothing).Invoke(editor, Nothing)
        editorType.GetField("m_Designer", Flags).SetValue(editor, designer)
        Dim box As New CrossSectionBox With {.Name = "Frame", .DataField = "", .Start = New PointF(1, 0.5F), .End = New PointF(3, 0.5F)}
        editorType.GetMethod("SetControl", Flags).Invoke(editor, {box})
        Assert.Equal(2.54D, CDec(editor.Properties("StartX").Value))

        editor.Properties("StartX").Value = 5.08D
        editor.Properties("EndY").Value = 5.08D

        Assert.Equal(New PointF(2, 0.5F), box.Start)
        Assert.Equal(New PointF(3, 2), box.End)
    End Sub
End Class
