Imports OblaTec.BusinessSuite.Projects.Tasks

''' <summary>
''' A task gap's hours follow its dates as the user edits them: clearing the end date leaves the
''' hours as they were.
''' </summary>
Public Class ProjectGapTests

    <Fact>
    Public Sub ClearingTheEndDateKeepsTheHours()
        LoggedInPortal.Begin()
        Dim gap = LoggedInPortal.OpenedItem(GetType(Gap), 1, 40, "ProjectTaskGap_StartDate", #2024-03-04 09:00#,
                                            "ProjectTaskGap_EndDate", #2024-03-04 11:30#, "ProjectTaskGap_Hours", 2.5D)
        gap.Properties("ProjectTaskGap_EndDate").Value = Nothing
        Assert.Equal(2.5D, CDec(gap.Properties("ProjectTaskGap_Hours").Value))
    End Sub
End Class
