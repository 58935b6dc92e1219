' Edits how the columns of a source database table map onto the properties of a business object,
' and stores that mapping as XML in the DataPumpMapObject_MapXML property. OnSyncUIState loads the
' source columns from INFORMATION_SCHEMA and builds an in-memory table of destination properties,
' then lays any mappings parsed from the stored XML over those rows. Button clicks in
' OnControlEvent write a mapping type, source field and expression into the current destination
' row, and the grid's delete menu clears mappings. UpdateXML turns the mapped rows and key
' settings back into XML before a save and after each change to a property whose name does not end
' in "xml". Both handlers depend on OnSyncUIState having filled m_SourceFields and
' m_DestinationFields first.
Imports OblaTec.BW2Browser.Forms

Namespace PublicObjects

    Public Class DataPumpObject
        Inherits BusinessObjects.BusinessItem

        Protected m_MapTable As Tools.Table
        ''' <summary>
        ''' Holds one row per column of the source table, in ordinal order. Rows selected in the
        ''' TGSourceFields grid supply the field lists for SQL mappings and key mappings.
        ''' </summary>
        Protected m_SourceFields As Tools.Table
        ''' <summary>
        ''' Holds one row per non-managed property of the chosen business object. The MAPPING_TYPE,
        ''' MAPPING_FIELD and MAPPING_EXPRESSION columns hold the mapping being edited, and
        ''' UpdateXML reads the mapping from here.
        ''' </summary>
        Protected m_DestinationFields As Tools.Table

        ''' <summary>
        ''' Click events are told apart by the sender's name. The delete menu item of the
        ''' destination grid clears mappings instead of deleting rows.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            If e.Name = "Click" Then
                Dim AType As String = ""
                Dim AField As String = CStr(m_SourceFields.GetValue("COLUMN_NAME"))
                ' Appending "" turns a missing expression into an empty string, so the string
                ' comparisons below still work.
                Dim AExpression As String = CStr(Properties("Runtime_Expression").Value) & ""
                With sender
                    Select Case sender.Name
                        Case "MapDirect"
                            AType = "Direct"
                            AExpression = ""
                        ' Replaces the single current column with a comma list of every selected
                        ' source column, so selecting NAME and CITY gives "NAME,CITY".
                        Case "MapWithSQL"
                            Dim AFields As String = ""
                            With m_SourceFields
                                For i As Integer = 0 To .RowCount - 1
                                    If .Rows.Selected(i) Then
                                        If AFields <> "" Then AFields &= ","
                                        AFields &= CStr(.GetValue(i, "COLUMN_NAME"))
                                    End If
                                Next
                            End With
                            AField = AFields
                            AType = "SQL"
                        Case "MapRelation"
                            AType = "Relation"
                        Case "FillWithConstant"
                            AType = "Const"
                            AField = ""
                        Case "MapWithFunction"
                            AType = "Function"
                        Case "UnMap"
                            AType = ""
                            AExpression = ""
                            AField = ""
                        ' Leaves AType empty, so the current destination row is left unchanged.
                        ' Instead, the selected source and destination columns are stored as comma
                        ' lists in the key properties, together with the current expression.
                        Case "SetKeyMapping"
                            AType = ""
                            'Save Mapping Object!
                            Dim KeyColumns As String = ""
                            With m_SourceFields
                                For i As Integer = 0 To .RowCount - 1
                                    If .Rows.Selected(i) Then
                                        If KeyColumns <> "" Then KeyColumns &= ","
                                        KeyColumns &= CStr(.GetValue(i, "COLUMN_NAME"))
                                    End If
                                Next
                            End With
                            Properties("DataPumpMapObject_SourceKeyFields").Value = KeyColumns
                            KeyColumns = ""
                            With m_DestinationFields
                                For i As Integer = 0 To .RowCount - 1
                                    If .Rows.Selected(i) Then
                                        If KeyColumns <> "" Then KeyColumns &= ","
                                        KeyColumns &= CStr(.GetValue(i, "COLUMN_NAME"))
                                    End If
                                Next
                            End With
                            Properties("DataPumpMapObject_DestinationKeyFields").Value = KeyColumns
                            Properties("DataPumpMapObject_KeyMapExpression").Value = AExpression
                    End Select
                    ' Only a chosen type or UnMap writes to the row at CurrentRowIndex.
                    ' SetKeyMapping and unknown button names change no row. The grid is then
                    ' refreshed so the new values show.
                    If AType <> "" OrElse sender.Name = "UnMap" Then
                        m_DestinationFields.SetValue(m_DestinationFields.CurrentRowIndex, "MAPPING_TYPE", AType)
                        m_DestinationFields.SetValue(m_DestinationFields.CurrentRowIndex, "MAPPING_FIELD", AField)
                        m_DestinationFields.SetValue(m_DestinationFields.CurrentRowIndex, "MAPPING_EXPRESSION", AExpression)
                        CType(Host.Control("TGDestinationFields"), Controls.TreeGrid).RefreshData()
                    End If
                End With
            ElseIf sender.Name = "TGDestinationFields" AndAlso e.Name = "MenuItem.DeleteItem" Then
                With m_DestinationFields
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows.Selected(i) Then
                            m_DestinationFields.SetValue(i, "MAPPING_TYPE", "")
                            m_DestinationFields.SetValue(i, "MAPPING_FIELD", "")
                            m_DestinationFields.SetValue(i, "MAPPING_EXPRESSION", "")
                        End If
                    Next
                End With
                CType(sender, Controls.TreeGrid).RefreshData()
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' A Nothing reason rebuilds both lists, and a named reason rebuilds only the list tied to
        ''' that property. The XML overlay at the end runs on every call.
        ''' </summary>
        Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessObjects.BusinessProperty)
            If reason Is Nothing OrElse reason.Name = "DataPumpMapObject_SourceTableName" Then
                ' IS_NULLABLE arrives as the text 'yes' or 'no' and is turned into a bit column
                ' named NULLABLE. The table name is put into the WHERE clause through GetValueSQL.
                m_SourceFields = GetTable("SELECT COLUMN_NAME, CHARACTER_MAXIMUM_LENGTH, " _
                                          & "CONVERT(bit,CASE IS_NULLABLE WHEN 'yes' THEN 1 ELSE 0 END) AS NULLABLE, " _
                                          & "DATA_TYPE, " & "COLUMN_DEFAULT " _
                                          & "FROM INFORMATION_SCHEMA.COLUMNS " _
                                          & "WHERE TABLE_NAME=" & Properties("DataPumpMapObject_SourceTableName").GetValueSQL(True, DateFormat.GeneralDate) & " ORDER BY ORDINAL_POSITION ASC")
                CType(Host.Control("TGSourceFields"), Controls.TreeGrid).InnerTable = m_SourceFields
            End If

            If reason Is Nothing OrElse reason.Name = "DataPumpMapObject_BusinessObjectGuid" Then
                ' Builds a fresh table, so earlier mapping values are dropped until the XML
                ' overlay below puts them back. OnControlEvent, UpdateXML and the overlays read
                ' these column names.
                m_DestinationFields = New Tools.Table
                m_DestinationFields.Columns.Add("COLUMN_NAME", BW2Global.DataTypeEnum.tString)
                m_DestinationFields.Columns.Add("CHARACTER_MAXIMUM_LENGTH", BW2Global.DataTypeEnum.tString)
                m_DestinationFields.Columns.Add("IS_NULLABLE", BW2Global.DataTypeEnum.tBoolean)
                m_DestinationFields.Columns.Add("REQUIRES_VALUE", BW2Global.DataTypeEnum.tBoolean)
                m_DestinationFields.Columns.Add("DATA_TYPE", BW2Global.DataTypeEnum.tString)
                m_DestinationFields.Columns.Add("COLUMN_DEFAULT", BW2Global.DataTypeEnum.tString)
                m_DestinationFields.Columns.Add("MAPPING_TYPE", BW2Global.DataTypeEnum.tString)
                m_DestinationFields.Columns.Add("MAPPING_FIELD", BW2Global.DataTypeEnum.tString)
                m_DestinationFields.Columns.Add("MAPPING_EXPRESSION", BW2Global.DataTypeEnum.tString)

                ' Any exception is swallowed. The table keeps whatever rows it had at that point,
                ' and it is empty if the business object lookup itself failed. The grid is still
                ' bound below.
                Try
                    Dim BO As Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CType(Properties("DataPumpMapObject_BusinessObjectGuid").Value, String))
                    ' Adds one row per property up front and fills only non-managed properties
                    ' into consecutive rows p, and the loop below then deletes the unused rows.
                    ' For example, 10 properties with 3 managed give 10 rows, 7 of them filled,
                    ' and rows 7 to 9 are deleted.
                    m_DestinationFields.Rows.Add(BO.PropertyInfos.Count)
                    Dim p As Integer = 0
                    For i As Integer = 0 To BO.PropertyInfos.Count - 1
                        Dim PI As Infos.PropertyInfo = BO.PropertyInfos(i)
                        If Not PI.IsManaged Then
                            m_DestinationFields.SetValue(p, "COLUMN_NAME", PI.m_Name)
                            m_DestinationFields.SetValue(p, "CHARACTER_MAXIMUM_LENGTH", PI.m_MaxLength)
                            m_DestinationFields.SetValue(p, "IS_NULLABLE", PI.m_AllowNull)
                            m_DestinationFields.SetValue(p, "DATA_TYPE", PI.m_DataType.ToString)
                            m_DestinationFields.SetValue(p, "COLUMN_DEFAULT", PI.m_Default)
                            m_DestinationFields.SetValue(p, "REQUIRES_VALUE", PI.m_RequiresValue)
                            p += 1
                        End If
                    Next

                    While p < m_DestinationFields.RowCount
                        m_DestinationFields.DeleteRow(p)
                    End While
                Catch
                End Try

                CType(Host.Control("TGDestinationFields"), Controls.TreeGrid).InnerTable = m_DestinationFields
            End If

            Dim AXML As String = CStr(Properties("DataPumpMapObject_MapXML").Value)

            If AXML <> "" Then
                Try
                    Dim Map As DataPump.ObjectMap = DataPump.ParseMapObject(Portal, AXML)
                    For Each FMap As DataPump.FieldMap In Map.FieldMap.Values
                        ' A mapping whose destination is not a listed property is skipped.
                        ' UpdateXML then leaves it out the next time it writes the XML.
                        Dim i As Integer = m_DestinationFields.GetRowIndex(FMap.Destination, "COLUMN_NAME")
                        If i >= 0 Then
                            m_DestinationFields.SetValue(i, "MAPPING_TYPE", FMap.Type)
                            m_DestinationFields.SetValue(i, "MAPPING_FIELD", FMap.SourceFields)
                            m_DestinationFields.SetValue(i, "MAPPING_EXPRESSION", FMap.Expression)
                        End If
                    Next
                    Properties("DataPumpMapObject_BusinessObjectGuid").Value = Map.GUID
                    Properties("DataPumpMapObject_SourceTableName").Value = Map.SourceTableName
                    ' Key field arrays are joined with ";" here, while SetKeyMapping stores comma
                    ' lists in the DataPumpMapObject key properties.
                    Properties("Runtime_SourceKey_Format").Value = Join(Map.SourceKeyFields, ";")
                    Properties("Runtime_DestinationKey_Format").Value = Join(Map.DestinationKeyFields, ";")
                    Properties("Runtime_UseKeyCache").Value = Map.UseKeyCache
                    CType(Host.Control("TGDestinationFields"), Controls.TreeGrid).RefreshData()

                Catch ex As Exception
                    ' Parse errors only go to the console. Rows already updated before the failure
                    ' keep their new values.
                    System.Console.WriteLine(ex.Message)
                End Try
            End If

        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Properties.Add("Runtime_Expression", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_SourceKey_Format", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_DestinationKey_Format", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            Properties.Add("Runtime_UseKeyCache", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        End Sub

        ''' <summary>
        ''' Writes a DataPumpMapObject root with FieldMapping, Source, Destination and UseKeyCache
        ''' children. Rows with an empty MAPPING_TYPE are not written, so unmapped properties leave
        ''' no Map element.
        ''' </summary>
        Private Sub UpdateXML()
            Dim sw As IO.StringWriter = New IO.StringWriter
            Dim writer As Xml.XmlTextWriter = New Xml.XmlTextWriter(sw)
            writer.Indentation = 2
            writer.Formatting = Xml.Formatting.Indented
            ' Passing True writes standalone="yes" in the XML declaration.
            writer.WriteStartDocument(True)
            writer.WriteStartElement("DataPumpMapObject")
            writer.WriteStartElement("FieldMapping")
            'get all mappings
            With m_DestinationFields
                For r As Integer = 0 To .RowCount - 1
                    Dim MType As String = CType(.GetValue(r, "MAPPING_TYPE"), String)
                    If MType <> "" Then
                        writer.WriteStartElement("Map")
                        writer.WriteAttributeString("Destination", CType(.GetValue(r, "COLUMN_NAME"), String))
                        writer.WriteAttributeString("Type", MType)
                        writer.WriteAttributeString("Fields", CType(.GetValue(r, "MAPPING_FIELD"), String))
                        writer.WriteAttributeString("Expression", CType(.GetValue(r, "MAPPING_EXPRESSION"), String))
                        writer.WriteEndElement()
                    End If
                Next
            End With
            writer.WriteEndElement() 'FieldMapping
            'SOURCE
            writer.WriteStartElement("Source")
            writer.WriteElementString("KeyFormat", CType(Properties("Runtime_SourceKey_Format").Value, String))
            writer.WriteElementString("TableName", CType(Properties("DataPumpMapObject_SourceTableName").Value, String))
            writer.WriteEndElement()
            'DESTINATION
            writer.WriteStartElement("Destination")
            writer.WriteElementString("KeyFormat", CType(Properties("Runtime_DestinationKey_Format").Value, String))
            writer.WriteElementString("BusinessObjectGuid", CType(Properties("DataPumpMapObject_BusinessObjectGuid").Value, String))
            writer.WriteEndElement()
            'Options
            writer.WriteElementString("UseKeyCache", CStr(Math.Abs(CType(Properties("Runtime_UseKeyCache").Value, Integer))))
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
            sw.Close()

            ' ToString still returns the built text after the writer is closed. The property name
            ' ends in "XML", so OnPropertyChanged parses it and does not call UpdateXML again.
            Properties("DataPumpMapObject_MapXML").Value = sw.ToString
        End Sub

        ''' <summary>
        ''' Rebuilds the XML from the grid rows before every save, and cancel is never set.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
            UpdateXML()
        End Sub

        ''' <summary>
        ''' A change to any property whose name does not end in "xml" (case ignored) rebuilds the
        ''' XML. A change to the MapXML property is parsed back into the rows.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(sender As BusinessObjects.BusinessProperty, OldValue As Object)
            If Not sender.Name.EndsWith("xml", StringComparison.InvariantCultureIgnoreCase) Then
                UpdateXML()
            Else
                If sender.Name = "DataPumpMapObject_MapXML" Then
                    Dim AXML As String = CStr(sender.Value)

                    If AXML <> "" Then
                        Try
                            Dim Map As DataPump.ObjectMap = DataPump.ParseMapObject(Portal, AXML)
                            For Each FMap As DataPump.FieldMap In Map.FieldMap.Values
                                Dim i As Integer = m_DestinationFields.GetRowIndex(FMap.Destination, "COLUMN_NAME")
                                ' Only rows named in the XML are overwritten. Other rows keep
                                ' their current mapping values, unlike OnSyncUIState, which starts
                                ' from a fresh table.
                                If i >= 0 Then
                                    m_DestinationFields.SetValue(i, "MAPPING_TYPE", FMap.Type)
                                    m_DestinationFields.SetValue(i, "MAPPING_FIELD", FMap.SourceFields)
                                    m_DestinationFields.SetValue(i, "MAPPING_EXPRESSION", FMap.Expression)
                                End If
                            Next
                            ' The object GUID and source table are taken only when the XML carries
                            ' a non-empty GUID. In every case, the key formats come from the Orig
                            ' key fields unchanged rather than joined.
                            If Map.GUID <> "" Then
                                Properties("DataPumpMapObject_BusinessObjectGuid").Value = Map.GUID
                                Properties("DataPumpMapObject_SourceTableName").Value = Map.SourceTableName
                            End If
                            Properties("Runtime_SourceKey_Format").Value = Map.OrigSourceKeyFields
                            Properties("Runtime_DestinationKey_Format").Value = Map.OrigDestinationKeyFields
                            Properties("Runtime_UseKeyCache").Value = Map.UseKeyCache
                            CType(Host.Control("TGDestinationFields"), Controls.TreeGrid).RefreshData()
                        Catch ex As Exception
                            System.Console.WriteLine(ex.Message)
                        End Try
                    End If
                End If
            End If
        End Sub
    End Class

End Namespace
