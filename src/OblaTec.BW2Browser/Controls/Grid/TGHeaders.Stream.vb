Imports System.IO
Imports OblaTec.BW2Browser.Infos

Namespace Controls.Grid

  Partial Friend Class TGHeaders

    ''' <summary>
    ''' Registers the header under its GUID in the grid, so stored GUID references find it.
    ''' </summary>
    Friend Sub AddToHeaderGUIDs(ByVal h As TGHeader)
      If m_TG Is Nothing OrElse m_TG.m_HeaderGUIDs Is Nothing OrElse Not h.m_HasGUID Then Return
      m_TG.m_HeaderGUIDs(CType(h, IInternalUpdatableGridColumnInfo).Guid) = h
    End Sub

    ''' <summary>
    ''' Takes the header out of this collection; its width leaves the total and, unless this is a
    ''' subset, its GUID leaves the grid's map. A header that is not in the collection is ignored.
    ''' </summary>
    Friend Sub Remove(ByVal h As TGHeader)
      If Not m_Headers.Contains(h) Then Return
      m_Headers.Remove(h)
      m_CalculatedWidth -= h.GetWidth
      If Not m_IsSubset AndAlso m_TG IsNot Nothing AndAlso m_TG.m_HeaderGUIDs IsNot Nothing Then
        Dim guid As String = CType(h, IInternalUpdatableGridColumnInfo).Guid
        If m_TG.m_HeaderGUIDs.ContainsKey(guid) AndAlso m_TG.m_HeaderGUIDs(guid) Is h Then m_TG.m_HeaderGUIDs.Remove(guid)
      End If
    End Sub

    ''' <summary>
    ''' Replaces the headers with those WriteToStream wrote: the version, the count, then one
    ''' record per header.
    ''' </summary>
    Friend Sub ReadFromStream(ByVal Reader As BinaryReader)
      Clear()
      Dim Version As Integer = Reader.ReadInt32()
      Dim Count As Integer = Reader.ReadInt32()
      For i As Integer = 0 To Count - 1
        ' The constructor reads the record and adds the width to the total.
        Dim h As New TGHeader(Me, Version, Reader)
        m_Headers.Add(h)
        If Not m_IsSubset Then AddToHeaderGUIDs(h)
      Next
    End Sub

    ''' <summary>
    ''' Writes the user's sort and width of each header, with the fields that identify the header
    ''' when it is read back.
    ''' </summary>
    Friend Sub WriteUserSettings(ByVal Writer As BinaryWriter)
      Writer.Write(m_Headers.Count)
      For i As Integer = 0 To m_Headers.Count - 1
        Dim h As TGHeader = Item(i)
        Writer.Write(h.FieldName)
        Writer.Write(If(h.Translation, ""))
        Writer.Write(If(h.m_TranslateFormat, ""))
        Writer.Write(If(h.ValueFormat(True), ""))
        h.WriteUserSetting(Writer)
      Next
    End Sub

    ''' <summary>
    ''' Applies what WriteUserSettings wrote to the headers found by their fields; settings of
    ''' headers that no longer exist are skipped.
    ''' </summary>
    Friend Sub ReadUserSettings(ByVal Reader As BinaryReader, ByVal Version As Integer)
      Dim Count As Integer = Reader.ReadInt32()
      For i As Integer = 0 To Count - 1
        Dim FieldName As String = Reader.ReadString()
        Dim Translation As String = Reader.ReadString()
        Dim TranslateFormat As String = Reader.ReadString()
        Dim ValueFormat As String = Reader.ReadString()
        Dim h As TGHeader = GetHeaderFromFields(FieldName, Translation, TranslateFormat, ValueFormat)
        If h IsNot Nothing Then
          h.ReadUserSetting(Reader, Version)
        Else
          Reader.ReadInt32() : Reader.ReadByte() : Reader.ReadInt32()
        End If
      Next
    End Sub

  End Class

End Namespace
