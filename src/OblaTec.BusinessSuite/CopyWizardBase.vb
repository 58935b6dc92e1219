' Base for copy wizards: the OK button checks the required input and then hands off to the
' subclass's OnCopyItem, while CopyItem does the copying itself. CopyItem opens the source item
' named by the runtime ID and BOID properties and clones it into a new item with the wizard's
' code. It then exports related items picked by flag properties and maps the source ID to the new
' item's GUID. It reads them back into the same transactional DBScript and executes it, returning
' the new item's ID. The copy is saved with item security off; in one case the flag is set back
' after execution.
Imports System.Globalization
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

''' <summary>
''' Subclasses must implement OnCopyItem and may override OnPropertiesCopied, CopyItem and
''' CopyAttachments.
''' </summary>
Public MustInherit Class CopyWizardBase
  Inherits BusinessSuiteBase

  ''' <summary>
  ''' Runs on OK after CheckDataComplete, between Hourglass and the EndHourglass in Finally, so the
  ''' hourglass ends even if it throws.
  ''' </summary>
  Protected MustOverride Sub OnCopyItem()

  Protected Overrides Sub OnCreate()
    MyBase.OnCreate()

    'create the input runtime properties
    MyBase.Properties.Add("Runtime_Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = "a91394fa-4495-4c0a-9f1b-fbd334ddeefe"
    ' Together with Runtime_Item_ID this identifies the source item that CopyItem opens read-only;
    ' both start at 0.
    MyBase.Properties.Add("Runtime_Item_BOID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
    ' Marked RequiresValue, so the CheckDataComplete call on OK covers it; CopyItem writes this
    ' value into the copy's code property.
    MyBase.Properties.Add("Runtime_Item_Code", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True

  End Sub

  Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

    MyBase.OnControlEvent(sender, e)

    ' The base handler sees every event first; only clicks on the two buttons are acted on here.
    If e.Name = "Click" Then
      Select Case sender.Name
        Case "ButtonOK"
          With Application
            Try
              .Hourglass()
              MyBase.CheckDataComplete()

              'copy item for later reference
              OnCopyItem()
            Finally
              .EndHourglass()
            End Try
          End With

        Case "ButtonCancel"
          Me.Close()
      End Select
    End If
  End Sub

  ''' <summary>
  ''' Called by CopyItem after the source values and the new code are on the unsaved copy and before
  ''' anything is written, so subclasses can adjust the copy; empty by default.
  ''' </summary>
  Protected Overridable Sub OnPropertiesCopied(ByVal tbi As OblaTec.BW2Browser.BusinessObjects.BusinessItem)

  End Sub

  ''' <summary>
  ''' Copy the open item
  ''' </summary>
  ''' <param name="CodePropName">Code property name of the new item to set</param>
  ''' <param name="NewCode">The new code of the item to set</param>
  ''' <param name="Properties">All propeties as separated string by a semicolon to be checked; only if ALL values are TRUE the SQL will be executed</param>
  ''' <param name="GUIDs">All Guids to be counted within the export like: '123243-23423525-2346234-2345345', sperated by SEMICOLON</param>
  ''' <param name="SQLs">All for each GUid separated SQL statements</param>
  Protected Overridable Function CopyItem(ByVal CodePropName As String, _
                                                ByVal NewCode As String, _
                                                ByVal Properties() As String, _
                                                ByVal GUIDs As String(), _
                                                ByVal SQLs As String()) As Long
    ' Properties, GUIDs and SQLs are read as parallel arrays, entry i of each belonging together,
    ' so they need equal length. The result is the database ID of the new item. If an exception is
    ' caught below, no Return runs and the function yields 0, the default Long.
    With Application
      Try
        .Hourglass()

        ' The source stays open read-only until CloseToDBScript adds its closing to the script.
        Dim itemid As Long = CLng(MyBase.Properties("Runtime_Item_ID").Value)

        Dim BusinessItem As BusinessItem = MyBase.OpenItem(itemid, CLng(MyBase.Properties("Runtime_Item_BOID").Value), BusinessItem.OpenStyle.OpenReadOnly)

        'open temp object
        Dim TempITEM As BusinessItem = MyBase.CreateItem(CLng(MyBase.Properties("Runtime_Item_BOID").Value), Nothing, True)
        ' CreateItem gives a new item of the same business object, and CopyFrom fills it with all
        ' values of the source.
        TempITEM.CopyFrom(BusinessItem)

        Dim TheProp As BusinessProperty
        Dim securityGroupValue As Boolean = False
        Dim SecurityPropName As String

        'get the item security property to find if copied item should be visible for all
        For Each Prop As DictionaryEntry In TempITEM.Properties
          TheProp = DirectCast(Prop.Value, BusinessProperty)
          ' The first property whose name ends in _ItemSecurityActive (any case) holds the
          ' security flag. Its value is remembered and set False on the copy. If none matches,
          ' securityGroupValue stays False and SecurityPropName is never set.
          If TheProp.Name.EndsWith("_ItemSecurityActive", True, CultureInfo.InvariantCulture) Then
            securityGroupValue = CBool(TheProp.Value)
            SecurityPropName = TheProp.Name
            'make sure copied item is not visible at all
            TheProp.Value = False
            Exit For
          End If
        Next

        ' The code property named by CodePropName takes the wizard's Runtime_Item_Code value.
        TempITEM.Properties(CodePropName).Value = MyBase.Properties("Runtime_Item_Code").Value

        'call for wizard specs
        OnPropertiesCopied(TempITEM)

        Dim allCopied As Boolean
        Dim bAllZakatsCopied As Boolean
        Dim bo As Long
        bAllZakatsCopied = False
        allCopied = False
        'check if we have free zakats or not
        For i As Integer = 0 To GUIDs.Length - 1
          ' Two hard-coded GUIDs control security handling: a flag becomes True if ANY of the
          ' entry's semicolon-separated flag properties is True. Example: "A;B" with A False and B
          ' True sets it. This differs from the export loop below, which needs ALL flags True.
          If GUIDs(i) = "9d300de9-c7ac-466d-bcea-9c47c6ddcd4f" Then
            Dim Zakats() = Split(Properties(i), ";")

            For ii As Integer = 0 To Zakats.GetUpperBound(0)
              If CType(Me.Properties(Zakats(ii)).Value, Boolean) Then
                bAllZakatsCopied = True
                Exit For
              End If

            Next ii

          ElseIf GUIDs(i) = "1d825345-757b-4da8-8c50-751924548817" Then
            Dim Zakats() = Split(Properties(i), ";")

            For ii As Integer = 0 To Zakats.GetUpperBound(0)
              If CType(Me.Properties(Zakats(ii)).Value, Boolean) Then
                allCopied = True
                Exit For
              End If

            Next ii

          End If

        Next i

        ' bAllZakatsCopied takes precedence. The copy gets the source's company security
        ' validation before saving, and its security flag is restored after the script runs.
        If bAllZakatsCopied Then
          Dim securityValidation As CompanySecurityValidation = CompanySecurityValidationFactory.GetValidationByOwner(BusinessItem)
          DirectCast(TempITEM, BusinessSuiteBase).SetCompanySecurityValidation(securityValidation)
        ElseIf allCopied Then

          ' Only if the source had security active: the source's flag is cleared through
          ' ManagedValue and its validation asserted. In this branch the copy keeps its security
          ' flag False.
          If securityGroupValue Then
            BusinessItem.Properties(TheProp.Name).ManagedValue = False
            Dim securityValidation As CompanySecurityValidation = CompanySecurityValidationFactory.GetValidationByOwner(BusinessItem)
            If securityValidation IsNot Nothing Then
              Try
                securityValidation.Assert()

              Finally
                If Not IsNothing(BusinessItem) Then
                  If BusinessItem.IsClosed Then
                    BusinessItem.Close()
                  End If
                End If
              End Try
            End If
          End If
        End If

        ' All writes are collected in this one script: a transaction begun here and committed when
        ' Execute runs.
        Using Script As Database.DBScript = Portal.CreateDBScript
          Script.AddBeginTransaction()
          Script.AddCommitAllTransactionsOnExecute()
          Script.Timeout = 300000

          'save item
          TempITEM.SaveAndCloseToDBScript(Script, False)

          ' The copy's GUID exists before execution; the source ID is translated to it, and
          ' GetResolvedID later maps it to the new numeric ID.
          Dim GUID As String = TempITEM.GUID

          'create export
          Dim buffer As New System.IO.MemoryStream
          ' The export buffer holds, per exported business object, its GUID string followed by its
          ' data; counter counts these blocks so the reader loop reads back exactly as many.
          Dim Stream As New System.IO.BinaryWriter(buffer)
          Dim SQLs2 As New List(Of String)

          'translate old id to new GUid
          Dim iti As New OblaTec.BW2Browser.Portal.ItemTranslatorInfo
          ' iti maps the source item ID to the copy's GUID and exports rows as new items, so
          ' imported rows refer to the copy.
          iti.AddTranslateIDToGuid(itemid, GUID)
          iti.ExportAsNewItems = True

          Dim counter As Integer

          Dim binfo As BusinessObjectInfo

          ' Passed to ReplaceSQL with each SQL text, mapping Parent.Item_ID (any case) to the
          ' source item ID.
          Dim IDSp As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
          IDSp("Parent.Item_ID") = itemid

          ' GUIDs(i) may name one business object or a group, whose members are each exported with
          ' the same SQL; GUIDs that are neither are logged and skipped.
          For i As Integer = 0 To Properties.GetUpperBound(0)
            Dim propa() = Split(Properties(i), ";")
            Dim allPropertiesTrue As Boolean = True
            For ii As Integer = 0 To propa.GetUpperBound(0)
              If Not CType(Me.Properties(propa(ii)).Value, Boolean) Then
                allPropertiesTrue = False
                Exit For
              End If
            Next ii

            If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(GUIDs(i)) = True Then
              If allPropertiesTrue = True Then

                ' SQL conditions of this GUID are kept for CopyAttachments, which uses them as
                ' WHERE clauses over documents.
                If GUIDs(i) = "d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8" Then
                  SQLs2.Add(SQLs(i))
                End If

                binfo = Portal.ConfigurationInfo.BusinessObjectInfos(GUIDs(i))
                Stream.Write(binfo.GUID)
                Portal.ExportAllItems(binfo, Stream, BusinessItem.ReplaceSQL(SQLs(i), True, IDSp, True), "", iti)
                counter = counter + 1
              End If

            ElseIf Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(GUIDs(i)) = True Then

              If allPropertiesTrue = True Then
                For Each binfo In Portal.ConfigurationInfo.BusinessObjectGroupInfos(GUIDs(i)).Members
                  Stream.Write(binfo.GUID)
                  Portal.ExportAllItems(binfo, Stream, BusinessItem.ReplaceSQL(SQLs(i), True, IDSp, True), "", iti)
                  counter = counter + 1
                Next
              End If

            Else
              Portal.Trace.Log("Invalid GUID in CopyItem ignored: " & GUIDs(i), Me)
            End If

          Next

          'remove original from exchange
          BusinessItem.CloseToDBScript(Script)

          'read export and write to DB
          buffer.Seek(0, System.IO.SeekOrigin.Begin)
          ' Blocks are read in write order: each GUID string picks the business object, then
          ' ImportTable consumes its data and adds the inserts to the script.
          Dim Stream2 As New System.IO.BinaryReader(buffer)
          Dim boInfo As BusinessObjectInfo
          For i As Integer = 0 To counter - 1
            Dim bguid As String = Stream2.ReadString
            boInfo = Portal.ConfigurationInfo.BusinessObjectInfos(bguid)
            Portal.ImportTable(Stream2, Script, False, boInfo, True, Infos.BusinessObjectInfo.ExportDataStyle.ImportWithoutOverride, iti)
          Next i
          ' ImportTable can leave entries under ImportResolveLater in the script; they are
          ' resolved only after all blocks are read.
          Dim ResolveList = CType(Script("ImportResolveLater"), ArrayList)
          If ResolveList IsNot Nothing Then ResolveStruct.Resolve(Portal, Script, ResolveList)

          'close streams
          Stream2.Close()
          Stream.Close()

          ' In case document insert shall copy also physical files
          Me.CopyAttachments(SQLs2, iti, Script)

          'execute the script
          Dim rs As Database.ResultSet = Script.Execute
          ' This resolved ID is the function's return value.
          bo = Script.GetResolvedID(rs, GUID)
          ' Reopens the saved copy to write back the source's security flag, which is True on this
          ' path.
          If bAllZakatsCopied Then
            If securityGroupValue Then

              Try
                TempITEM = OpenItem(bo, CLng(MyBase.Properties("Runtime_Item_BOID").Value), BusinessItem.OpenStyle.Normal)
                TempITEM.Properties(SecurityPropName).Value = securityGroupValue
                TempITEM.Save()
              Finally
                If IsNothing(TempITEM) = False Then
                  If TempITEM.IsClosed = False Then
                    TempITEM.Close()
                  End If
                End If
              End Try

            End If
          End If

          ' The wizard closes itself only after the script ran, inside the Using block.
          Me.Close()
        End Using

        .EndHourglass()

        Return bo
      Catch bdex As BW2DataException
        ' OnDataException gets False; execution then falls through and the function returns 0.
        .EndHourglass()
        OnDataException(bdex, False)

      Catch ex As Exception
        .EndHourglass()
        MyBase.MsgBox(ex.Message, "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Exclamation, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")

      End Try
    End With
  End Function

  ''' <summary>
  ''' For each document condition, selects matching documents with their item GUIDs and looks up the
  ''' new GUID the import gave each document ID in iti. It adds to dbs an UPDATE that sets the new
  ''' GUID on every other row still carrying the old Document_Guid, plus a file copy. An empty list
  ''' does nothing; an unmapped document ID throws, which CopyItem reports in its Catch.
  ''' </summary>
  Protected Overridable Sub CopyAttachments(sqlConditionDocuments As Generic.List(Of String), iti As OblaTec.BW2Browser.Portal.ItemTranslatorInfo, dbs As OblaTec.BW2Browser.Database.DBScript)
    ' Copy all documents with same translation id
    ' As the attachement to the contact person coping the task
    If sqlConditionDocuments.Count > 0 Then
      For Each docsql As String In sqlConditionDocuments
        ' Copy files that belong to multiple documents
        Dim innerTable As Tools.Table = Portal.GetTableNoCacheUpdate("SELECT Document_ID, Document_Name, Document_IsAttachment, Item_Guid FROM terpDocuments JOIN tbw2Items ON Item_ID = Document_ID WHERE " & docsql)
        If innerTable IsNot Nothing AndAlso innerTable.RowCount > 0 Then
          For i As Integer = 0 To innerTable.RowCount - 1
            Dim documentiD As Long = CType(innerTable.GetValue(i, "Document_ID"), Long)
            Dim originalGuid As String = CType(innerTable.GetValue(i, "Item_Guid"), String)
            Dim isAttachment As Boolean = CType(innerTable.GetValue(i, "Document_IsAttachment"), Boolean)
            Dim newCopydGuid As String

            If Not iti.ReplaceIDByNewGuid.ContainsKey(documentiD) Then
              Dim name As String = CType(innerTable.GetValue(i, "Document_Name"), String)
              Throw New Exception(String.Format("Failed to find target document for source document {0}, id {1}, guid {2}", name, documentiD, originalGuid))
            End If

            newCopydGuid = CType(iti.ReplaceIDByNewGuid(documentiD), String)
            dbs.AddSQL("UPDATE terpDocuments SET Document_Guid = '" & newCopydGuid & "' WHERE Document_Guid = '" & originalGuid & "' AND Document_ID <> " & documentiD.ToString)

            'copy physical files if they still exist on the server ( they have been deleted if the documents were deleted in the past )
            Portal.FileServer.CopyDBFile(originalGuid, newCopydGuid, isAttachment, dbs)
          Next
        End If
      Next
    End If

  End Sub

End Class
