Imports OblaTec.BW2Browser.BusinessObjects

Namespace Documents
    Partial Public Class DocumentBase
        ''' <summary>
        ''' Handles the "Create:" key of one relations/identifiers toolbar item, as DocumentType does
        ''' for its own grids: when the item (its last "/" segment) is the browsed object, the user
        ''' picks items (tags and personal tags restricted to this document's identifier groups,
        ''' other objects to items not yet linked) and a document link of the default link type, or
        ''' of the type after "&gt;" in "bo&gt;linktype", is written for each new one. Returns False
        ''' when the toolbar item is another object; linkedItemIds gets the IDs linked.
        ''' </summary>
        Protected Function CreateTreeGridRelationFromIdentifiersOrTags(toolbarItem As String, data As String, key As String, ByRef linkedItemIds As String(), linkItemField As String) As Boolean
            Dim parts = Split(toolbarItem, "/")
            If data <> parts(parts.GetUpperBound(0)) Then Return False

            Dim linkType As String = "f5ce0de0-7980-4e72-9316-c838aae2f5a0"
            Dim args = Split(data, ">")
            If args.Length = 2 Then
                linkType = args(1)
                data = args(0)
            End If

            Dim choice As OblaTec.BW2Browser.Forms.MessageBoxButton
            Dim picked As Long()
            If data = Nortavex.Business.Constants.Common.Objects.Tag.Guid OrElse data = Nortavex.Business.Constants.Common.Objects.PersonalTag.Guid Then
                picked = BrowseMultiSelect(data, BusinessSuiteBase.GetIdentifierSqlWhere(data, {UniqueId}, ""), "", choice)
            Else
                picked = BrowseMultiSelect(data, " NOT EXISTS (SELECT " & linkItemField & " FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & ID & " AND " & linkItemField & " = [{IDFIELD}]) ", "", choice)
            End If
            ' A cancelled or empty selection writes nothing; the toolbar item is handled all the same.
            If choice <> OblaTec.BW2Browser.Forms.MessageBoxButton.OK OrElse picked.Length = 0 Then Return True

            Dim existing As Tools.Table = GetTable("SELECT " & linkItemField & " FROM terpDocumentsLinks WHERE DocumentLink_Document_ID=" & ID)
            Dim linkTypeId As Long = Portal.GetItemIDbyGUID(linkType)
            Dim linked As New List(Of String)
            Using dbs = Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                For Each itemId As Long In picked
                    If existing.GetRowIndex(itemId, 0) < 0 Then
                        Dim link As BusinessItem = CreateItem(linkTypeId, Nothing)
                        link.Properties("DocumentLink_Document_ID").Value = ID
                        link.Properties(linkItemField).Value = itemId
                        link.SaveAndCloseToDBScript(dbs)
                        linked.Add(CStr(itemId))
                    End If
                Next
                dbs.Execute()
            End Using
            linkedItemIds = linked.ToArray()
            Return True
        End Function
    End Class
End Namespace
