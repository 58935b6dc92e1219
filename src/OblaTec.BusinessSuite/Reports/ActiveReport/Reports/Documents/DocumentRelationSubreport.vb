' Contains the layout and data binder for related documents and the layout for the document
' subreport. The binder adds a text column and fills it with each linked item's translated
' description. The document subreport hides its remarks footer whenever the remarks text is empty.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.BusinessObjects

Namespace Reports.ActiveReport.Reports.Documents
    Public Class DocumentRelationSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub
    End Class

    ''' <summary>
    ''' Related Controls sub report
    ''' </summary>
    Public Class DataDocumentRelationSubreport
        Inherits DataBinder

        ''' <summary>
        ''' Adds DocuRel_Text as an empty string column, then fills it for each row from the linked
        ''' item's id and BOID in "Medium" form.
        ''' </summary>
        Protected Overrides Sub OnGettingData()
            TableDetail.Columns.Add("DocuRel_Text", DataTypeEnum.tString)
            TableDetail.FullTranslate(Me.ReportEngine.Portal, "DocumentLink_Item_ID", "DocumentLink_Item_BOID", "DocuRel_Text", "Medium")
        End Sub

    End Class

    Public Class DocumentSubreport
        Inherits ReportBase

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        ''' <summary>
        ''' GroupFooter2 is shown only when DETAIL_Remarks has text. If that control is missing, the
        ''' section keeps whatever visibility it had.
        ''' </summary>
        Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
            Select Case Section.Name
                Case "GroupFooter2"
                    Dim oRemarks As ARControls.ARControl = Section.Controls("DETAIL_Remarks")
                    If oRemarks IsNot Nothing Then
                        If oRemarks.Text = "" Then
                            Section.Visible = False
                        Else
                            Section.Visible = True
                        End If
                    End If
            End Select
        End Sub

    End Class

End Namespace
