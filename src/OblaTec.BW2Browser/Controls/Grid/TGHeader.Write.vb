Imports System.IO

Namespace Controls.Grid

  Partial Friend Class TGHeaders
    Partial Friend Class TGHeader

      ''' <summary>
      ''' Writes the header in the layout of version 33 (the version TGHeaders.WriteToStream
      ''' writes), field for field as ReadFromStream reads it, with the header's rules and
      ''' filters.
      ''' </summary>
      Friend Sub WriteToStream(ByVal Writer As BinaryWriter)
        ' Each string field is written as an empty string when it is Nothing, because
        ' BinaryWriter.Write(String) throws on Nothing; a field saved as Nothing therefore reads
        ' back as "".
        Writer.Write(If(m_FieldName, ""))
        Writer.Write(If(m_TranslatedName, ""))
        Writer.Write(If(m_CaptionKey, ""))
        Writer.Write(m_Width)
        Writer.Write(m_SortIndex)
        ' Boolean flags are stored as one byte each, 1 for True and 0 for False, instead of using
        ' the Boolean overload.
        Writer.Write(CByte(If(m_SortDesc, 1, 0)))
        Writer.Write(CByte(If(m_Indent, 1, 0)))
        ' Enum values are narrowed to Int16, and CShort throws an OverflowException for any value
        ' outside -32768 to 32767.
        Writer.Write(CShort(m_DataType))
        Writer.Write(CShort(m_Alignment))
        Writer.Write(CShort(m_PictureBehaviour))
        Writer.Write(If(m_ValueFormat, ""))
        Writer.Write(If(m_TranslateFormat, ""))
        Writer.Write(If(m_Translation, ""))

        ' Each collection is preceded by its count as an Int16, so the reader knows how many
        ' entries follow.
        Writer.Write(CShort(m_Rules.Count))
        For Each Rule As TGRules.TGRule In m_Rules
          Rule.WriteToStream(Writer)
        Next
        Writer.Write(CShort(m_Filters.Count))
        For Each Filter As Filters.FilterControl In m_Filters
          Filter.WriteToStream(Writer)
        Next

        Writer.Write(CByte(If(m_CalculateSum, 1, 0)))
        Writer.Write(CByte(If(m_CalculateCount, 1, 0)))
        Writer.Write(CByte(If(m_CalculateAverage, 1, 0)))
        Writer.Write(CByte(If(m_Link, 1, 0)))
        Writer.Write(CByte(If(m_ReadOnly, 1, 0)))
        Writer.Write(CByte(m_SortAsDatatype))
        Writer.Write(CByte(If(m_ConvertRTF, 1, 0)))
        Writer.Write(If(m_FullTranslateStatement, ""))
        Writer.Write(If(m_GUID, ""))
        Writer.Write(If(m_PictureKey, ""))
        Writer.Write(If(m_TranslationPrefix, ""))
        Writer.Write(If(m_PrefixIconColumnGUID, ""))
        Writer.Write(If(m_PostfixColumnGUID, ""))
        Writer.Write(CByte(If(m_CalculateMax, 1, 0)))
        Writer.Write(CByte(If(m_CalculateMin, 1, 0)))
        Writer.Write(CByte(If(m_CalculateEmpty, 1, 0)))
        ' The overload chosen for m_GetData depends on its declared type, which fixes how many
        ' bytes the reader must consume.
        Writer.Write(m_GetData)
      End Sub

    End Class
  End Class

End Namespace
