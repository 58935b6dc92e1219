Imports OblaTec.BW2Browser.Controls.Grid

Namespace Controls

	Partial Public Class TreeGridColumns

		''' <summary>
		''' Adds a column for the field: translated through Translation in TranslateFormat, with
		''' CaptionKey as its caption when given. A hidden column only fetches its data; a column
		''' handled by code is taken out again by RemoveCodeGeneratedColumns.
		''' </summary>
		Public Function Add(ByVal Name As String, Optional ByVal Translation As String = "", Optional ByVal TranslateFormat As String = "", Optional ByVal CaptionKey As String = "", Optional ByVal Hidden As Boolean = False, Optional ByVal HandledByCode As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False) As TreeGridColumn
			Dim h As TGHeaders.TGHeader = CreateHeader(Name, CaptionKey, Hidden, HandledByCode, [ReadOnly])
			h.Translation = Translation
			h.m_TranslateFormat = TranslateFormat
			Return AddHeader(h, Hidden)
		End Function

		''' <summary>
		''' Adds a column whose values are translated by the translation key TranslationPrefix plus
		''' the value.
		''' </summary>
		Public Function AddWithPrefixTranslation(ByVal Name As String, ByVal TranslationPrefix As String, Optional ByVal CaptionKey As String = "", Optional ByVal Hidden As Boolean = False, Optional ByVal HandledByCode As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False) As TreeGridColumn
			Dim h As TGHeaders.TGHeader = CreateHeader(Name, CaptionKey, Hidden, HandledByCode, [ReadOnly])
			h.m_TranslationPrefix = TranslationPrefix
			Return AddHeader(h, Hidden)
		End Function

		''' <summary>
		''' Adds a column that shows the picture PictureKey: with TrueFalse only where the value is
		''' true, otherwise the picture the translation gives.
		''' </summary>
		Public Function AddAsPicture(ByVal Name As String, ByVal Translation As String, ByVal PictureKey As String, Optional ByVal CaptionKey As String = "", Optional ByVal TrueFalse As Boolean = False, Optional ByVal TranslateFormat As String = "", Optional ByVal Hidden As Boolean = False, Optional ByVal HandledByCode As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False) As TreeGridColumn
			Dim h As TGHeaders.TGHeader = CreateHeader(Name, CaptionKey, Hidden, HandledByCode, [ReadOnly])
			h.Translation = Translation
			h.m_TranslateFormat = TranslateFormat
			h.m_PictureKey = PictureKey
			h.m_PictureBehaviour = If(TrueFalse, TreeGrid.PictureBehaviour.TrueFalse, TreeGrid.PictureBehaviour.Translate)
			Return AddHeader(h, Hidden)
		End Function

		Private Function CreateHeader(ByVal Name As String, ByVal CaptionKey As String, ByVal Hidden As Boolean, ByVal HandledByCode As Boolean, ByVal [ReadOnly] As Boolean) As TGHeaders.TGHeader
			Dim h As New TGHeaders.TGHeader(If(Hidden, m_TG.m_HiddenHeaders, m_TG.m_ColumnHeaders))
			h.FieldName = Name
			If CaptionKey <> "" Then h.CaptionKey = CaptionKey
			h.IsHandledByCode = HandledByCode
			h.ReadOnly = [ReadOnly]
			If Hidden Then h.IsGetData = True
			Return h
		End Function

		Private Function AddHeader(ByVal h As TGHeaders.TGHeader, ByVal Hidden As Boolean) As TreeGridColumn
			If Hidden Then
				m_TG.m_HiddenHeaders.Add(h)
			Else
				m_TG.m_ColumnHeaders.Add(h)
			End If
			h.SetCaption()
			Return New TreeGridColumn(h)
		End Function

	End Class

End Namespace
