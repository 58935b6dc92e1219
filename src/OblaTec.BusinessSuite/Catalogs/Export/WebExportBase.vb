' Exports a catalog to website files, with the concrete export left to subclasses through
' OnWebExport and GetCatalogStructure. The constructor derives default output folders from the
' engine and creates them. OnInit must then load the structure, translation, attribute and picture
' tables that the protected properties expose. WebExport checks the range and the structure table,
' takes the settings from a dialog or from the multi-action CustomData, and runs OnWebExport. One
' progress window is shared by all items of a multi-action batch.
Imports System.Windows.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports System.IO
Imports System.Text

Namespace Catalogs.Export
	Public MustInherit Class WebExportBase
		Implements IDisposable

#Region "Members"

		''' <summary>
		''' Supplies the business item, catalog ID, dialogs and progress window; set by the
		''' constructor and cleared by Dispose, after which every export method would dereference
		''' Nothing.
		''' </summary>
		Private m_Engine As Export.ExportEngine = Nothing

#Region "Options"

		Public CurrentLanguage As Dialog.DialogBase.Language = Dialog.DialogBase.Language.English
		Public WebRange As Dialog.DialogBase.Range = Dialog.DialogBase.Range.All
		''' <summary>
		''' Comma-separated language codes, replaced by the dialog or by CustomData in
		''' SetUserExportSettings.
		''' </summary>
		Public WebLanguages As String = "01,02,03,04,05"
		''' <summary>
		''' Both paths get constructor defaults; once settings are applied, WebPicturesPath is
		''' rebuilt as WebFilesPath &amp; "\Pictures", so Pictures then sits inside the files folder
		''' rather than beside it.
		''' </summary>
		Public WebFilesPath As String = ""
		Public WebPicturesPath As String = ""
		Public WebExportStructure As Boolean = False
		Public WebExportTranslations As Boolean = False
		Public WebExportPictures As Boolean = False

#End Region

#Region "Attributes"

		''' <summary>
		''' These tables stay Nothing until OnInit runs.
		''' </summary>
		Private m_tbStructure As Tools.Table = Nothing
		Private m_tbTranslations As Tools.Table = Nothing
		Private m_tbAttributes As Tools.Table = Nothing
        Private m_tbPictures As Tools.Table = Nothing

#End Region

#End Region

#Region "Method to implement"

        ''' <summary>
        ''' Receives the resolved WebRange; throwing BW2CancelledException here is reported as a
        ''' cancellation rather than a failure.
        ''' </summary>
        Protected MustOverride Sub OnWebExport(ByVal Range As Dialog.DialogBase.Range)
        Protected MustOverride Function GetCatalogStructure() As Tools.Table

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Engine must not be Nothing. With startup path C:\App and catalog text Shop, the files go
        ''' to C:\App\Exports\Web\Shop\Files and the pictures to C:\App\Exports\Web\Shop\Pictures.
        ''' </summary>
        Public Sub New(ByVal Engine As Export.ExportEngine)
            MyBase.New()
            m_Engine = Engine

            'Set folder path
            Dim folderPath As String = m_Engine.BusinessItem.Application.StartupPath _
              & "\Exports\Web\" & m_Engine.BusinessItem.Portal.Cache.GetItemTextMedium(m_Engine.CatalogID)
            WebFilesPath = folderPath & "\Files"
            WebPicturesPath = folderPath & "\Pictures"

            'Create Folders
            FileTools.AssertPathExists(WebFilesPath, False)
            FileTools.AssertPathExists(WebPicturesPath, False)

        End Sub

#End Region

        ''' <summary>
        ''' Must run before WebExport; otherwise the structure table is Nothing and WebExport stops
        ''' with the CatalogEmpty message. The structure comes from the subclass and the other three
        ''' tables from overridable queries.
        ''' </summary>
        Public Overridable Sub OnInit()
            'Get catalog tables
            m_tbStructure = GetCatalogStructure()
            m_tbTranslations = GetTranslations()
            m_tbAttributes = GetAttributes()
            m_tbPictures = GetPictures()
        End Sub

#Region "Dispose"

		''' <summary>
		''' Releases only the engine reference; the loaded tables remain in their fields.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			On Error Resume Next
			m_Engine = Nothing
		End Sub

