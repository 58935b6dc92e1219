' Adds display text to the document subreport's detail table once its data has been loaded. After
' the inherited step runs, it adds six string columns if they are missing and then walks every
' row. Three boolean flags become the engine's localized yes/no captions. The creation and
' modification dates are formatted and joined with the user's medium text, and the item reference
' is translated into readable text.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.BW2Client
Imports OblaTec.BusinessSuite.Common
Imports System.Xml.Serialization
Imports System.Web.Caching
Imports OblaTec.BusinessSuite.Common.Webservice.Common

Namespace Reports.ActiveReport.Reports.Documents
    Public Class DataDocumentSubreport
        Inherits DataBinder

#Region "Methods"

        Protected Overrides Sub OnAfterGetData()
            ' Runs the inherited post-load step before this method reads and extends the table.
            MyBase.OnAfterGetData()

            ' With no rows there is nothing to fill, so the extra text columns are not added
            ' either.
            If TableDetail.RowCount = 0 Then Exit Sub
            Dim lang As String = Me.ReportEngine.Portal.User.CurrentLanguage
            ' The captions are fetched once, outside the loop, and reused for every flag of every
            ' row.
            Dim sYes As String = Me.ReportEngine.GetCaptionByKey("R_Yes")
            Dim sNo As String = Me.ReportEngine.GetCaptionByKey("R_No")
            Dim bTmp, bAnswer As Boolean
            Dim sTmp As String
            Dim bTmp2 As Boolean
            Dim sFormated As String
            Dim sFormated2 As String
            Dim iUserID As Long
            Dim sUserName As String
            Dim iUserID2 As Long
            Dim sUserName2 As String
            Dim itemID As Long
            Dim itemBOID As Long
            ' The existence checks mean a column the table already has is reused rather than added
            ' twice.
            If TableDetail.Columns.Exists("Document_Archive_Text") = False Then TableDetail.Columns.Add("Document_Archive_Text", DataTypeEnum.tString)
            If TableDetail.Columns.Exists("Document_Versions_AutoSave_Text") = False Then TableDetail.Columns.Add("Document_Versions_AutoSave_Text", DataTypeEnum.tString)
            If TableDetail.Columns.Exists("Document_Series_Document_Text") = False Then TableDetail.Columns.Add("Document_Series_Document_Text", DataTypeEnum.tString)
            If TableDetail.Columns.Exists("Document_Created_Date_User") = False Then TableDetail.Columns.Add("Document_Created_Date_User", DataTypeEnum.tString)
            If TableDetail.Columns.Exists("Document_Modified_Date_User") = False Then TableDetail.Columns.Add("Document_Modified_Date_User", DataTypeEnum.tString)
            If TableDetail.Columns.Exists("Document_Item_ID_Text") = False Then TableDetail.Columns.Add("Document_Item_ID_Text", DataTypeEnum.tString)
            For i As Integer = 0 To TableDetail.RowCount - 1
                ' CBool needs each flag column to hold a value that converts to Boolean. True
                ' gives the yes caption, and False gives the no caption.
                bTmp = CBool(TableDetail.GetValue(i, "Document_Archive"))
                sTmp = CStr(IIf(bTmp = True, sYes, sNo))
                TableDetail.SetValue(i, "Document_Archive_Text", sTmp)
                bTmp2 = CBool(TableDetail.GetValue(i, "Document_Versions_AutoSave"))
                sTmp = CStr(IIf(bTmp2 = True, sYes, sNo))
                TableDetail.SetValue(i, "Document_Versions_AutoSave_Text", sTmp)
                bAnswer = CBool(TableDetail.GetValue(i, "Document_Series_Document"))
                sTmp = CStr(IIf(bAnswer = True, sYes, sNo))
                TableDetail.SetValue(i, "Document_Series_Document_Text", sTmp)
                'Creator data
                sFormated = Format(TableDetail.GetValue(i, "Document_Creation_Date"), "dd.MM.yyyy HH:mm")
                ' If the date formats to an empty string, the combined column stays unset for this
                ' row. Otherwise a user text of "Admin" gives "dd.MM.yyyy HH:mm - Admin" with the
                ' date filled in, and an empty user text leaves only the date part.
                If sFormated <> "" Then
                    ' The user ID is converted through its string form, so it must be numeric
                    ' whenever a creation date is present, or the conversion throws.
                    iUserID = CLng(CStr(TableDetail.GetValue(i, "Document_Creation_User_ID")))
                    sUserName = ReportEngine.GetItemTextMedium(iUserID)
                    sTmp = sFormated
                    If sUserName <> "" Then
                        sTmp &= " - " + sUserName
                    End If
                    TableDetail.SetValue(i, "Document_Created_Date_User", sTmp)
                End If

                'Modifier data
                sFormated2 = Format(TableDetail.GetValue(i, "Document_Modification_Date"), "dd.MM.yyyy HH:mm")
                If sFormated2 <> "" Then
                    ' Applies the same rule as the creator block to the modification date and
                    ' user.
                    iUserID2 = CLng(CStr(TableDetail.GetValue(i, "Document_Modification_User_ID")))
                    sUserName2 = ReportEngine.GetItemTextMedium(iUserID2)
                    sTmp = sFormated2
                    If sUserName2 <> "" Then
                        sTmp &= " - " + sUserName2
                    End If
                    TableDetail.SetValue(i, "Document_Modified_Date_User", sTmp)
                End If

                itemID = CLng(TableDetail.GetValue(i, "Document_Item_ID"))
                itemBOID = CLng(TableDetail.GetValue(i, "Document_Item_BOID"))
                ' Fills the item text column from the item ID and its BOID, using the portal and
                ' the medium text form.
                TableDetail.FullTranslate(Me.ReportEngine.Portal, "Document_Item_ID", "Document_Item_BOID", "Document_Item_ID_Text", "Medium")

            Next
        End Sub

#End Region


    End Class
End Namespace
