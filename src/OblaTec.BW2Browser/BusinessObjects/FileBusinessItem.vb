' Represents a stored file attachment as a business item whose bytes live in a separate files-data
' table and are written by a stored procedure call queued on the save script. Setting the data
' through SetBytes or SetDocument triggers OnPropertyChanged, which keeps the hash and size
' properties in step with the bytes before any save. OnSaveInternal then either inserts a new data
' row and links it to the file row through result-set placeholders, or rewrites the existing data
' row. On the first save it also increments any attachment counter on the parent item. The shared
' OnDeleteItem works out the parent and its type when an attachment is deleted, so the attachment
' manager can update that parent's count.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects
Public Class FileBusinessItem
    Inherits BusinessItem
    Implements AttachmentItem

    Public Const BusinessObjectGUID As String = "5ca5cde0-907e-4ef8-833b-b7a5877682b8"

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Adds the raw bytes and their hash as properties of the item. OnPropertyChanged only writes
    ''' the hash when File_Hashcode exists, so the hash is kept up to date only once it has been
    ''' added here.
    ''' </summary>
    Protected Overrides Sub OnFillDefaultValues(props As Hashtable)

        Properties.Add("File_Data", BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, True, PropertyInfo.ContentType.ctNormal, 0)
        Properties.Add("File_Hashcode", BusinessProperty.BusinessPropertyDataTypeEnum.tBinary, True, PropertyInfo.ContentType.ctNormal, 0)

    End Sub

    ''' <summary>
    ''' Whenever File_Data changes, the hash and File_Size are recomputed from the new bytes. A
    ''' Nothing value is treated as an empty array, so the size becomes 0 and the hash is that of
    ''' zero bytes instead of the call failing.
    ''' </summary>
    Protected Overloads Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        If sender.Name = "File_Data" Then
            If Properties.Exists("File_Hashcode") Then
                Dim bytes = If(DirectCast(sender.Value, Byte()), New Byte() {})
                Properties("File_Hashcode").Value = FileManager.GetFileHash(bytes)
                Properties("File_Size").Value = bytes.Length
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs after the base save has added its own statements to dbs, then appends the file-data
    ''' statements. Statements are collected in the script rather than run here, so values only
    ''' known while the script runs are written as [{ResultSet.&lt;name&gt;.&lt;column&gt;}]
    ''' placeholders.
    ''' </summary>
    Protected Friend Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        ' Gives each save a unique result-set prefix, so two file saves queued into the same
        ' script do not collide on their _FileSave select.
        Dim resultGuid = System.Guid.NewGuid.ToString().ToLower(System.Globalization.CultureInfo.InvariantCulture)

        Dim bytes() As Byte = If(DirectCast(Properties("File_Data").Value, Byte()), New Byte() {})
        Dim attachmentCountHasBeenIncreased = False

        ' No data row is linked yet (Nothing or 0), so a new one is inserted. Size and
        ' uncompressed size both take the byte count and the compressed flag is 0; for example, a
        ' 1024-byte file writes 1024,1024,0.
        If Properties("File_FileData_ID").Value Is Nothing OrElse CLng(Properties("File_FileData_ID").Value) = 0 Then
            dbs.AddSQL("INSERT INTO tbw2FilesData (FileData_Name,FileData_Type,FileData_Description,FileData_Size,FileData_SizeUncompressed,FileData_IsCompressed,FileData_Hashcode) VALUES (" & _
                       Properties("File_Name").GetValueSQL(True) & "," & _
                       Properties("File_Type").GetValueSQL(True) & "," & _
                       Properties("File_Description").GetValueSQL(True) & "," & _
                       CStr(bytes.Length) & "," & _
                       CStr(bytes.Length) & "," & _
                       "0," & _
                       CStr(Properties("File_Hashcode").GetValueSQL(True)) & ")")


            ' Captures the identity generated by the insert under <guid>_FileSave, so the later
            ' statements can refer to the new FileData_ID.
            dbs.AddSelect(resultGuid & "_FileSave", Portal.DBHelper.SelectLastIdentity("tbw2FilesData", "FileData_ID", ""))

            Dim itemid As String
            ' A new item has no ID yet, so its file row is found by GUID in a subquery. An
            ' existing item uses its numeric ID directly.
            If ID = 0 Then
                itemid = "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & GUID & "')"
            Else
                itemid = CStr(ID)
            End If

            dbs.AddSQL("UPDATE tbw2Files SET File_FileData_ID = [{ResultSet." & resultGuid & "_FileSave.FileData_ID}] WHERE File_ID = " & itemid)

            Dim parameters As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))
            parameters.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", bytes))
            parameters.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", "[{ResultSet." & resultGuid & "_FileSave.FileData_ID}]"))
            ' The bytes are written by the stored procedure. It receives the placeholder as ID, so
            ' it targets the row inserted above.
            dbs.AddProcedureCall("sp_filesave", "CYRIVO_Images_FileData_Data", parameters)

            'Write instantly back the database ID into the database
            propertyResolver.Add(Properties("File_FileData_ID"), "[{ResultSet." & resultGuid & "_FileSave.FileData_ID}]")

        Else

            ' The data row already exists. Bytes are only rewritten when non-empty, so a save with
            ' no data keeps the stored content.
            If Not bytes Is Nothing AndAlso bytes.Length > 0 Then

                Dim parameters As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))
                parameters.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("Image", bytes))
                parameters.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("ID", CLng(Properties("File_FileData_ID").Value)))
                dbs.AddProcedureCall("sp_filesave", "CYRIVO_Images_FileData_Data", parameters)
            End If

        End If

        ' Only on the first save: find the parent item's business object definition from
        ' File_Item_ID and increment its attachment counter, if it has one.
        If ID = 0 Then 'Wir sind an "onSave", Item noch nicht existiert bis Sub verlassen wird.
            Dim itemID = CLng(Properties("File_Item_ID").Value)
            Dim boi = Portal.ConfigurationInfo.BusinessObjectInfos(Portal.GetItemBOID(itemID)) 'The BO where the FileBusinessItem will be attached
            'ab dann muss geprüft werden, ob sich darauf das Attachmentcount-Feld befindet:
            Dim parentTables As New Hashtable
            Dim i As Integer
            Dim pi As OblaTec.BW2Browser.Infos.PropertyInfo
            ' Maps the lower-cased table of each ID-type property of the parent to that property's
            ' name, which is the key column used to filter that table.
            For i = 0 To boi.PropertyInfos.Count - 1
                pi = boi.PropertyInfos.Item(i)
                If pi.m_PropertyType = PropertyInfo.PropertyTypeEnum.ID Then
                    parentTables(pi.m_Table.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = pi.m_Name
                End If
            Next
            For i = 0 To boi.PropertyInfos.Count - 1
                'This loop does it all. However, in the rare situations, where there are more than one tbw2Item properties within a parent BO,
                'that has exactly the same table and *attachmentcount properties, then more improvements are necessary.
                pi = boi.PropertyInfos.Item(i)
                ' Any property ending in _attachmentcount (any case) in a table with a known key
                ' column is incremented. For example, table tX with key X_ID and counter
                ' X_AttachmentCount, for parent 42, gives UPDATE tX SET
                ' X_AttachmentCount=X_AttachmentCount+1 WHERE X_ID=42.
                If pi.m_Name.EndsWith("_attachmentcount", StringComparison.InvariantCultureIgnoreCase) AndAlso parentTables.ContainsKey(pi.m_Table.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                    dbs.AddSQL("UPDATE " & pi.m_Table & " SET " & pi.m_Name & "=" & pi.m_Name & "+1 WHERE " & CStr(parentTables(pi.m_Table.ToLower(System.Globalization.CultureInfo.InvariantCulture))) & "=" & CStr(itemID))
                    attachmentCountHasBeenIncreased = True
                End If
            Next


            ' Only when a counter was changed, post an update event for the parent: a server event
            ' if the parent's definition allows them, otherwise a local one.
            If attachmentCountHasBeenIncreased Then
                With boi
                    If .AllowServerEventsCreateUpdateDelete Then
                        Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, itemID, .ID, Portal.User.ID, Long.MaxValue,
                                                            "", "")
                    Else
                        'Das Trace ist hier kein Fehler:
                        Portal.PostLocalServerEvent(dbs, ServerEventEnum.UpdateEvent, itemID, .ID, Portal.User.ID, Long.MaxValue,
                                                            "", "") '<- Trace
                    End If
                End With
            End If


        End If
    End Sub

    ''' <summary>
    ''' Makes the parent link read-only once the item is created, so the attachment cannot be
    ''' reassigned to another parent through this property.
    ''' </summary>
    Protected Overrides Sub OnCreate()

        Properties("File_Item_ID").ReadOnly = True
        m_CloseAfterHide = False 'no need to close twice

    End Sub

    Public Sub CheckOut() Implements AttachmentItem.CheckOut
        Throw New System.NotImplementedException()
    End Sub

    Public Sub CheckIn() Implements AttachmentItem.CheckIn
        Throw New System.NotImplementedException()
    End Sub

    Public Sub UndoCheckOut() Implements AttachmentItem.UndoCheckOut
        Throw New System.NotImplementedException()
    End Sub

    Public Sub EditDocument() Implements AttachmentItem.EditDocument
        Throw New System.NotImplementedException()
    End Sub

    Public Sub CheckInAndContinue() Implements AttachmentItem.CheckInAndContinue
        Throw New System.NotImplementedException()
    End Sub

    Public Sub OpenDocumentCopy() Implements AttachmentItem.OpenDocumentCopy
        Throw New System.NotImplementedException()
    End Sub

    Public Sub PrintDocument() Implements AttachmentItem.PrintDocument
        Throw New System.NotImplementedException()
    End Sub

    Public Sub SaveCopyAs() Implements AttachmentItem.SaveCopyAs
        Throw New System.NotImplementedException()
    End Sub

    ReadOnly Property DisplayFilename As String Implements AttachmentItem.DisplayFilename
        Get
            ' The two values are joined with no separator, so this gives "report.pdf" only when
            ' File_Type holds the leading dot, e.g. "report" and ".pdf".
            Return CStr(Properties("File_Name").Value) & CStr(Properties("File_Type").Value)
        End Get
    End Property

    Public Function GetDocumentCopy() As String Implements AttachmentItem.GetDocumentCopy
        Throw New System.NotImplementedException()
    End Function

    Public Function GetBytes() As Byte() Implements AttachmentItem.GetBytes
        Throw New System.NotImplementedException()
    End Function

    Public Sub LockAttachment(ByVal Show As Boolean) Implements AttachmentItem.LockAttachment
        Throw New System.NotImplementedException()
    End Sub

    Public Sub UnlockAttachment(Optional ByVal NoSave As Boolean = False) Implements AttachmentItem.UnlockAttachment
        Throw New System.NotImplementedException()
    End Sub

    ''' <summary>
    ''' When the item is locked by the current user's session, it opens as reserved and editable
    ''' rather than read-only.
    ''' </summary>
    Private Sub FileBusinessItem_Creating() Handles Me.Creating

        If Locked AndAlso CLng(m_itemlockedby_ht("Original.Session_User_ID")) = Portal.User.ID Then
            m_Reserved = True
            m_ReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' Extension, Name and Owner read and write File_Type, File_Name and File_Owner_User_ID
    ''' directly.
    ''' </summary>
    Public Property Extension As String Implements AttachmentItem.Extension
        Get
            Return CStr(Properties("File_Type").Value)
        End Get
        Set(ByVal value As String)
            Properties("File_Type").Value = value
        End Set
    End Property

    Public Property Name As String Implements AttachmentItem.Name
        Get
            Return CStr(Properties("File_Name").Value)
        End Get
        Set(ByVal value As String)
            Properties("File_Name").Value = value
        End Set
    End Property

    Public Sub SetAttachedToID(ByVal id As Long) Implements AttachmentItem.SetAttachedToID
        Throw New System.NotImplementedException()
    End Sub

    Public Sub SetAttachedToID(ByVal id As ResolveID) Implements AttachmentItem.SetAttachedToID
        Throw New System.NotImplementedException()
    End Sub

    Public Property Owner As Long Implements AttachmentItem.Owner
        Get
            Return CLng(Properties("File_Owner_User_ID").Value)
        End Get
        Set(ByVal value As Long)
            Properties("File_Owner_User_ID").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning File_Data goes through OnPropertyChanged, so the hash and size follow the new
    ''' bytes.
    ''' </summary>
    Public Sub SetBytes(ByVal b() As Byte) Implements AttachmentItem.SetBytes
        Properties("File_Data").Value = b
    End Sub

    ''' <summary>
    ''' Reads the whole file into memory. Read failures surface as the BW2Exception raised by
    ''' GetFileBytes.
    ''' </summary>
    Public Sub SetDocument(ByVal filename As String) Implements AttachmentItem.SetDocument
        SetBytes(FileManager.GetFileBytes(filename))
    End Sub

    Public Property DocumentHash As String Implements AttachmentItem.DocumentHash
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public ReadOnly Property BusinessItem As BusinessItem Implements AttachmentItem.BusinessItem
        Get
            Return Me
        End Get
    End Property

    Readonly Property IsLinkedDocument As Boolean Implements AttachmentItem.IsLinkedDocument
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The parent may be given in advance in DeleteInfo's custom items under
    ''' Attachment(&lt;id&gt;).Parent_Item_ID and Parent_Item_BOID. When that entry is absent or 0
    ''' (CLng of Nothing gives 0), the parent and its type are looked up from the file and item
    ''' tables instead. In both cases the count update goes onto the delete's additional script.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        If CLng(deleteinfo.CustomItem("Attachment(" & itemid & ").Parent_Item_ID")) <> 0 Then
            Dim parentItemID As Long = CLng(deleteinfo.CustomItem("Attachment(" & itemid & ").Parent_Item_ID"))
            Dim parentItemTypeID As Long = CLng(deleteinfo.CustomItem("Attachment(" & itemid & ").Parent_Item_BOID"))
            AttachmentManagerBase.OnDeleteParentItemUpdateAttachmentCount(DeleteInfo.Portal, DeleteInfo.AdditionalDBScript, parentItemID, parentItemTypeID)
        Else
            ' values(0) is the parent item ID and values(1) is the parent's business object type
            ' ID.
            Dim values = deleteinfo.Portal.GetSQLTableRow("SELECT File_Item_ID, Item_BOID FROM tbw2Files, tbw2Items WHERE Item_ID=File_Item_ID AND File_ID=" & ItemID)
            Dim parentItemID As Long = CLng(values(0))
            Dim parentItemTypeID As Long = CLng(values(1))
            AttachmentManagerBase.OnDeleteParentItemUpdateAttachmentCount(DeleteInfo.Portal, DeleteInfo.AdditionalDBScript, parentItemID, parentItemTypeID)
        End If
    End Sub

    Public Sub SetAttachmentParent(sourceItem As IAttachmentParent) Implements AttachmentItem.SetAttachmentParent
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace
