' Builds the HTML preview for activity records and handles permanent deletion of activities
' selected in a search result grid. ActivityWithPreview loads one activity row with its own
' SELECT. It then assembles the title, header properties and body into a single table through the
' HTML helpers of its base class. Before any properties are displayed, recycle-bin state and
' stored recycle properties are applied to that row. ActivityDeleted inherits this preview and
' adds a delete menu handler that removes the selected items in committed batches while reporting
' progress.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business


Namespace Activities

#Region "Activity Deleted"
    ''' <summary>
    ''' Preview used for deleted activities; its only addition is the grid's delete command, which
    ''' sets HardDelete on every DeleteInfo it builds.
    ''' </summary>
    Public Class ActivityDeleted
        Inherits ActivityWithPreview

        ''' <summary>
        ''' Base handling runs first; the delete branch reacts only to the DeleteItem menu entry of
        ''' the control named TreeGridSearchResult and marks that event as handled.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case sender.Name
                Case "TreeGridSearchResult"
                    Dim treeGrid As BW2Browser.Controls.TreeGrid = CType(sender, BW2Browser.Controls.TreeGrid)

                    Select Case e.Name
                        Case "MenuItem.DeleteItem"
                            Dim aBoiDescriptors() As Long
                            e.Handled = True
                            Application.Hourglass()
                            Dim di As DeleteInfo = Nothing
                            Dim s As Database.DBScript = Nothing

                            Try
                                ' GetSelectedIDs fills aBoiDescriptors alongside the returned IDs;
                                ' both arrays are read with the same index i below, so item i is
                                ' deleted with its own descriptor.
                                Dim aIDs() As Long = treeGrid.GetSelectedIDs(aBoiDescriptors)

                                SetProgress(GetCaptionByKey("Delete"), 0)
                                di = Portal.CreateDeleteInfo()
                                di.HardDelete = True
                                di.CustomItem("SourceControl") = sender
                                ' Items are collected into one DeleteInfo and flushed every 50:
                                ' with 120 selected IDs, flushes happen after the 50th and 100th
                                ' items, and the remaining 20 go through the final script after
                                ' the loop. Each flush runs and commits in its own transaction, so
                                ' batches already flushed stay deleted if a later batch throws.
                                For i As Integer = 0 To aIDs.GetUpperBound(0)
                                    ' The caption shows a 1-based counter while the fraction uses
                                    ' the 0-based index, so with 4 items the fractions are 0,
                                    ' 0.25, 0.5 and 0.75 as each item is added.
                                    SetProgress(
                                        (i + 1) & " / " & CStr(aIDs.Length),
                                        i / aIDs.Length)
                                    di.DeleteItem(aIDs(i), aBoiDescriptors(i))
                                    If (i + 1) Mod 50 = 0 Then
                                        s = Portal.CreateDBScript()
                                        s.AddBeginTransaction()
                                        s.AddCommitAllTransactionsOnExecute()
                                        Portal.PerformDeleteInfo(di, s)
                                        s.Execute()
                                        s.Dispose()
                                        s = Nothing
                                        ' After a flush the used DeleteInfo is disposed and a
                                        ' fresh one is set up with the same HardDelete flag and
                                        ' source control, so the next batch starts empty.
                                        di.Dispose()
                                        di = Nothing
                                        di = Portal.CreateDeleteInfo()
                                        di.HardDelete = True
                                        di.CustomItem("SourceControl") = sender
                                    End If
                                Next
                                ' Flushes whatever the loop left in di; when the count is an exact
                                ' multiple of 50, this DeleteInfo holds no items.
                                s = Portal.CreateDBScript()
                                s.AddBeginTransaction()
                                s.AddCommitAllTransactionsOnExecute()
                                Portal.PerformDeleteInfo(di, s)
                                s.Execute()
                                s.Dispose()
                                s = Nothing

                            Catch ex As BW2SecurityException
                                ' Security errors and other BW2 errors are shown in a message box
                                ' and end the handler; any other exception type passes on after
                                ' the Finally block.
                                MsgBox(ex.Message, "SecurityException", MessageBoxStyle.Exclamation)
                            Catch ex As BW2Exception
                                MsgBox(ex.Message, "DeleteException", MessageBoxStyle.Exclamation)
                            Finally
                                ' Runs on success and on failure: removes the hourglass, passes -1
                                ' to SetProgress and disposes any script or DeleteInfo still held.
                                ' The loop sets s and the old di to Nothing after disposing them,
                                ' so nothing is disposed twice.
                                Application.EndHourglass()
                                SetProgress("", -1)
                                If s IsNot Nothing Then s.Dispose()
                                If di IsNot Nothing Then di.Dispose()
                            End Try
                    End Select
            End Select
        End Sub
    End Class
#End Region

End Namespace

Namespace Activities

#Region "Activity With Preview"
    ''' <summary>
    ''' Supplies the activity-specific pieces that the preview base class combines: the row SQL,
    ''' embedded pictures, the title block and the body.
    ''' </summary>
    Public Class ActivityWithPreview
        Inherits BusinessSuite.Search.PreviewBase

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Function GetEmbeddedContentId(table As Table) As Long
            Return CLng(table.GetValue("Activity_EmbeddedPictures_Document_ID"))
        End Function

        ''' <summary>
        ''' A document ID of 0 means there is no picture document, so Nothing is returned without
        ''' loading anything.
        ''' </summary>
        Protected Overrides Function GetEmbeddedPictures(docId As Long) As Dictionary(Of String, Byte())
            If docId <> 0 Then
                Return ActivityBase.LoadPictureAttachment(docId)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Title block order: the subject (shown in red with recycle-bin details when the row
        ''' counts as recycled), one line of sender and date range, related properties, Cc and Bcc
        ''' from the stored mail headers, attachments and further relations.
        ''' </summary>
        Protected Overrides Function GetTitleHTML(t As Tools.Table) As String
            Dim sbHtml As New System.Text.StringBuilder

            HtmlAppendTableTitleStart(sbHtml)

            ' CheckRecycleBinTable must run before the AppendProperty calls below, because it can
            ' overwrite row 0 with stored recycle properties that those calls then display.
            If CheckRecycleBinTable(t) Then
                sbHtml.Append("<span style=""color:red"">")
                sbHtml.Append(HtmlEncode(CStr(t.GetValue("Activity_Subject"))))
                sbHtml.Append(" (").Append(Web.HttpUtility.HtmlEncode(GetCaptionByKey("Activity_RecycleBin")))
                Dim d As DateTime = CDate(t.GetValue("Activity_DateRecycleBin"))
                ' An unset date (MinValue) or a user ID of 0 is left out, so the parenthesis can
                ' shrink to just the recycle-bin caption.
                If d <> DateTime.MinValue Then
                    sbHtml.Append(", ").Append(HtmlEncode(Format$(d, "Short Date")))
                End If
                Dim i As Long = CLng(t.GetValue("Activity_RecycleBin_User_ID"))
                If i <> 0L Then
                    sbHtml.Append(", ").Append(HtmlEncode(Portal.Cache.GetItemTextMedium(i)))
                End If
                sbHtml.Append(")</span>")
            Else
                sbHtml.Append(HtmlEncode(CStr(t.GetValue("Activity_Subject"))))
            End If

            HtmlAppendTableTitleEnd(sbHtml)

            Dim from As String = HtmlEncode(CStr(t.GetValue("Activity_From")))
            Dim dateStart As DateTime = t.GetValue(0, "Activity_DateStart")
            Dim dateEnd As DateTime = t.GetValue(0, "Activity_DateEnd")
            Dim sDate As String = ""

            ' The year follows the start date only when start and end fall in different years or
            ' on the same day; an unset end date has year 1, so the year is shown then too. For a
            ' start and end on the same day with times, the result is the start as weekday,
            ' day.month.year and time, then " - " and the end time alone. For an end on a later
            ' day of the same year, the start appears without its year and the end with its full
            ' date.
            If dateStart <> DateTime.MinValue Then
                sDate = Web.HttpUtility.HtmlEncode(Format(dateStart, "ddd, dd.MM."))
                If dateStart.Year <> dateEnd.Year OrElse dateEnd.Date = dateStart.Date Then
                    sDate += Format(dateStart, "yyyy")
                End If
                If dateStart.TimeOfDay.TotalMinutes > 0 Then
                    sDate += Web.HttpUtility.HtmlEncode(Format(dateStart, " HH:mm"))
                End If
            Else
                sDate = "(" + GetCaptionByKey("NoStartDate") + ")"
            End If
            If dateEnd <> DateTime.MinValue Then
                ' An end on the start's day adds only its time, and only when that time is not
                ' midnight. When the start is unset, its Date is the MinValue date, so any set end
                ' date takes the other branch.
                If dateEnd.Date = dateStart.Date Then
                    If dateEnd.TimeOfDay.TotalMinutes <> 0 Then
                        sDate += " - " & Web.HttpUtility.HtmlEncode(Format(dateEnd, "HH:mm"))
                    End If
                Else
                    sDate += " - " & Web.HttpUtility.HtmlEncode(Format(dateEnd, "ddd, dd.MM.yyyy"))
                    If dateEnd.TimeOfDay.TotalMinutes > 0 Then
                        sDate += Web.HttpUtility.HtmlEncode(Format(dateEnd, " HH:mm"))
                    End If
                End If
            End If

            ' The sender and the date text share one row joined by a comma; if either is empty the
            ' other stands alone, and if both are empty no row is written.
            If from = "" Then
                from = sDate
            ElseIf sDate <> "" Then
                from += ", " + sDate
            End If

            If from <> "" Then
                HtmlAppendTableRowStart(sbHtml)
                sbHtml.Append(from)
                HtmlAppendTableRowEnd(sbHtml)
            End If

            HtmlAppendTableSpacer(sbHtml)

            ' Information even if not in hierarchy 
            AppendProperty(sbHtml, t, "Activity_Project_ID")
            AppendProperty(sbHtml, t, "Activity_Account_ID")
            AppendProperty(sbHtml, t, "Activity_AccountContact_ID")
            AppendProperty(sbHtml, t, "Activity_Keywords")
            ' The assigned-to and assigned-from persons are shown only when they differ from the
            ' logged-in user, so the user's own name is not repeated in the preview.
            If CLng(t.GetValue(0, "Activity_AssignedTo_Personnel_ID")) <> Portal.User.ID Then
                AppendProperty(sbHtml, t, "Activity_AssignedTo_Personnel_ID")
            End If
            AppendProperty(sbHtml, t, "Activity_AssignedTo_Team_ID")
            AppendProperty(sbHtml, t, "Activity_To")
            If CLng(t.GetValue(0, "Activity_AssignedFrom_Personnel_ID")) <> Portal.User.ID Then
                AppendProperty(sbHtml, t, "Activity_AssignedFrom_Personnel_ID")
            End If

            ' Cc and Bcc have no columns of their own; they are extracted from the raw
            ' Activity_Headers text, and a row is added only when the result is non-empty.
            Dim headers = CStr(t.GetValue(0, "Activity_Headers"))
            Dim cc = EmailBase.ExtractHeaderCc(headers)

            If cc <> "" Then
                HtmlAppendProperty(sbHtml, GetCaptionByKey("Runtime_Cc"), HtmlEncode(cc))
            End If

            Dim bcc = EmailBase.ExtractHeaderBcc(headers)

            If bcc <> "" Then
                HtmlAppendProperty(sbHtml, GetCaptionByKey("Runtime_Bcc"), HtmlEncode(bcc))
            End If

            HtmlAppendTableAttachments(sbHtml)
            AppendAdditionalRelations(sbHtml)
            Return sbHtml.ToString
        End Function

		''' <summary>
		''' Activities in the folder identified by the fixed GUID show a caption text in place of
		''' their remarks; all other activities have their formatted remarks converted to HTML.
		''' </summary>
		Protected Overrides Function GetBodyHTML(table As Table, imgSB As Text.StringBuilder) As String
			Dim import As String = Nothing

			If CLng(table.GetValue("Activity_Folder_Dimension_ID")) = Portal.GetItemIDbyGUID("c0897dda-ec7a-42cd-b1d5-69c61332c554") Then
				import = GetCaptionByKey("ArchivedActivityText")
			Else
				import = CStr(table.GetValue("Activity_Remarks"))
				import = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(import)
			End If

			Return import
		End Function

		''' <summary>
		''' Builds the whole preview as one table: title block, horizontal rule, then a row holding
		''' the body. The same imgSB is passed to GetBodyHTML and to the plain-text-or-HTML helper,
		''' and the result goes through PostProcessPreviewHtmlBase before it is returned.
		''' </summary>
		Public Overrides Function GetDefaultPreviewHTML(table As Table) As String
			Dim imgSB As New Text.StringBuilder
			Dim importSB As New Text.StringBuilder

			HtmlAppendTableStart(importSB)
			importSB.Append(GetTitleHTML(table))
			HtmlAppendTableHTML(importSB, "<hr>")

			HtmlAppendTableRowStart(importSB)
			HtmlAppendTablePlainTextOrHTML(importSB, imgSB, GetBodyHTML(table, imgSB))
			HtmlAppendTableRowEnd(importSB)

			HtmlAppendTableEnd(importSB)
			importSB.Append("<br>")

			Return PostProcessPreviewHtmlBase(importSB.ToString)
		End Function

        ''' <summary>
        ''' Decides whether the row is shown as recycled. A non-empty Activity_RecycleProperties
        ''' counts as recycled whatever Activity_RecycleBin holds, and it is parsed as
        ''' semicolon-separated name=value pairs. For example,
        ''' "Activity_Project_ID=12;Activity_Account_ID=0" writes 12 and 0 into row 0 of those
        ''' columns. Pairs without exactly one "=" or naming an absent column are skipped, and a
        ''' conversion error ends the loop but still returns True.
        ''' </summary>
        Private Function CheckRecycleBinTable(t As Table) As Boolean
            Dim recycleProps As String = CStr(t.GetValue(0, "Activity_RecycleProperties"))

            If recycleProps <> "" Then
                Try
                    Dim a() As String = Split(recycleProps, ";")

                    For Each x As String In a
                        Dim b() As String = Split(x, "=")

                        If b.Length = 2 AndAlso t.Columns.Exists(b(0)) Then
                            If b(1) = "0" Then
                                t.SetValue(0, b(0), 0)
                            Else
                                If Portal.Cache.CacheExists(CLng(b(1))) Then
                                    t.SetValue(0, b(0), CLng(b(1)))
                                Else
                                    t.SetValue(0, b(0), CLng(b(1)))
                                End If
                            End If
                        End If
                    Next
                Catch
                End Try

                Return True
            Else
                Return CType(t.GetValue(0, "Activity_RecycleBin"), Boolean)
            End If
        End Function

        ''' <summary>
        ''' A non-empty statement from the base class wins. Otherwise the activity is loaded by
        ''' SelectedItemID with every column that the title, body, recycle-bin and picture code
        ''' above reads, so any column used there must also be listed here.
        ''' </summary>
        Protected Overrides Function GetPreviewTableSQL() As String
            Dim s As String

            s = MyBase.GetPreviewTableSQL

            If s = "" Then
                Dim fieldList = "Activity_ID" &
                                ",Activity_BOID" &
                                ",Activity_Project_ID" &
                                ",Activity_Account_ID" &
                                ",Activity_AccountContact_ID" &
                                ",Activity_Status_Dimension_ID" &
                                ",Activity_Icon_Dimension_ID" &
                                ",Activity_DateStart" &
                                ",Activity_DateEnd" &
                                ",Activity_Subject" &
                                ",Activity_Remarks" &
                                ",Activity_Keywords" &
                                ",Activity_From" &
                                ",Activity_To" &
                                ",Activity_AssignedTo_Personnel_ID" &
                                ",Activity_AssignedTo_Team_ID" &
                                ",Activity_AssignedFrom_Personnel_ID" &
                                ",Activity_Headers" &
                                ",Activity_RecycleBin" &
                                ",Activity_DateRecycleBin" &
                                ",Activity_RecycleBin_User_ID" &
                                ",Activity_RecycleProperties" &
                                ",Activity_EmbeddedPictures_Document_ID" &
                                ",Activity_Folder_Dimension_ID" &
                                ",Activity_RemarksType"
                s = "SELECT " & fieldList & " FROM terpActivities WHERE Activity_ID=" & SelectedItemID

            End If

            Return s
        End Function
    End Class


#End Region

End Namespace
