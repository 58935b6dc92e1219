' Writes one business solution to a compressed binary file. ExportSolution checks the caller's
' rights, reads the solution header and chooses a target path, either from a save dialog or from
' the caller. It then runs one batch of queries for the solution's streams, roles, security
' groups, translations, images, numbers and role security settings, and writes them in a fixed
' order through a BinaryWriter over a DeflateStream. File attachments go through
' ExportAllAttachmentItems, which builds a query from a business object's property infos and
' passes the rows to ExportTable. ExportAllSolutionData and the related items' own Export calls
' follow, and SetItemGuids must fill m_ImportExportGuids and m_ImportExportBOIDs before any of
' this SQL is built.
Partial Public Class Portal
    Implements IDisposable


    ''' <summary>
    ''' If exportPath is Nothing the user picks the file, and cancelling returns before any query
    ''' runs or any file is written. An empty or unknown solution GUID throws ArgumentException, and
    ''' missing rights throw BW2SecurityException.
    ''' </summary>
    Public Sub ExportSolution(ByVal SolutionGUID As String, Optional ByVal exportPath As String = Nothing)
        If SolutionGUID = "" Then
            Throw New ArgumentException("the solutionguid must not be empty")
        End If

        If (Not ConfigurationInfo.BusinessSolutionInfos.Exists(SolutionGUID)) Then
            Throw New ArgumentException("unknown solution")
        End If

        Dim solutionInfo As Infos.BusinessSolutionInfo = ConfigurationInfo.BusinessSolutionInfos(SolutionGUID)
        ' The user must always be a solution developer. Unless the solution is a PlatformService,
        ' the user must also own it, so a developer who is not the owner passes only for platform
        ' services.
        If (solutionInfo.Type <> Infos.BusinessSolutionInfo.BusinessSolutionType.PlatformService _
                AndAlso (Not solutionInfo.IsSolutionOwner(User.GUID))) OrElse Not (User.IsSolutionDeveloper) Then
            Throw New BW2Global.BW2SecurityException("no export permission. you must be solution owner to do that.")
        End If

        Dim exportItem As BusinessObjects.BusinessItem = Application.OpenItem(SolutionGUID, BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly)


        ' The header is built while the item is open. The item is closed right away, so from here
        ' on only the header's data is used.
        Dim solutionFileHeader As SystemSolution.SolutionFileHeader = New SystemSolution.SolutionFileHeader(exportItem)

        exportItem.Close()


        ' For example, solution name "Sales" with version "2.1" gives the default file name "Sales
        ' (2.1)", which the dialog shows as the file name and the title.
        Dim defaultFileName As String = solutionFileHeader.SolutionName & " (" & solutionFileHeader.SolutionVersion & ")"

        Dim exportDirectory As String = Nothing


        Dim userPath As String
        If exportPath Is Nothing Then


            ' The default folder lies under the application's startup path and is made to exist
            ' before the dialog uses it as the initial directory.
            exportDirectory = Application.StartupPath & "\Exports\Solutions"
            BW2Global.FileTools.AssertPathExists(exportDirectory, False)

            Dim saveFileDialog As New SaveFileDialog
            saveFileDialog.DefaultExt = ".bw2solution"
            saveFileDialog.AddExtension = True
            saveFileDialog.Filter = "BW2 Business-Solution (*.bw2solution)|*.bw2solution"
            saveFileDialog.DereferenceLinks = True
            saveFileDialog.FileName = defaultFileName
            saveFileDialog.InitialDirectory = exportDirectory
            saveFileDialog.RestoreDirectory = True
            saveFileDialog.Title = defaultFileName

            If saveFileDialog.ShowDialog() <> DialogResult.OK Then Return

            Application.DoEvents(True)


            userPath = saveFileDialog.FileName
        Else
            userPath = exportPath
        End If


        ' This must run before any query below, because m_ImportExportGuids and
        ' m_ImportExportBOIDs are spliced straight after IN, so they must already hold
        ' parenthesised lists.
        SetItemGuids()
        ' This is put in front of a column name, so for example "... IN (...)" & SolutionJoin &
        ' "Role_BusinessSolution_GUID" only keeps rows whose solution GUID column equals this
        ' solution.
        Dim SolutionJoin As String = " AND '" & SolutionGUID & "' = " 'these are used for all the items

        Dim Boids As Tools.Table

        Using dbs As Database.DBScript = Application.CreateDBScript()
            ' The command timeout and the script timeout are both set to 3000 * 100 = 300000,
            ' which allows long-running exports.
            dbs.AddCommandTimeout(3000 * 100)
            dbs.Timeout = 3000 * 100

            dbs.AddSelect("boids", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid IN " & m_ImportExportGuids)
            Dim ResultSet As Database.ResultSet = dbs.Execute
            Boids = ResultSet.GetTable("boids")
        End Using

        ' This is the ID of the business object info that the boidmapper select filters Item_BOID
        ' on. Those Item_ID/Item_Guid pairs are written right after the header.
        Dim businessObjectBOItemInfo_ID As Long = m_App.portal.ConfigurationInfo.BusinessObjectInfos("6757bd16-bb73-4418-96b9-0371e087edee").ID
        Using dbs As Database.DBScript = Application.CreateDBScript()
            dbs.AddCommandTimeout(3000 * 100)
            dbs.Timeout = 3000 * 100
            ' All selects in this script run as one batch inside a single transaction, which is
            ' committed when Execute runs.
            dbs.AddBeginTransaction()
            dbs.AddSelect("solutionid", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & SolutionGUID & "'")
            dbs.AddSelect("boidmapper", "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_BOID =" & businessObjectBOItemInfo_ID)
            ' Keeps the solution's own item, plus every stream whose item belongs to one of the
            ' export BOIDs and whose solution GUID matches. The LEFT JOIN keeps streams that have
            ' no BusinessObjectInfo row, and the rows come out in Stream_ID order.
            dbs.AddSelect("streams", "SELECT * FROM tbw2Streams LEFT JOIN tbw2BusinessObjectInfos ON BusinessObjectInfo_ID = Stream_ID INNER JOIN tbw2Items ON Item_ID = Stream_ID WHERE (Item_Guid = '" & SolutionGUID & "') OR (Item_BOID IN " & m_ImportExportBOIDs & SolutionJoin & "Stream_BusinessSolution_GUID ) ORDER BY Stream_ID")
            dbs.AddSelect("roles", "SELECT * FROM tbw2Roles INNER JOIN tbw2Items ON Item_ID = Role_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & SolutionJoin & "Role_BusinessSolution_GUID")
            dbs.AddSelect("secgroups", "SELECT * FROM tbw2SecurityGroups INNER JOIN tbw2Items ON Item_ID = SecurityGroup_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & SolutionJoin & "SecurityGroup_BusinessSolution_GUID")
            dbs.AddSelect("translations", "SELECT * FROM tbw2Translations INNER JOIN tbw2Items ON Item_ID = Translation_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & SolutionJoin & "Translation_BusinessSolution_GUID")
            dbs.AddSelect("images", "SELECT * FROM tbw2Images INNER JOIN tbw2Items ON Item_ID = Image_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & SolutionJoin & "Image_BusinessSolution_GUID")
            dbs.AddSelect("numbers", "SELECT * FROM tbw2Numbers INNER JOIN tbw2Items ON Item_ID = Number_ID WHERE Item_BOID IN " & m_ImportExportBOIDs & SolutionJoin & "Number_BusinessSolution_GUID")

            ' The bracketed placeholder refers by name to the solutionid result, which is added
            ' earlier in this same script. Each row gives a related item ID and its CustomBit01
            ' flag, which is used later as the open-style flag.
            dbs.AddSelect("exportitems", "SELECT Relation_Second_Item_ID, Relation_CustomBit01 FROM tbw2Relations WHERE Relation_First_Item_ID=[{ResultSet.solutionid.Item_ID}]")

            ' This select may fail without failing the script, so "dontexport" can be missing,
            ' which the Nothing check after Execute allows for.
            dbs.AddSelectIgnoreException("dontexport", "SELECT Item_ID FROM tbw2BusinessObjectSettings, tbw2Items WHERE Item_Guid=BusinessObjectSetting_Item_Guid AND BusinessObjectSetting_NoExport=1")

            ' Role and security group IDs are joined back to tbw2Items so the rows carry GUIDs
            ' instead of IDs. Rows are limited to security groups that belong to this solution.
            Dim SQLROLESSECURITYFORSOLUTION As String = "select role.Item_Guid as RoleSecurity_Role_Guid,secgroup.Item_Guid as RoleSecurity_SecurityGroup_Guid,RoleSecurity_AllowRead,RoleSecurity_AllowReadCondition,RoleSecurity_AllowCreate,RoleSecurity_AllowCreateCondition,"
            SQLROLESSECURITYFORSOLUTION &= "RoleSecurity_AllowEdit,RoleSecurity_AllowEditCondition,RoleSecurity_AllowExport,RoleSecurity_AllowExportCondition,RoleSecurity_AllowDelete,RoleSecurity_AllowDeleteCondition"
            SQLROLESSECURITYFORSOLUTION &= " from tbw2RolesSecuritySettings inner join tbw2Items role on role.Item_ID=RoleSecurity_Role_ID inner join tbw2Items secgroup on secgroup.Item_ID=RoleSecurity_SecurityGroup_ID inner join tbw2Roles on Role_ID = RoleSecurity_Role_ID inner join tbw2SecurityGroups on "
            SQLROLESSECURITYFORSOLUTION &= "SecurityGroup_ID = RoleSecurity_SecurityGroup_ID where SecurityGroup_BusinessSolution_Guid='" & SolutionGUID & "'"
            dbs.AddSelect("rolessecuritysettings", SQLROLESSECURITYFORSOLUTION)

            Dim SQLAttachments As String = ""
            ' Builds the set of attachment owners as a UNION of two parts. The first part is the
            ' stream IDs selected as for "streams", but with the BOIDs looked up from
            ' m_ImportExportGuids. The second part is the items related to the solution. It is
            ' used only as the File_Item_ID filter for the attachment export.
            SQLAttachments &= "(SELECT Stream_ID AS Item_ID FROM tbw2Streams INNER JOIN tbw2Items ON Item_ID = Stream_ID WHERE (Item_Guid = '" & SolutionGUID & "') OR (Item_BOID IN (SELECT Item_ID FROM tbw2Items WHERE Item_Guid IN " & m_ImportExportGuids & ")" & SolutionJoin & "Stream_BusinessSolution_GUID ))"
            SQLAttachments &= " UNION "
            SQLAttachments &= "(SELECT Relation_Second_Item_ID AS Item_ID FROM tbw2Relations WHERE Relation_First_Item_ID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & SolutionGUID & "'))"




            dbs.AddCommitAllTransactionsOnExecute()
            Dim ResultSet As Database.ResultSet = dbs.Execute
            ' Keys are Long item IDs and every value is True. Lookups must also use CLng so that
            ' the boxed key types match.
            Dim NoExportHash As New Hashtable
            Dim DontExportTable As Tools.Table = ResultSet.GetTable("dontexport")
            If DontExportTable IsNot Nothing Then
                For i As Integer = 0 To DontExportTable.RowCount - 1
                    NoExportHash(CLng(DontExportTable.GetValue(i, 0))) = True
                Next
            End If

            Dim TimeStart As Date = Date.Now

            Dim StreamTable As Tools.Table = ResultSet.GetTable("streams")
            Dim SystemStreamBOInfoID As Long = m_App.portal.ConfigurationInfo.BusinessObjectInfos("a7c63bd7-ce6a-40c9-825c-220ea34903b1").ID


            Dim irow As Integer
            ' remove streams that shouldn’t be exported
            For irow = StreamTable.RowCount - 1 To 0 Step -1
                If CLng(StreamTable.GetValue(irow, "Stream_BOID")) = SystemStreamBOInfoID Then
                    StreamTable.SetValue(irow, "Stream_Stream2", Nothing)
                End If
                If NoExportHash.ContainsKey(CLng(StreamTable.GetValue(irow, "Stream_ID"))) Then
                    StreamTable.DeleteRow(irow)
                End If
            Next

            ' FileMode.Create replaces any existing file at the chosen path.
            Using fs As New IO.FileStream(userPath, IO.FileMode.Create, IO.FileAccess.Write)
                ' leaveOpen is True, so closing the writer and deflate stream leaves fs open for
                ' the trailing bytes written after the compressed data.
                Using ds As New IO.Compression.DeflateStream(fs, IO.Compression.CompressionMode.Compress, True)
                    Dim bw As New IO.BinaryWriter(ds)
                    ' The order of the writes below makes up the file layout, so a reader has to
                    ' consume the sections in exactly this order.
                    solutionFileHeader.Write(bw)

                    ResultSet.GetTable("boidmapper").WriteToBinaryWriter(bw)

                    StreamTable.WriteToBinaryWriter(bw)

                    ResultSet.GetTable("roles").WriteToBinaryWriter(bw)
                    ResultSet.GetTable("secgroups").WriteToBinaryWriter(bw)
                    ' An empty table fills the section slot between security groups and
                    ' translations, so the later sections stay in their positions.
                    Dim dummy As New Tools.Table
                    dummy.WriteToBinaryWriter(bw)


                    ResultSet.GetTable("translations").WriteToBinaryWriter(bw)
                    ResultSet.GetTable("images").WriteToBinaryWriter(bw)

                    ResultSet.GetTable("numbers").WriteToBinaryWriter(bw)

                    ResultSet.GetTable("rolessecuritysettings").WriteToBinaryWriter(bw)


                    ' Write(0) and Write(1) each write a 4-byte Int32. They are followed by a
                    ' length-prefixed string, the attachment rows, and then two more Int32 zeros.
                    bw.Write(0)
                    bw.Write(1)
                    bw.Write("System Attachments")
                    ExportAllAttachmentItems(ConfigurationInfo.BusinessObjectInfos("5ca5cde0-907e-4ef8-833b-b7a5877682b8"), bw, "File_Item_ID IN (" & SQLAttachments & ")")
                    bw.Write(0)
                    bw.Write(0)


                    ' NoExportHash is passed on so that the solution data export can skip the same
                    ' flagged items that were removed from the streams.
                    Me.ExportAllSolutionData(bw, SolutionGUID, NoExportHash)


                    Dim ItemsToBeExported As Tools.Table = ResultSet.GetTable("exportitems")

                    ' With no "exportitems" table, the item section is just a count of zero.
                    If ItemsToBeExported Is Nothing Then
                        bw.Write(0)
                    Else

                        Dim itemsList As New ArrayList
                        Dim businessObjectsList As New ArrayList
                        Dim OpenStyle As Hashtable = New Hashtable
                        Dim BusinessObjectsOpenStyle As New Hashtable
                        Dim ItemGuid As Long
                        ' Each relation row is sorted three ways. A business object info ID queues
                        ' that whole object, a group ID queues each member object, and any other
                        ' ID queues a single item. For duplicates, the first flag seen is kept.
                        For irow = 0 To ItemsToBeExported.RowCount - 1
                            ItemGuid = CLng(ItemsToBeExported.GetValue(irow, 0))
                            Dim OS As Boolean = CBool(ItemsToBeExported.GetValue(irow, 1))

                            Try
                                If ConfigurationInfo.BusinessObjectInfos.Exists(ItemGuid) Then
                                    Dim BO2Export As Infos.BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(ItemGuid)

                                    If (Not BusinessObjectsOpenStyle.ContainsKey(BO2Export.ID)) Then
                                        businessObjectsList.Add(BO2Export.ID)
                                        BusinessObjectsOpenStyle.Add(BO2Export.ID, OS)
                                    End If
                                ElseIf ConfigurationInfo.BusinessObjectGroupInfos.Exists(ItemGuid) Then
                                    ' MembersID is a comma-separated ID list, and each entry is
                                    ' converted with CLng for both the key check and the list.
                                    For Each BOID As String In Split(ConfigurationInfo.BusinessObjectGroupInfos(ItemGuid).MembersID, ",")
                                        If (Not BusinessObjectsOpenStyle.ContainsKey(CLng(BOID))) Then
                                            businessObjectsList.Add(CLng(BOID))
                                            BusinessObjectsOpenStyle.Add(CLng(BOID), OS)
                                        End If
                                    Next
                                Else
                                    If (Not OpenStyle.ContainsKey(ItemGuid)) Then
                                        itemsList.Add(ItemGuid) ' add item to the list of items to be exported
                                        OpenStyle.Add(ItemGuid, OS)
                                    End If
                                End If
                            Catch ex As ArgumentException
                                'oh well. the attachments scripts above took care of this
                            End Try
                        Next

                        Boids = Nothing
                        If (businessObjectsList.Count > 0) Then
                            Using dbs2 As Database.DBScript = Application.CreateDBScript
                                ' Items of the queued business objects inherit their object's flag
                                ' unless the item was already listed directly. For example, item
                                ' 42 related directly with flag False, whose object was queued
                                ' with True, keeps False, because direct items were added first.
                                dbs2.AddSelect("items", "SELECT Item_ID, Item_BOID FROM tbw2Items WHERE Item_BOID IN (" & Join(businessObjectsList.ToArray(), ",") & ")")
                                Dim ResultSet2 As Database.ResultSet = dbs2.Execute
                                Boids = ResultSet2.GetTable("items")
                                If Boids IsNot Nothing Then
                                    For i As Integer = 0 To Boids.RowCount - 1
                                        ItemGuid = CLng(Boids.GetValue(i, 0))
                                        If (Not OpenStyle.ContainsKey(ItemGuid)) Then
                                            itemsList.Add(ItemGuid) ' add item to the list of items to be exported
                                            OpenStyle.Add(ItemGuid, BusinessObjectsOpenStyle(CLng(Boids.GetValue(i, 1)))) ' preserve the open style
                                        End If
                                    Next
                                End If
                            End Using
                        End If

                        ' Items are buffered in memory because their count must come before them
                        ' in the file, and it is known only after every export has been tried.
                        Dim itemsBuffer As New IO.MemoryStream
                        Dim exportedCount As Integer = 0
                        For i As Integer = 0 To itemsList.Count - 1
                            ItemGuid = CLng(itemsList.Item(i))
                            ' Each item gets its own buffer, so an export that throws part-way
                            ' leaves no partial bytes in itemsBuffer.
                            Dim itemBuffer As New IO.MemoryStream
                            Dim itemWriter As New IO.BinaryWriter(itemBuffer)
                            ' Each item record starts with its Boolean open-style flag, followed
                            ' by whatever the item's Export writes.
                            itemWriter.Write(CBool(OpenStyle(ItemGuid)))
                            Dim itmToExport As BusinessObjects.BusinessItem = m_App.m_StartItem.OpenItem(ItemGuid, BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, False, Nothing)
                            Try
                                ' A failed export is traced and the loop moves on. That item
                                ' is left out of the file and of the count.
                                itmToExport.Export(itemWriter)
                                itemWriter.Flush()
                                itemBuffer.WriteTo(itemsBuffer)
                                exportedCount += 1
                            Catch ex As Exception
                                Trace.BW2Trace(ex, itmToExport)
                            Finally
                                itmToExport.Close()
                            End Try
                        Next
                        ' Flushing bw first puts the count into the compressed stream ahead of the
                        ' buffered item records, which are then written through the same base
                        ' stream.
                        bw.Write(exportedCount)
                        bw.Flush()
                        itemsBuffer.WriteTo(bw.BaseStream)
                    End If


                    ' Closing the BinaryWriter also closes the DeflateStream, which flushes the
                    ' remaining compressed data. fs stays open because of leaveOpen.
                    bw.Close()
                End Using
                ' Three zero bytes are added after the compressed data, uncompressed, straight
                ' onto the file stream.
                fs.WriteByte(0)
                fs.WriteByte(0)
                fs.WriteByte(0)
                fs.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Only Databound business object infos are accepted, and anything else throws
    ''' ArgumentException. The query is built from the object's property infos, so at least one ID
    ''' property outside tbw2Items is needed: without one, strWithTo stays empty and Substring(1)
    ''' throws.
    ''' </summary>
    Friend Sub ExportAllAttachmentItems(ByVal boi As Infos.BusinessObjectInfo, ByVal bw As IO.BinaryWriter, Optional ByVal AdditionalWhere As String = "", Optional ByVal SolutionGuid As String = "")
        If boi.Type <> Infos.BusinessObjectInfo.ObjectType.Databound Then Throw New ArgumentException("Unable to export data for Overviews")

        Dim strWithTo As String = ""
        Dim strSelectTo As String = ""
        Dim strSelectToID As String = ""
        Dim strSelectToBOID As String = ""
        Dim strWhere As String = ""
        Dim propHash As New Hashtable
        Dim irow As Integer

        Dim joinHash As New Hashtable
        Dim otherTablesHash As New Hashtable
        Dim SolutionGuidPropertyName As String = ""
        For irow = 0 To boi.PropertyInfos.Count - 1
            Dim pi As Infos.PropertyInfo = boi.PropertyInfos(irow)
            ' Properties stored in tbw2Items are not sorted into the column lists, but they are
            ' still recorded in propHash with their table.
            If Not String.Equals(pi.m_Table, "tbw2items", StringComparison.InvariantCultureIgnoreCase) Then
                ' Each ID property adds its table to the FROM list. joinHash, keyed by table,
                ' gives one "table ID = Item_ID" condition per table, and a later property of the
                ' same table overwrites the earlier name.
                If pi.m_PropertyType = Infos.PropertyInfo.PropertyTypeEnum.ID Then
                    strSelectToID &= "," & pi.m_Name
                    joinHash(pi.m_Table) = pi.m_Name
                    strWithTo &= "," & pi.m_Table
                ElseIf pi.m_PropertyType = Infos.PropertyInfo.PropertyTypeEnum.BOID Then
                    strSelectToBOID &= "," & pi.m_Name
                ElseIf pi.m_BrowseGUID <> "" AndAlso pi.m_DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                    If pi.m_Name <> "File_Folder_ID" AndAlso pi.m_Name <> "File_Owner_User_ID" Then
                        strSelectTo &= "," & pi.m_Name
                    End If
                ElseIf pi.m_BrowseGUID = "fdd6c153-1360-46b2-b4cf-6d31648c4f6c" AndAlso pi.m_DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                    SolutionGuidPropertyName = pi.m_Name
                End If
            End If
            propHash(pi.m_Name) = pi.m_Table
        Next
        Dim cmd As String = ""
        ' Tables are comma-joined, and the WHERE clause ties each row to its file data and to the
        ' item whose GUID is this business object's GUID.
        cmd = "SELECT * FROM tbw2Items" & strWithTo & ", tbw2FilesData WHERE FileData_ID = File_FileData_ID AND Item_BOID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & boi.GUID & "')"
        For Each kvp As DictionaryEntry In joinHash
            cmd &= " AND " & CStr(kvp.Value) & "=Item_ID"
        Next

        If AdditionalWhere <> "" Then
            cmd &= " AND (" & AdditionalWhere & ")"
        End If
        If boi.m_ExportSQLWhere <> "" Then
            cmd &= " AND (" & boi.m_ExportSQLWhere & ")"
        End If
        ' The solution filter is added only when both values are set. ExportSolution passes no
        ' SolutionGuid, so attachments there are limited only by AdditionalWhere and
        ' m_ExportSQLWhere.
        If SolutionGuidPropertyName <> "" AndAlso SolutionGuid <> "" Then
            cmd &= " AND (" & SolutionGuidPropertyName & "='" & SolutionGuid & "')"
        End If


        ' A case-insensitive table of the values ReplaceSQL may substitute into the command. The
        ' same table is handed to ExportTable.
        Dim h As Hashtable = Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
        h("Export.SolutionGuid") = SolutionGuid
        h("Export.BusinessObject_SolutionGuid") = boi.BusinessSolutionGUID
        h("Export.BusinessObject_Guid") = boi.GUID

        Dim FinalSQL As String = Application.StartItem.ReplaceSQL(cmd, True, h, False)

        Dim tbl As Tools.Table = GetTable(FinalSQL)
        ' Substring(1) drops the leading comma that each append put in front of the table list.
        ' The unreplaced cmd is passed along with the fetched rows.
        ExportTable(tbl, cmd, propHash, strWithTo.Substring(1), strSelectToID, strSelectToBOID, strSelectTo, bw, h, Nothing)


    End Sub
End Class
