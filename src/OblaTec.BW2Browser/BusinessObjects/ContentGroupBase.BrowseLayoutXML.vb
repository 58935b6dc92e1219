Namespace BusinessObjects

    Partial Friend Class ContentGroupBase

        ''' <summary>
        ''' Writes the group's browse layout as XML into its BrowseLayoutXML property (when the
        ''' group editor has one).
        ''' </summary>
        Private Sub UpdateBrowseLayoutXML()
            Dim groupGuid As String = CStr(Properties("Item_Guid").Value)
            If String.IsNullOrEmpty(groupGuid) Then Return
            Dim xml As String = BusinessItem.ExportBrowseLayoutToXML(groupGuid)
            For Each name As String In {"BusinessObjectGroupInfo_BrowseLayoutXML", "BusinessObjectInfo_BrowseLayoutXML", "BrowseLayoutXML"}
                If Properties.Exists(name) Then
                    Properties(name).ManagedValue = xml
                    Return
                End If
            Next
        End Sub

    End Class

End Namespace
