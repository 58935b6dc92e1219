' Builds an HTML preview of comments: each table yields a title with date and author, recycle-bin
' details in red for recycled comments, and then the comment text. The runtime property
' Runtime_Item_ID holds the item whose comments are shown. The TGComments new-item menu creates a
' comment bound to that item. The caption comes from the parent's host or, failing that, from the
' parent's item text.
Imports System.Text
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business.Constants
Imports OblaTec.BusinessSuite.Search

Namespace Comments
Public Class CommentsPreview
    Inherits PreviewBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Runtime property holding the item whose comments are listed, as an integer with default
        ' 0.
        Me.Properties.Add("Runtime_Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Me.m_IgnoreItemRead = True
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Try
            ' The caption is taken from the parent host's caption, or else from the parent's
            ' medium item text when the parent has a nonzero ID. Any error leaves the caption
            ' unchanged.
            If Me.Parent IsNot Nothing Then
                If Me.Parent.Host IsNot Nothing Then
                    Me.Host.CurrentCaption = Me.Parent.Host.CurrentCaption
                Else
                    If Me.Parent.ID Then
                        Me.Host.CurrentCaption = Me.Portal.BusinessItemTextService.GetText(Me.Parent.ID, BW2Browser.ItemCacheFormat.Medium)
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
        ' Intercepts the TGComments new-item menu: the new comment gets Runtime_Item_ID as its
        ' item and opens as a dialog. Handled is set before the base class sees the event.
        If sender.Name = "TGComments" AndAlso e.Name = "MenuItem.NewItem" Then
            Dim cItem As BusinessItem = Me.CreateItem(Nortavex.Business.Constants.Common.Objects.Comment.Guid, False)
            cItem.Properties("Comment_Item_ID").Value = Me.Properties("Runtime_Item_ID").ValueAsInt64
            cItem.ShowDialog()
            e.Handled = True
        End If
        MyBase.OnControlEvent(sender, e)
    End Sub

    Protected Overrides Function GetTitleHTML(ByVal table As BW2Browser.Tools.Table) As String
        Dim HTML As New StringBuilder
        HtmlAppendTableTitleStart(HTML)
        ' A recycled comment gets a red title with the recycle-bin caption. The recycle date and
        ' the recycling user's text are added only when set; a date of Nothing or a user of 0 is
        ' left out.
        If CheckRecycleBinTable(table) Then
            HTML.Append("<span style=""color:red"">")
            HTML.Append(HtmlEncode(GetPropertyDisplayValue(table, "Comment_Date", Nothing))).Append(" - ").Append(GetPropertyDisplayValue(table, "Comment_User_ID", Nothing))
            HTML.Append(" (").Append(System.Web.HttpUtility.HtmlEncode(GetCaptionByKey("Comment_RecycleBin")))
            Dim d As Date = table.GetValue("Comment_RecycleBinDate")
            If d <> Nothing Then
                HTML.Append(", ").Append(HtmlEncode(Format(d, "Short Date")))
            End If
            Dim UserID As Int64 = table.GetValue("Comment_RecycleBin_User_ID")
            If UserID <> 0 Then
                HTML.Append(", ").Append(HtmlEncode(Me.Portal.Cache.GetItemTextMedium(UserID)))
            End If
            HTML.Append(")")
            HTML.Append("</span>")
        Else
            HTML.Append(HtmlEncode(GetPropertyDisplayValue(table, "Comment_Date", Nothing))).Append(" - ").Append(GetPropertyDisplayValue(table, "Comment_User_ID", Nothing))
        End If
        HtmlAppendTableTitleEnd(HTML)
        AppendProperty(HTML, table, "Comment_Security_Dimension_ID", "")
        AppendProperty(HTML, table, "Comment_Priority_Dimension_ID", "2;")
        AppendProperty(HTML, table, "Comment_Flag_Dimension_ID", "")
        AppendAdditionalRelations(HTML)
        Return HTML.ToString
    End Function

    Protected Overrides Function GetBodyHTML(ByVal table As BW2Browser.Tools.Table, ByVal imgSB As System.Text.StringBuilder) As String
        ' Returns the raw comment text, which GetDefaultPreviewHTML passes to
        ' HtmlAppendTablePlainTextOrHTML.
        Return table.GetValue("Comment_Text")
    End Function

    ''' <summary>
    ''' Lays out the title, a horizontal rule and then the body. The content imgSB collected while
    ''' the body was rendered is appended after the table, just before post-processing.
    ''' </summary>
    Public Overrides Function GetDefaultPreviewHTML(ByVal table As BW2Browser.Tools.Table) As String
        Dim HTML As New StringBuilder
        Dim imgSB As New StringBuilder
        HtmlAppendTableStart(HTML)
        HTML.Append(Me.GetTitleHTML(table))
        HtmlAppendTableHTML(HTML, "<hr>")
        HtmlAppendTablePlainTextOrHTML(HTML, imgSB, GetBodyHTML(table, imgSB))
        HtmlAppendTableEnd(HTML)
        HTML.Append("<br><br>")
        Return PostProcessPreviewHtmlBase(HTML.ToString & imgSB.ToString)
    End Function

    Private Function CheckRecycleBinTable(ByVal t As BW2Browser.Tools.Table) As Boolean
        ' Reads the recycle-bin flag from row 0 of the table.
        Return t.GetValue(0, "Comment_RecycleBin")
    End Function

End Class
End Namespace