#End Region

#Region "Customize export"

		''' <summary>
		''' Returns True once the settings are in place and False when the user cancels the dialog.
		''' In a multi-action, the item that shows the dialog stores its choices in CustomData, and
		''' later items whose answer is zero read them back without prompting.
		''' </summary>
		Private Function SetUserExportSettings(ByVal Range As Dialog.DialogBase.Range) As Boolean

			Dim bIsMulti As Boolean = m_Engine.BusinessItem.ActionCallerInfo.IsMultiAction
            Dim bShowDialog As Boolean = True
            ' A MultiActionAnswer of zero means the batch reuses the stored settings instead of
            ' asking again.
            If bIsMulti Then bShowDialog = (m_Engine.BusinessItem.ActionCallerInfo.MultiActionAnswer <> 0)

			If bShowDialog Then

                'set data
                Dim dlg As Dialog.WebDialog = m_Engine.CreateWebDialog(Range)
				Try
					If dlg.ShowDialog <> BusinessItem.BW2DialogResult.OK Then
                        ' Records NoToAll so the rest of the batch sees that the user refused.
                        If bIsMulti Then m_Engine.BusinessItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.NoToAll
						' Leaves with the default Boolean value False, so WebExport stops before
						' opening the progress window.
						Exit Function
					End If

					'Set from dlg
					If Range = Dialog.DialogBase.Range.All Then
						WebRange = Dialog.DialogBase.Range.All
					Else
						WebRange = dlg.ExportRange
					End If
					WebLanguages = dlg.ExportLanguages
					WebFilesPath = dlg.ExportFilesPath
					WebPicturesPath = WebFilesPath & "\Pictures"
					WebExportStructure = dlg.ExportStructure
					WebExportTranslations = dlg.ExportTranslations
					WebExportPictures = dlg.ExportPictures

					'Set CustomData
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("Range") = WebRange
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("Language") = WebLanguages
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("FilesPath") = WebFilesPath
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportStructure") = WebExportStructure
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportTranslations") = WebExportTranslations
                    m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportPictures") = WebExportPictures

                Finally
					' The dialog is closed whether the user confirmed or cancelled.
					dlg.Close()
				End Try

            Else

                'Get CustomData
                WebRange = CType(m_Engine.BusinessItem.ActionCallerInfo.CustomData("Range"), Dialog.DialogBase.Range)
                WebLanguages = CStr(m_Engine.BusinessItem.ActionCallerInfo.CustomData("Language"))
                WebFilesPath = CStr(m_Engine.BusinessItem.ActionCallerInfo.CustomData("FilesPath"))
                WebPicturesPath = WebFilesPath & "\Pictures"
                WebExportStructure = CBool(m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportStructure"))
                WebExportTranslations = CBool(m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportTranslations"))
                WebExportPictures = CBool(m_Engine.BusinessItem.ActionCallerInfo.CustomData("ExportPictures"))

			End If

			Return True

        End Function

#End Region

#Region "Export"

        ''' <summary>
        ''' Aborts quietly inside a multi-action and shows a message otherwise. Progress is opened
        ''' only on the batch's first item and closed on its last. After a completed run, the files
        ''' folder is opened for the user.
        ''' </summary>
        Public Overridable Sub WebExport(ByVal Range As Dialog.DialogBase.Range)

            'Multi-execution check
            Dim bIsMulti As Boolean = m_Engine.BusinessItem.ActionCallerInfo.IsMultiAction

            ' FromCurrent and OnlyCurrent are not exported; the message is shown only outside a
            ' multi-action.
            If Range = Dialog.DialogBase.Range.FromCurrent OrElse Range = Dialog.DialogBase.Range.OnlyCurrent Then
                If Not bIsMulti Then m_Engine.BusinessItem.MsgBox("ToBeImplemented", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OkOnly, Nothing, "")
                Exit Sub
            End If

            'Check table
            If m_tbStructure Is Nothing OrElse m_tbStructure.RowCount <= 0 Then
                If Not bIsMulti Then m_Engine.BusinessItem.MsgBox("CatalogEmpty", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OkOnly, Nothing, "")
                Exit Sub
            End If

            'Set user's settings 
            If Not SetUserExportSettings(Range) Then Exit Sub

            Dim bCompleted As Boolean = False
            Try

                'Open Progress
                If m_Engine.BusinessItem.ActionCallerInfo.IsFirst Then
                    m_Engine.BusinessItem.Application.Hourglass()
                    m_Engine.OpenProgress("website")
                End If

                'Export
                Try

                    ' Set before the export runs, so the folder is also opened after the
                    ' catalog-handled failures below.
                    bCompleted = True

                    'Export
                    OnWebExport(WebRange)

                    'Completed
                    Exit Sub

                Catch ex As BW2CancelledException
                    ' Cancellation is not rethrown; it only shows the Cancelled caption on the
                    ' progress window.
                    m_Engine.Progress.Line3 = "(" & m_Engine.BusinessItem.GetCaptionByKey("Cancelled") & ")"
                Catch ex As Exception
                    ' Other errors are logged and flagged on the progress window with a critical
                    ' icon, then swallowed so the batch continues.
                    m_Engine.BusinessItem.Portal.Trace.Log(ex, m_Engine.BusinessItem)
                    m_Engine.Progress.Line3 = "(" & m_Engine.BusinessItem.GetCaptionByKey("BW2RunExportFailed") & ")"
                    m_Engine.Progress.Icon = "critical"
                End Try

            Finally

                'Fermeture
                If m_Engine.BusinessItem.ActionCallerInfo.IsLast Then
                    m_Engine.CloseProgress()
                    m_Engine.BusinessItem.Application.EndHourglass()

                    If bCompleted Then
                        ' The path is wrapped in quotes so folders with spaces open correctly
                        ' through the shell.
                        System.Diagnostics.Process.Start(""""c & WebFilesPath & """"c)
                    End If
                End If
            End Try
        End Sub


#End Region

#Region "Shared"
        ''' <summary>
        ''' Case-insensitive substring test: "Photo.JPG" and "a.jpeg" give True, "a.png" gives
        ''' False, and "a.jpg.txt" also gives True because InStr finds ".jpg" anywhere.
        ''' </summary>
        Protected Function IsPicture(ByVal FileType As String) As Boolean
            Return InStr(FileType, ".jpg", CompareMethod.Text) > 0 OrElse InStr(FileType, ".gif", CompareMethod.Text) > 0 OrElse InStr(FileType, ".jpeg", CompareMethod.Text) > 0
        End Function


        ''' <summary>
        ''' Plain text, including Nothing turned into an empty string, is returned unchanged. RTF
        ''' text is rendered by a RichTextBox and copied to the clipboard, which replaces what the
        ''' user had there. It is then pasted into a Word document, saved as UTF-8 HTML in the files
        ''' folder, and the HTML is returned.
        ''' </summary>
        Protected Function GetFormattedDescription(ByVal Description As String) As String
            If Description Is Nothing Then Description = ""

            If Description.StartsWith("{\rtf1") Then
                Dim rtb As New RichTextBox : rtb.Rtf = Description
                ' The trailing newline is added before selecting, so the copied range ends with a
                ' paragraph break.
                rtb.AppendText(vbNewLine)
                rtb.SelectAll()
                rtb.Copy()
                rtb.Dispose()
            Else
                Return Description
            End If

            'Copy description
            Dim WordDoc As New OfficeIntegration.Word.Document(m_Engine.BusinessItem.Portal, WebFilesPath & "\tmpDescription.doc", AccessMethod.CreateOrOverride)
            OfficeIntegration.Word.Range.Paste(WordDoc.Application.InnerApplication.Selection.Range)
            WordDoc.Application.InnerApplication.ActiveWindow.View.Type = 3
            WordDoc.SaveEncodedAs(WebFilesPath & "\tmpDescription.htm", Word.Document.SaveFormat.HTML, Word.Document.Encoding.UTF8)
            WordDoc.Close(False)
            WordDoc = Nothing
            ' Reads back the HTML that Word just wrote; the temporary .doc and .htm files are left
            ' in the files folder.
            Dim FS As New FileStream(WebFilesPath & "\tmpDescription.htm", FileMode.Open)
            Dim SR As New StreamReader(FS, Encoding.UTF8)
            Description = SR.ReadToEnd()
            SR.Close()
            FS.Close()
            Return Description
        End Function

#End Region

#Region "Translations, Attributes, Pictures"

        ''' <summary>
        ''' Returns the WebShop translations plus a fixed list of common codes, each row with five
        ''' caption columns.
        ''' </summary>
        Protected Overridable Function GetTranslations() As Tools.Table
            'Create translation table
            Dim strSql As String = "SELECT Translation_Code, Translation_Caption01, Translation_Caption02, Translation_Caption03, Translation_Caption04, Translation_Caption05 " _
              & "FROM tbw2Translations " _
              & "WHERE Translation_Type = 'WebShop' " _
              & "OR Translation_Code IN ('ChangePassword', 'NewPassword', 'Page', 'Product', 'Products', 'Search', 'UserName', 'Address', 'Country', 'Company', 'Phone', 'Fax', 'Date') "

            Return m_Engine.BusinessItem.Portal.GetTable(strSql)
        End Function

        Protected Overridable Function GetAttributes() As Tools.Table
            Dim strSqlAttributes As String = "SELECT DISTINCT Attribute_ID, Attribute_Name, Caption_Caption01, Caption_Caption02, Caption_Caption03, Caption_Caption04, Caption_Caption05 " & _
                                             "FROM terpCatalogsStructures INNER JOIN terpProducts ON Product_ID = CatalogStructure_Item_ID " & _
                                             "INNER JOIN terpItemsAttributes ON ItemAttribute_Item_ID = Product_ID " & _
                                             "INNER JOIN terpAttributes ON Attribute_ID = ItemAttribute_Attribute_ID " & _
                                             "LEFT OUTER JOIN terpCaptions ON Caption_ID = Attribute_ID "
            ' Limits the attributes to products placed in this catalog; DISTINCT collapses an
            ' attribute shared by several products into one row.
            strSqlAttributes &= "WHERE ItemAttribute_Item_ID = Product_ID AND CatalogStructure_Catalog_ID = " & m_Engine.CatalogID

            Return m_Engine.BusinessItem.Portal.GetTable(strSqlAttributes)
        End Function


        Protected Overridable Function GetPictures() As Tools.Table
            ' Yields one row per document linked to a catalog entry, without filtering by file
            ' type; subclasses can apply IsPicture to Document_Type or Document_Name.
            Dim strSqlPictures As String = "SELECT CatalogStructure_ItemType_Dimension_ID, Item_ID, Item_GUID, Document_ID, Document_Name, Document_Type "
            strSqlPictures &= " FROM terpCatalogsStructures"
            strSqlPictures &= " INNER JOIN terpDocumentsLinks ON CatalogStructure_Item_ID = DocumentLink_Item_ID"
            strSqlPictures &= " INNER JOIN terpDocuments ON DocumentLink_Document_ID = Document_ID "
            strSqlPictures &= " INNER JOIN tbw2Items ON Item_ID = CatalogStructure_Item_ID"
            strSqlPictures &= " WHERE CatalogStructure_Catalog_ID = " & m_Engine.CatalogID
            ' Excludes grouping elements, so only non-grouping catalog entries contribute
            ' documents.
            strSqlPictures &= " AND CatalogStructure_ItemType_Dimension_ID <> " & m_Engine.BusinessItem.Portal.GetItemIDbyGUID(CatalogElement.GetElementTypeGUID(CatalogElement.Type.Grouping))

            Return m_Engine.BusinessItem.Portal.GetTable(strSqlPictures)
        End Function

        ''' <summary>
        ''' These properties return the tables loaded by OnInit, or Nothing before it runs.
        ''' </summary>
        Protected ReadOnly Property TableCatalogStructure() As Tools.Table
            Get
                Return m_tbStructure
            End Get
        End Property
        Protected ReadOnly Property TableTranslations() As Tools.Table
            Get
                Return m_tbTranslations
            End Get
        End Property
        Protected ReadOnly Property TableAttributes() As Tools.Table
            Get
                Return m_tbAttributes
            End Get
        End Property
        Protected ReadOnly Property TablePictures() As Tools.Table
            Get
                Return m_tbPictures
            End Get
        End Property
#End Region

    End Class
End Namespace
