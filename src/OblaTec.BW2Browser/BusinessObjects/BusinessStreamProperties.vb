' Gathers the BusinessProperty objects for one field and turns their current values into a byte
' array, and back again. GetBytes builds a one-row Tools.Table with a column for each collected
' property, typed through GetTableDatatype. It writes a leading Int32 zero and then the table's
' binary form. GetTable skips that header and rebuilds the table, and SetBytes loads each matching
' column into its property as a filled, unchanged value. Properties must be added with Add before
' either direction runs, because both loops cover only the first m_Count slots.
Imports System.IO
Imports OblaTec.BW2Communication
Imports OblaTec.BW2Global.BusinessObjects

Namespace BusinessObjects
    Friend Class BusinessStreamProperties
        ''' <summary>
        ''' Number of slots the array grows by each time Add finds it full.
        ''' </summary>
        Private m_OverHead As Integer = 5

        Friend m_Field As String
        ''' <summary>
        ''' Only indexes 0 to m_Count - 1 hold properties; any later slots are spare capacity left
        ''' as Nothing.
        ''' </summary>
        Friend m_Props(5) As BusinessProperty '6 Speicher angelegt

        ''' <summary>
        ''' Count of used slots in m_Props, which is also the index the next Add writes to.
        ''' </summary>
        Friend m_Count As Integer

#Region "ValueProperty"
        Private WithEvents m_ValueProperty As BusinessProperty
        Friend Property ValueProperty() As BusinessProperty
            Get
                Return m_ValueProperty
            End Get
            Set(ByVal Value As BusinessProperty)
                m_ValueProperty = Value
            End Set
        End Property
        ''' <summary>
        ''' Handled through WithEvents, so once a property is assigned here, any Changed event it
        ''' raises throws back to the code that raised it.
        ''' </summary>
        Private Sub m_ValueProperty_Changed(sender As BusinessProperty, OldValue As Object) Handles m_ValueProperty.Changed
            Throw New Exception("can not change value property")
        End Sub
#End Region

#Region "DefinitionSourceProperty"
        Private WithEvents m_DefinitionSourceProperty As BusinessProperty
        Friend Property DefinitionSourceProperty() As BusinessProperty
            Get
                Return m_DefinitionSourceProperty
            End Get
            Set(ByVal Value As BusinessProperty)
                m_DefinitionSourceProperty = Value
            End Set
        End Property
        ''' <summary>
        ''' Cancel is set before the throw, so the new value is refused even if the caller catches
        ''' the exception.
        ''' </summary>
        Private Sub m_DefinitionSourceProperty_Validate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean) Handles m_DefinitionSourceProperty.Validate
            cancel = True
            Throw New Exception("can not change definitionsource property")
        End Sub
