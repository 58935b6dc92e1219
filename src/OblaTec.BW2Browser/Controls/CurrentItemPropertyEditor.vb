' Edits a table of property definitions that is stored as a byte array in a bytes-typed property
' of the host business item. When the bound definition property changes, its bytes are read into
' m_Table and shown in a tree grid with a small toolbar. Rows are added through the New button and
' edited by double click, both through a dialog item. Delete removes the current row. After each
' accepted change, WriteDefinitionTable serializes the table plus the rename/delete map m_Changed
' back into the property. m_FillProperty stops that write-back from reloading the table through
' the Changed handler.
Imports OblaTec.BW2Browser.Connectivity.Controls.ConnectivityControls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports System.Text
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports System.IO

Namespace Controls
Public Class CurrentItemPropertyEditor
    Inherits OblaTec.BW2Browser.Forms.Control

    Private WithEvents m_TG As TreeGrid
    Private WithEvents m_Table As BW2Browser.Tools.Table
    Dim m_TB As ToolBar
    ''' <summary>
    ''' Maps a lowercased original property name to its current lowercased name. An empty value
    ''' marks a deletion, and a key mapped to itself marks a datatype change. The map is cleared on
    ''' every reload and is appended after the table when written.
    ''' </summary>
    Dim m_Changed As New Hashtable
    Private WithEvents m_DefinitionProperty As BusinessProperty
    Private WithEvents m_ValueProperty As BusinessProperty

    ''' <summary>
    ''' True only while WriteDefinitionTable assigns the definition property, so the Changed handler
    ''' skips rebuilding the table from the bytes just written.
    ''' </summary>
    Private m_FillProperty As Boolean

    ''' <summary>
    ''' Resolved from the container factory with no argument and initialized with the host item in
    ''' the constructor before any message is shown.
    ''' </summary>
    Private interactive As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)(Nothing)
    Public Sub New(ByVal Container As ControlContainer)
        MyBase.New(Container)
        Me.interactive.Init(Container.Host.BusinessItem)

        Me.EditItemGUID = "0b875781-5d9a-406b-8113-d9a40cce3c1a"

        Me.m_TB = CType(Me.Application.Controls.CreateInstance("ToolBar", Me), ToolBar)
        Me.m_TB.BorderStyle = ToolBarBorderStyle.Frame
        Me.m_TB.Size = New Size(Me.Size.Width, Me.Application.CurrentStyle.Metrics.BarHeight)
        Call MenuItem.Add("New", "PropertyEditorAddProperty", "new", "TTTPropertyEditorAddProperty")
        Call MenuItem.Add("Delete", "PropertyEditorRemoveProperty", "delete", "TTTPropertyEditorRemoveProperty")
        ' Delete stays disabled until m_Table_CurrentRowIndexChanged sees a valid current row.
        MenuItem.Item("Delete").Enabled = False
        Call Me.m_TB.Add(MenuItem.Item("New"), False, 0)
        Call Me.m_TB.Add(MenuItem.Item("Delete"), False, 0)

        Me.m_TG = CType(Me.Application.Controls.CreateInstance("TreeGrid", Me), TreeGrid)
        Me.m_TG.ToolbarVisible = False
        Me.m_TG.MultiSelect = False

        Me.m_Table = New BW2Browser.Tools.Table
        ' The schema columns are added before the table is handed to the grid, so the grid sees
        ' every field from the start.
        Call AddStreamTableFields()
        Me.m_TG.InnerTable = Me.m_Table
        Me.AddGridColumns()
    End Sub
    ''' <summary>
    ''' The toolbar keeps its height at the top and the grid fills the rest; for a control 400 high
    ''' with a 24-high bar, the grid sits at y=24 with height 376.
    ''' </summary>
    Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
        Me.m_TG.Position = New Point(0, Me.m_TB.Size.Height)
        Me.m_TG.Size = New Size(Me.Size.Width, Me.Size.Height - Me.m_TB.Size.Height)

        Me.m_TB.Position = New Point(0, 0)
        Me.m_TB.Size = New Size(Me.Size.Width, Me.m_TB.Size.Height)
    End Sub
    Protected Overrides Sub OnMove(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
        Call Me.OnResize(Position, Size)
    End Sub
    ''' <summary>
    ''' Only a PropertyName column is shown, and only while no value property is bound; once one is
    ''' bound, clearing leaves the grid with no columns.
    ''' </summary>
    Private Sub AddGridColumns()
        Me.m_TG.ClearColumns()
        If Me.m_ValueProperty Is Nothing Then
            Call Me.m_TG.AddColumn("PropertyName", 300, True, False)
        End If
    End Sub

    ''' <summary>
    ''' AddField skips existing columns, so running this after a stored table is loaded only adds
    ''' the fields that table lacks and keeps its data.
    ''' </summary>
    Private Sub AddStreamTableFields()
        Call Me.AddField("SortHint", DataTypeEnum.tString)
        Call Me.AddField("PropertyName", DataTypeEnum.tString)
        Call Me.AddField("Field", DataTypeEnum.tString)
        Call Me.AddField("ReadOnly", DataTypeEnum.tBoolean)
        Call Me.AddField("Active", DataTypeEnum.tBoolean)
        Call Me.AddField("Datatype", DataTypeEnum.tByte)
        Call Me.AddField("Default", DataTypeEnum.tString)
        Call Me.AddField("Min", DataTypeEnum.tString)
        Call Me.AddField("Max", DataTypeEnum.tString)
        Call Me.AddField("BrowseGUID", DataTypeEnum.tString)
        Call Me.AddField("ValidationRuleSQL", DataTypeEnum.tString)
        Call Me.AddField("Tag1", DataTypeEnum.tString)
        Call Me.AddField("Tag2", DataTypeEnum.tString)
        Call Me.AddField("Tag3", DataTypeEnum.tString)
        Call Me.AddField("Description", DataTypeEnum.tString)
        Call Me.AddField("UpdateParent", DataTypeEnum.tString)
        Call Me.AddField("Read", DataTypeEnum.tString)
        Call Me.AddField("Write", DataTypeEnum.tString)
        Call Me.AddField("ListItems", DataTypeEnum.tString)
    End Sub
    Private Sub AddField(ByVal Name As String, ByVal Datatype As DataTypeEnum)
        If Not Me.m_Table.Columns.Exists(Name) Then
            Call Me.m_Table.Columns.Add(Name, Datatype)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the table from the definition bytes. Null or empty bytes give an empty table with
    ''' the schema, and a table that fails to parse is replaced by an empty one. m_Changed is not
    ''' read from the bytes and starts empty after every reload.
    ''' </summary>
    Private Sub m_DefinitionProperty_AfterChange(ByVal sender As BusinessProperty, ByVal OldValue As Object) Handles m_DefinitionProperty.Changed
        If Not Me.m_FillProperty Then
            Dim buf() As Byte = CType(sender.Value, Byte())
            Me.m_Table = New BW2Browser.Tools.Table
            If Not buf Is Nothing AndAlso buf.Length <> 0 Then
                Dim ms As New System.IO.MemoryStream(buf)
                Dim reader As New System.IO.BinaryReader(ms)
                Try
                    Me.m_Table.CreateFromBinaryReader(reader)
                Catch
                    Me.m_Table = New BW2Browser.Tools.Table
                End Try
                Call reader.Close()
                Call ms.Close()
            End If
            ' The schema is reapplied to whichever table resulted, loaded or empty.
            Call Me.AddStreamTableFields()
            Me.m_TG.InnerTable = Me.m_Table
            Call Me.AddGridColumns()
            Call Me.m_TG.Refresh()
            Me.m_Changed = New Hashtable
        End If
    End Sub
    Private Sub m_ValueProperty_AfterChange(ByVal sender As BusinessProperty, ByVal OldValue As Object) Handles m_ValueProperty.Changed
        If Not Me.m_FillProperty Then

        End If
    End Sub

    ''' <summary>
    ''' Opens the edit dialog for a new row (IsNew) or for the current row, and applies the result
    ''' only when the dialog returns ReturnValue 1. Name and datatype changes of existing rows are
    ''' recorded in m_Changed before the row is overwritten. Every accepted change is written back
    ''' at once.
    ''' </summary>
    Private Sub EditProperty(ByVal IsNew As Boolean)

        ' For an edit, a current row must exist; a new row needs none.
        If (Me.m_Table.CurrentRowIndex >= 0 AndAlso Me.m_Table.CurrentRowIndex <= Me.m_Table.RowCount - 1) OrElse IsNew Then
            'getting the items
            Dim editItem As BusinessItem = Me.Container.BusinessItem.CreateItem("b5b3ff1f-290e-4fe4-adfa-a59467435a45", False)
            If Not IsNew Then
                editItem.Properties("PropertyName").Value = Me.m_Table.GetValue("PropertyName")
                ' The Datatype column holds a byte, converted through Integer to the data type
                ' enum for the dialog.
                editItem.Properties("Datatype").Value = CType(CInt(Me.m_Table.GetValue("Datatype")), BusinessProperty.BusinessPropertyDataTypeEnum)
                editItem.Properties("BrowseGUID").Value = Me.m_Table.GetValue("BrowseGUID")
            End If
            'showing the dialog
            Call editItem.ShowDialog()


            ' Any other ReturnValue leaves the table untouched, though the dialog item is still
            ' closed.
            If CInt(editItem.Properties("ReturnValue").Value) = 1 Then
                Dim valid As Boolean = True
                'validation
                If IsNew Then
                    If CStr(editItem.Properties("PropertyName").Value) = "" Then
                        Call Me.interactive.ShowInformation(New ShowInformationInfo() With {.Message = "PropertyNameEmpty", .IsExclamation = True})
                        valid = False
                    End If

                    Dim oBuf As String = CStr(editItem.Properties("PropertyName").Value)
                    oBuf = oBuf.ToLower(Globalization.CultureInfo.InvariantCulture)
                    Dim rowIndex As Integer
                    For rowIndex = 0 To Me.m_Table.RowCount - 1
                        If String.Equals(Me.m_Table.GetValueAsString(rowIndex, "PropertyName"), oBuf, StringComparison.InvariantCultureIgnoreCase) Then
                            Me.interactive.ShowInformation(New ShowInformationInfo() With {.Message = "PropertyNameExists", .IsExclamation = True})
                            valid = False
                        End If
                    Next
                End If

                If valid Then
                    If IsNew Then
                        'creating new Item
                        Me.m_Table.Rows.Add(1)
                        Me.m_Table.CurrentRowIndex = Me.m_Table.RowCount - 1
                    Else
                        ' The old name is read before SetValue overwrites it. A change only in
                        ' letter case, such as "Price" to "price", is not recorded as a rename but
                        ' is still written to the row.
                        Dim oldName As String = CStr(Me.m_Table.GetValue("PropertyName"))
                        If Not String.Equals(oldName, editItem.Properties("PropertyName").ValueAsString, StringComparison.InvariantCultureIgnoreCase) Then
                            Me.NameChanged(CStr(Me.m_Table.GetValue("PropertyName")), CStr(editItem.Properties("PropertyName").Value))
                        End If
                        If CByte(Me.m_Table.GetValue("Datatype")) <> CByte(editItem.Properties("Datatype").Value) Then
                            ' By now the row still holds the old name; if it was just renamed, the
                            ' rename entry already covers the property and DatatypeChanged adds
                            ' nothing.
                            Call Me.DatatypeChanged(CStr(Me.m_Table.GetValue("PropertyName")))
                        End If
                    End If
                    Me.m_Table.SetValue(Me.m_Table.CurrentRowIndex, "PropertyName", editItem.Properties("PropertyName").Value)
                    Me.m_Table.SetValue(Me.m_Table.CurrentRowIndex, "Datatype", editItem.Properties("Datatype").Value)
                    Me.m_Table.SetValue(Me.m_Table.CurrentRowIndex, "BrowseGUID", editItem.Properties("BrowseGUID").Value)

                    Call Me.m_TG.RefreshData()

                    ' Every accepted edit is persisted immediately to the definition property.
                    Call Me.WriteDefinitionTable()
                End If

            End If
            editItem.Close()
        End If
    End Sub

    ''' <summary>
    ''' Keeps each entry keyed by the property's original name. Example from an empty map: renaming
    ''' A to B adds a→b; renaming B to C then finds the value b and turns the entry into a→c instead
    ''' of adding b→c.
    ''' </summary>
    Private Sub NameChanged(ByVal FromName As String, ByVal ToName As String)
        FromName = FromName.ToLower(Globalization.CultureInfo.InvariantCulture)
        ToName = ToName.ToLower(Globalization.CultureInfo.InvariantCulture)

        Dim de As DictionaryEntry

        For Each de In Me.m_Changed
            If CStr(de.Value) = FromName Then
                Me.m_Changed(de.Key) = ToName
                ' The loop is left right after the table is modified, so the Hashtable enumerator
                ' is never advanced over a changed table.
                Exit Sub
            End If
        Next

        ' No entry points to FromName, so the name is recorded under its own key.
        If Me.m_Changed.ContainsKey(FromName) Then
            Me.m_Changed(FromName) = ToName
        Else
            Me.m_Changed.Add(FromName, ToName)
        End If
    End Sub
    ''' <summary>
    ''' Flags a datatype change as name→name, unless the name is already the target of some entry; a
    ''' renamed or already flagged property is marked by that entry.
    ''' </summary>
    Private Sub DatatypeChanged(ByVal Name As String)
        Name = Name.ToLower(Globalization.CultureInfo.InvariantCulture)

        Dim de As DictionaryEntry
        For Each de In Me.m_Changed
            If CStr(de.Value) = Name Then
                Exit Sub
            End If
        Next
        If Not Me.m_Changed.ContainsKey(Name) Then
            Me.m_Changed.Add(Name, Name)
        End If
    End Sub
    ''' <summary>
    ''' Marks a property as deleted by mapping its original name to "". Example: after a→b, deleting
    ''' B turns the entry into a→"".
    ''' </summary>
    Private Sub PropDeleted(ByVal Name As String)
        Name = Name.ToLower(Globalization.CultureInfo.InvariantCulture)

        Dim de As DictionaryEntry

        For Each de In Me.m_Changed
            If CStr(de.Value) = Name Then
                Me.m_Changed(de.Key) = ""
                Exit Sub
            End If
        Next
        If Me.m_Changed.ContainsKey(Name) Then
            Me.m_Changed(Name) = ""
        Else
            Me.m_Changed.Add(Name, "")
        End If
    End Sub
    ''' <summary>
    ''' Writes the table, then the Int32 entry count, then each key and value as strings, with a
    ''' null value written as "". Nothing is written while no definition property is bound.
    ''' </summary>
    Private Sub WriteDefinitionTable()
        Dim de As DictionaryEntry
        Dim ms As System.IO.MemoryStream
        Dim bw As System.IO.BinaryWriter

        If Not Me.m_DefinitionProperty Is Nothing Then
            ' Set before the assignment below raises Changed, so the handler does not reload the
            ' table from these bytes.
            Me.m_FillProperty = True
            ms = New System.IO.MemoryStream
            bw = New System.IO.BinaryWriter(ms)

            Call Me.m_Table.WriteToBinaryWriter(bw)
            Call bw.Write(Me.m_Changed.Count)
            For Each de In Me.m_Changed
                Call bw.Write(CStr(de.Key))
                If Not de.Value Is Nothing Then
                    Call bw.Write(CStr(de.Value))
                Else
                    Call bw.Write("")
                End If
            Next
            Me.m_DefinitionProperty.Value = ms.ToArray
            Call bw.Close()
            Call ms.Close()
            Me.m_FillProperty = False
        End If
    End Sub

    ''' <summary>
    ''' The setter binds only an existing bytes-typed property and loads it at once. An existing
    ''' property of another type clears the binding, and an empty or unknown name leaves it
    ''' unchanged.
    ''' </summary>
    Friend Property DefinitionPropertyName() As String
        Get
            If Not Me.m_DefinitionProperty Is Nothing Then
                Return Me.m_DefinitionProperty.Name
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Value <> "" Then
                If Me.Container.BusinessItem.Properties.Exists(Value) Then
                    Me.m_DefinitionProperty = Me.Container.BusinessItem.Properties.Item(Value)
                    If Me.m_DefinitionProperty.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                        Me.m_DefinitionProperty = Nothing
                    Else
                        Call Me.m_DefinitionProperty_AfterChange(Me.m_DefinitionProperty, Me.m_DefinitionProperty.Value)
                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same rules as DefinitionPropertyName. Binding a value property also drops the
    ''' PropertyName column the next time AddGridColumns runs.
    ''' </summary>
    Friend Property ValuePropertyName() As String
        Get
            If Not Me.m_ValueProperty Is Nothing Then
                Return Me.m_ValueProperty.Name
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Value <> "" Then
                If Me.Container.BusinessItem.Properties.Exists(Value) Then
                    Me.m_ValueProperty = Me.Container.BusinessItem.Properties.Item(Value)
                    If Me.m_ValueProperty.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                        Me.m_ValueProperty = Nothing
                    Else
                        Call Me.m_ValueProperty_AfterChange(Me.m_ValueProperty, Me.m_ValueProperty.Value)
                    End If
                End If
            End If
        End Set
    End Property

    Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
        Dim list As ListItems
        list = Me.GetByteProperties
        EditItem.Properties("DefinitionPropertyName").ListItems = list
        ' The second list is a clone, so the two edit properties do not share one list instance.
        EditItem.Properties("ValuePropertyName").ListItems = CType(list.Clone, ListItems)
    End Sub
    ''' <summary>
    ''' Returns the names of all bytes-typed properties of the host item, sorted, with each name as
    ''' both key and text.
    ''' </summary>
    Private Function GetByteProperties() As ListItems
        Dim list As New Tools.ListItems(False)
        Dim de As DictionaryEntry
        Dim prop As BusinessProperty

        For Each de In Me.Container.BusinessItem.Properties
            prop = CType(de.Value, BusinessProperty)
            If prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                Call list.Add(prop.Name, prop.Name)
            End If
        Next
        Call list.Sort()
        Return list
    End Function
    Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, ByVal Name As String, ByVal NewValue As Object)
        Select Case Name
            Case "DefinitionPropertyName"
                Me.DefinitionPropertyName = CStr(NewValue)
            Case "ValuePropertyName"
                Me.ValuePropertyName = CStr(NewValue)
        End Select
    End Sub
    ''' <summary>
    ''' Layout is an Int32 0 followed by the definition and value property names, with "" for an
    ''' unbound one.
    ''' </summary>
    Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
        Call Writer.Write(0)
        If Not Me.m_DefinitionProperty Is Nothing Then
            Call Writer.Write(Me.m_DefinitionProperty.Name)
        Else
            Call Writer.Write("")
        End If
        If Not Me.m_ValueProperty Is Nothing Then
            Call Writer.Write(Me.m_ValueProperty.Name)
        Else
            Call Writer.Write("")
        End If

    End Sub
    ''' <summary>
    ''' Reads and discards the three values in the order OnGetLayoutStream writes them, then binds a
    ''' fixed definition property name. Assigning "" to ValuePropertyName leaves the value binding
    ''' as it was, because the setter ignores empty names.
    ''' </summary>
    Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
        Call Reader.ReadInt32()
        Call Reader.ReadString()
        Call Reader.ReadString()
        Me.DefinitionPropertyName = "ItemPropertyStream_Definitions"
        Me.ValuePropertyName = ""
    End Sub
    ''' <summary>
    ''' Cols removes duplicates, so each column name is appended once and ends with CRLF.
    ''' </summary>
    Private Sub WriteSearchTextToColumn(ByVal Buf As StringBuilder, ByVal ColName As String, ByVal Cols As Hashtable)
        If ColName <> "" Then
            If Not Cols.ContainsKey(ColName) Then
                Cols.Add(ColName, ColName)
                Call Buf.Append(ColName)
                Call Buf.Append(ControlChars.CrLf)
            End If
        End If
    End Sub
    ''' <summary>
    ''' If both bindings point to the same property, its name is added only once.
    ''' </summary>
    Private Sub WriteSearchText()
        Dim Buf As New System.Text.StringBuilder(500)
        Dim Cols As New Hashtable

        If Not Me.m_DefinitionProperty Is Nothing Then
            Call WriteSearchTextToColumn(Buf, Me.m_DefinitionProperty.Name, Cols)
        End If
        If Not Me.m_ValueProperty Is Nothing Then
            Call WriteSearchTextToColumn(Buf, Me.m_ValueProperty.Name, Cols)
        End If
    End Sub
    ''' <summary>
    ''' Enables Delete only for a valid current row and refreshes the toolbar only when that state
    ''' flips. Any exception raised here is caught and ignored.
    ''' </summary>
    Private Sub m_Table_CurrentRowIndexChanged(ByVal NewIndex As Integer, ByVal OldIndex As Integer) Handles m_Table.CurrentRowIndexChanged
        Try
            Dim EnableChanged As Boolean = Me.MenuItem.Item("Delete").Enabled

            If Me.m_Table.CurrentRowIndex > -1 AndAlso Me.m_Table.CurrentRowIndex < Me.m_Table.RowCount Then
                Me.MenuItem.Item("Delete").Enabled = True
            Else
                Me.MenuItem.Item("Delete").Enabled = False
            End If
            If EnableChanged <> Me.MenuItem.Item("Delete").Enabled Then
                Call Me.m_TB.Refresh()
            End If
        Catch ex As Exception

        End Try

    End Sub
    Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        Select Case sender.Key
            Case "New"
                Call Me.EditProperty(True)
            Case "Delete"
                If Me.m_Table.CurrentRowIndex > -1 AndAlso Me.m_Table.CurrentRowIndex < Me.m_Table.RowCount Then
                    ' The deletion is recorded while the row still exists, because its name is
                    ' read from the current row.
                    Call Me.PropDeleted(CStr(Me.m_Table.GetValue("PropertyName")))
                    Call Me.m_Table.DeleteRow(Me.m_Table.CurrentRowIndex)
                    Call Me.m_TG.RefreshData()

                    Call Me.WriteDefinitionTable()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' EditProperty ignores the request when no valid row is current.
    ''' </summary>
    Private Sub m_TG_RowDoubleClick() Handles m_TG.RowDoubleClick
        Call Me.EditProperty(False)
    End Sub
End Class
End Namespace
