Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.BusinessObjects

Namespace Reports.ActiveReport.Reports.Activities
    ''' <summary>
    ''' Passes the report engine to the ReportBase constructor and adds no behavior of its own.
    ''' </summary>
    Public Class ParticipantsSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub
    End Class

    ''' <summary>
    ''' Builds its detail rows in code rather than setting SQLMaster or SQLDetail, so each row is a
    ''' ready-made display line instead of a raw database record.
    ''' </summary>
    Public Class DataParticipantsSubreport
        Inherits DataBinder

        ''' <summary>
        ''' Builds one text line per participant of the activity in SubQueryPropValue. SortKey 1 is
        ''' the assigning person, 2 is the assignees of the group, and 3 is the related account
        ''' contacts.
        ''' </summary>
        Protected Overrides Sub OnGettingData()
            ' The table is reused or emptied so rows from an earlier parent do not accumulate.
            If TableDetail Is Nothing Then
                TableDetail = New BW2Browser.Tools.Table()
            Else
                TableDetail.Clear()
            End If
            ' These two columns are the only fields the subreport's detail rows carry: the BOID of
            ' the person or contact, and the formatted line built below.
            TableDetail.Columns.Add("ActRel_BOID", DataTypeEnum.tLong)
            TableDetail.Columns.Add("ActRel_Text", DataTypeEnum.tString)

            Dim T As BW2Browser.Tools.Table = Nothing
            With ReportEngine.BusinessItem
                ' The parent report supplies this value per row, and it is used as the Activity_ID
                ' to look up.
                Dim SubQueryID As Long = CLng(ReportEngine.SubReportProperties.SubQueryPropValue)
                T = .Portal.GetTable("SELECT Activity_ID, Activity_Activity_ID, Activity_AssignedFrom_Personnel_ID, Activity_AssignedTo_Personnel_ID FROM terpActivities WHERE Activity_ID=" & SubQueryID)
                ' If no activity has this ID, the table stays empty.
                If T IsNot Nothing AndAlso T.RowCount > 0 Then
                    Dim AssignedFromID As Long = CLng(T.GetValue(0, "Activity_AssignedFrom_Personnel_ID"))
                    Dim ActivityID As Long = CLng(T.GetValue(0, "Activity_ID"))
                    ' Activity_Activity_ID holds the master activity, and 0 means the activity has
                    ' none, as the query below checks with MasterActivityID<>0.
                    Dim MasterActivityID As Long = CLng(T.GetValue(0, "Activity_Activity_ID"))
                    ' The person the activity is assigned to is left out of the second query part,
                    ' so the group list shows only the others.
                    Dim AssignedToID As Long = CLng(T.GetValue(0, "Activity_AssignedTo_Personnel_ID"))
                    ' UNION only removes identical rows. Since SortKey differs per part, one
                    ' person can appear once in each part.
                    Dim SQL As String = "SELECT Personnel_BOID, Personnel_Salutation, Personnel_Title, Personnel_FirstName, Personnel_MiddleName, Personnel_LastName, Personnel_Phone1, Personnel_Mobile1, 1 AS SortKey" &
                        " FROM terpPersonnels" &
                        " WHERE Personnel_ID=" & AssignedFromID &
                        "  UNION SELECT Personnel_BOID, Personnel_Salutation, Personnel_Title, Personnel_FirstName, Personnel_MiddleName, Personnel_LastName, Personnel_Phone1, Personnel_Mobile1, 2 AS SortKey" &
                        " FROM terpActivities" &
                        " INNER JOIN terpPersonnels ON Activity_assignedTo_Personnel_ID=Personnel_ID" &
                        " WHERE (((Activity_ID = " & MasterActivityID & " OR Activity_Activity_ID = " & MasterActivityID & " ) AND " & MasterActivityID & "<>0) OR (Activity_Activity_ID=" & ActivityID & ")) AND Activity_ID<>" & ActivityID &
                        " AND Personnel_ID<>" & AssignedToID &
                        "  UNION SELECT AccountContact_BOID AS Personnel_BOID, AccountContact_Salutation AS Personnel_Salutation, AccountContact_Title AS Personnel_Title, AccountContact_FirstName AS Personnel_FirstName, AccountContact_MiddleName AS Personnel_MiddleName, AccountContact_LastName AS Personnel_LastName, AccountContact_Phone1 AS Personnel_Phone1, AccountContact_Mobile1 AS Personnel_Mobile1, 3 AS SortKey" &
                        " FROM terpItemsRelations" &
                        " INNER JOIN terpAccountsContacts ON AccountContact_ID=ItemRelation_Second_Item_ID" &
                        " WHERE ItemRelation_First_Item_ID = " & ActivityID &
                        " ORDER BY SortKey, Personnel_LastName, Personnel_FirstName"
                    ' In the second part, with activity 7 under master 5, the query returns the
                    ' assignees of activity 5 and of every activity under 5 except 7, plus the
                    ' assignees of activities under 7. With master 0, only the activities under 7
                    ' count.
                    Dim Content As BW2Browser.Tools.Table = .Portal.GetTable(SQL)
                    If Content IsNot Nothing Then
                        For I As Integer = 0 To Content.RowCount - 1
                            ' Each line starts with the last name. First name, one number and the
                            ' marker are appended in that order.
                            Dim Text As String = CStr(Content.GetValue(I, "Personnel_LastName"))
                            ' A mobile number is preferred over a phone number. Example: "Smith
                            ' John,  123 (i)" is the assigning person.
                            If CStr(Content.GetValue(I, "Personnel_FirstName")) > "" Then Text &= Space(1) & CStr(Content.GetValue(I, "Personnel_FirstName"))
                            ' A string compares greater than "" only when it holds at least one
                            ' character, so empty fields add no separator.
                            If CStr(Content.GetValue(I, "Personnel_Mobile1")) > "" Then
                                Text &= ",  " & CStr(Content.GetValue(I, "Personnel_Mobile1"))
                            ElseIf CStr(Content.GetValue(I, "Personnel_Phone1")) > "" Then
                                Text &= ",  " & CStr(Content.GetValue(I, "Personnel_Phone1"))
                            End If
                            ' Only SortKey 1 rows, the assigning person, get the " (i)" suffix.
                            ' Group assignees and account contacts carry no marker.
                            Text &= IIf(Content.GetValue(I, "SortKey") = 1, " (i)", "")
                            ' A row is appended and then filled through index RowCount - 1, so
                            ' each result row maps to exactly one detail row in query order.
                            TableDetail.Rows.Add(1)
                            ' For account contacts this is AccountContact_BOID, because the third
                            ' query part aliases it to Personnel_BOID.
                            TableDetail.SetValue(TableDetail.RowCount - 1, "ActRel_BOID", CLng(Content.GetValue(I, "Personnel_BOID")))
                            TableDetail.SetValue(TableDetail.RowCount - 1, "ActRel_Text", Text)
                        Next
                    End If
                End If
            End With

        End Sub

    End Class

    ''' <summary>
    ''' Passes the report engine to the ReportBase constructor and, like its binder below, adds no
    ''' members of its own.
    ''' </summary>
    Public Class ActivityBaseReport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

    End Class

    ''' <summary>
    ''' Binder activities base report
    ''' </summary>
    Public Class DataActivityBaseReport
        Inherits DataBinder

    End Class

End Namespace
