Namespace Controls.Grid

	Partial Friend Class TGRules

		Partial Friend Class TGRule

			''' <summary>
			''' Writes the rule in the layout of the current version, field for field as
			''' ReadFromStream reads it.
			''' </summary>
			Public Sub WriteToStream(Writer As IO.BinaryWriter)
				Writer.Write(Index)
				Writer.Write(CShort([Operator]))
				Writer.Write(If(Value1, ""))
				Writer.Write(If(Value2, ""))
				WriteColor(Writer, m_Style.Cell.Font.Fill.Color1)
				Writer.Write(TriState(m_Style.Cell.Font.IsBoldDefined, m_Style.Cell.Font.Bold))
				Writer.Write(TriState(m_Style.Cell.Font.IsItalicDefined, m_Style.Cell.Font.Italic))
				Writer.Write(TriState(m_Style.Cell.Font.IsUnderlineDefined, m_Style.Cell.Font.Underline))
				Writer.Write(TriState(m_Style.Cell.Font.IsStrikeoutDefined, m_Style.Cell.Font.Strikeout))
				' The raw colours are written, so theme-marked colours stay theme-marked.
				WriteColor(Writer, m_OrigBGColor)
				WriteColor(Writer, m_OrigFrameColor)
				Writer.Write(If(m_ApplyColumnGUID, ""))
			End Sub

			Private Shared Sub WriteColor(Writer As IO.BinaryWriter, Value As Color)
				Writer.Write(Value.A)
				Writer.Write(Value.R)
				Writer.Write(Value.G)
				Writer.Write(Value.B)
			End Sub

			Private Shared Function TriState(IsDefined As Boolean, Value As Boolean) As Byte
				If Not IsDefined Then Return RuleTriState.NotDefined
				Return If(Value, RuleTriState.Active, RuleTriState.InActive)
			End Function

		End Class

	End Class

End Namespace