#End Region
        Private m_DefinitionPropertyName As String
        Friend Property DefinitionPropertyName() As String
            Get
                Return m_DefinitionPropertyName
            End Get
            Set(ByVal Value As String)
                m_DefinitionPropertyName = Value
            End Set
        End Property

        Friend Sub New(Field As String)
            MyBase.New()
            m_Field = Field
        End Sub
        Public Sub Add(p As BusinessProperty)
            ' Grows only when full: with upper bound 5 (six slots) and m_Count 6, the array is
            ' resized to upper bound 10 and the existing entries are kept.
            If m_Props.GetUpperBound(0) < m_Count Then ReDim Preserve m_Props(m_Props.GetUpperBound(0) + m_OverHead)
            m_Props(m_Count) = p
            m_Count += 1
        End Sub
        ''' <summary>
        ''' Read-only properties are ignored. When nothing changed, or m_Count is zero, the getter
        ''' ends without a Return and yields the Boolean default False.
        ''' </summary>
        Public ReadOnly Property HasChanged As Boolean
            Get
                For i As Integer = 0 To m_Count - 1
                    If m_Props(i).HasChanged AndAlso Not m_Props(i).ReadOnly Then
                        Return True
                    End If
                Next
            End Get

        End Property

        Public Function GetBytes() As Byte()
            Dim t As New Tools.Table
            ' All values go into row 0, with one column per property named after it.
            t.Rows.Add(1)
            For i As Integer = 0 To m_Count - 1
                t.Columns.Add(m_Props(i).Name, GetTableDatatype(m_Props(i).DataType))
                t.SetValue(0, m_Props(i).Name, m_Props(i).Value)
            Next
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)
            ' An Int32 zero is written ahead of the table; GetTable reads and discards it, so both
            ' sides must keep this header in step.
            bw.Write(0)
            t.m_T.WriteToBinaryWriter(bw)
            Dim b() As Byte = ms.ToArray
            bw.Close()
            ms.Close()
            Return b
        End Function
        Friend Shared Function GetTable(b() As Byte) As Tools.Table
            ' Null or empty input gives a new empty table instead of a read error.
            If b Is Nothing OrElse b.Length = 0 Then Return New Tools.Table
            Dim ms As New MemoryStream(b)
            Dim bw As New BinaryReader(ms)
            ' Read only to move past the header; its value is not checked.
            Dim i As Integer = bw.ReadInt32
            Dim t As New Tools.Table
            t.CreateFromBinaryReader(bw)
            bw.Close()
            ms.Close()
            Return t
        End Function
        Public Sub SetBytes(b() As Byte)
            Dim t As Tools.Table = GetTable(b)
            For i As Integer = 0 To m_Count - 1
                ' Properties with no matching column keep their current values.
                If t.Columns(m_Props(i).Name) Then
                    m_Props(i).m_OnFill = True
                    Dim v As Object
                    ' Each conversion falls back to a default on failure: a tBoolean column that
                    ' CBool cannot convert gives False, and a tDecimal one gives 0.0. tID is read
                    ' with CLng even though GetTableDatatype stores it as tInteger. Types not
                    ' listed pass through unconverted.
                    Select Case m_Props(i).DataType
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                            Try : v = CBool(t.GetValue(0, m_Props(i).Name)) : Catch : v = False : End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                            Try : v = CDate(t.GetValue(0, m_Props(i).Name)) : Catch : v = New Date : End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                            Try : v = CDbl(t.GetValue(0, m_Props(i).Name)) : Catch : v = 0.0 : End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                            Try : v = CStr(t.GetValue(0, m_Props(i).Name)) : Catch : v = "" : End Try
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                            Try : v = CLng(t.GetValue(0, m_Props(i).Name)) : Catch : v = 0L : End Try
                        Case Else
                            v = t.GetValue(0, m_Props(i).Name)
                    End Select

                    ' After OverrideReadOnly writes the value, the original and old values are
                    ' copied from m_Value and m_Changed is cleared, so the loaded value becomes
                    ' the baseline and does not count for HasChanged.
                    m_Props(i).OverrideReadOnly(v)
                    m_Props(i).m_OriginalValue = m_Props(i).m_Value
                    m_Props(i).m_OldValue = m_Props(i).m_Value
                    m_Props(i).m_Changed = False
                    m_Props(i).m_OnFill = False
                    m_Props(i).m_Filled = True
                End If
            Next
        End Sub
        ''' <summary>
        ''' Maps property types to column types: tDecimal is stored as tDouble, tInteger as tLong,
        ''' and tID and tColor as tInteger. tNone becomes tString, and tBytes and tBinary both
        ''' become tByteArray. A value not listed leaves dt at the enum's default.
        ''' </summary>
        Private Function GetTableDatatype(pd As BusinessProperty.BusinessPropertyDataTypeEnum) As Global.OblaTec.BW2Global.DataTypeEnum
            Dim dt As BW2Global.DataTypeEnum
            Select Case pd
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tNone : dt = BW2Global.DataTypeEnum.tString
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean : dt = BW2Global.DataTypeEnum.tBoolean
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBytes : dt = BW2Global.DataTypeEnum.tByteArray
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary : dt = BW2Global.DataTypeEnum.tByteArray
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor : dt = BW2Global.DataTypeEnum.tInteger
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate : dt = BW2Global.DataTypeEnum.tDate
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal : dt = BW2Global.DataTypeEnum.tDouble
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID : dt = BW2Global.DataTypeEnum.tUniqueID
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tID : dt = BW2Global.DataTypeEnum.tInteger
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger : dt = BW2Global.DataTypeEnum.tLong
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tString : dt = BW2Global.DataTypeEnum.tString
            End Select
            Return dt
        End Function
    End Class
End Namespace
