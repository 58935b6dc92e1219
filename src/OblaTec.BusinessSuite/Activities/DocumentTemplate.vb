' Document template with the same uniqueness rule as activity templates, checked against the
' document template table. When the document type changes, it copies the default name, language
' and privacy from that type's template document, so the copied language takes part in the check
' on save. Its replacement text comes from a registry entry, and it generates document business
' objects.
Imports OblaTec.BW2Browser.Tools

Namespace Activities
	Public Class DocumentTemplate
		Inherits TemplateBase 
		
		''' <summary>
		''' These are both property keys and SQL column names, used in the duplicate query and by
		''' RefreshByDocument.
		''' </summary>
		Protected Const TemplateSelectorPropertyName As String = "DocumentTemplate_ActivityTemplateSelector_ID"
		Protected Const LanguagePropertyName As String = "DocumentTemplate_Language_Dimension_ID"
		
		Public Sub New()
			MyBase.New()
		End Sub
		
		''' <summary>
		''' Unlike ActivityTemplate, no check of privacy against assignment follows here.
		''' </summary>
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)
			
			If Not Cancel AndAlso TemplateSelectorId <> 0 Then
				' The query has the same shape as in ActivityTemplate: it returns a row for each
				' other document template with the same selector and language, and {0} and {2} are
				' column names.
				Dim templateTable As Table = Me.Portal.GetTable(String.Format(
					"SELECT ActivityTemplateSelector_Name" & _
					(vbCrLf & "FROM terpDocumentsTemplates") & _
					(vbCrLf & "JOIN terpActivityTemplatesSelectors ON ActivityTemplateSelector_ID = {0}") & _
					(vbCrLf & "WHERE ActivityTemplateSelector_ID = {1}") & _
					(vbCrLf & "AND {2} = {3}") & _
					(vbCrLf & "AND DocumentTemplate_ID <> {4}"),
					TemplateSelectorPropertyName,
					TemplateSelectorId,
					LanguagePropertyName,
					LanguageId,
					ID))
	
				If templateTable.RowCount > 0 Then
					Dim ex As New Nortavex.LocalizableException("MultipleActivityTemplatesForLanguage", "Multiple templates with the same language [{LanguageId}] are assigned to the template selector [{selectorName}].")
					ex.LocalizableMessage.SetString("selectorName", templateTable.GetValueAsString(0, "ActivityTemplateSelector_Name"))
					ex.LocalizableMessage.SetId("LanguageId", LanguageId)
					Throw ex
				End If
			End If
		End Sub
		
		Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			
			' Only a change of document type triggers a refresh.
			Select Case sender.Name
				Case "DocumentTemplate_DocumentType_ID"
					RefreshByDocument(sender.ValueAsInt64)
			End Select
		End Sub
	
		Protected Sub RefreshByDocument(documentTypeID As Long)
			' Clearing the type (0) leaves the copied values as they are.
			If documentTypeID = 0 Then Return
			
			' The inner join means a type without a template document returns no row, and then
			' nothing is changed.
			Dim objtbl As Table = GetTable(String.Format(
				"SELECT DocumentType_DefaultName, DocumentType_Type" & _
					(vbCrLf & ", Document_Private_Dimension_ID, Document_Language_Dimension_ID") & _
					(vbCrLf & "FROM terpDocumentTypes") & _
					(vbCrLf & "JOIN terpDocuments ON DocumentType_Template_Document_ID = Document_ID") & _
					(vbCrLf & "WHERE DocumentType_ID = {0}"),
					documentTypeID))
			
			' Values are copied only when exactly one row matches.
			If objtbl.RowCount = 1 Then
				' The name is the default name followed directly by the type value, with no
				' separator.
				Properties("DocumentTemplate_DocumentName").ManagedValue = objtbl.GetValueAsString(0, "DocumentType_DefaultName") & objtbl.GetValueAsString(0, "DocumentType_Type")
				' The language is written through the constant, so the duplicate check on save
				' sees the copied value.
				Properties(LanguagePropertyName).ManagedValue = objtbl.GetValueAsInt64(0, "Document_Language_Dimension_ID")
				Properties("DocumentTemplate_Private_Dimension_ID").ManagedValue = objtbl.GetValueAsInt64(0, "Document_Private_Dimension_ID")
			End If
		End Sub

		Protected Overrides Sub SetReplacementStatements()
			Me.Properties("DocumentTemplate_Replacements").Value = Portal.RegistryEntry("fc705257-cfc0-43e4-a806-abedd3079823")
		End Sub
		
		Protected Overrides Function GetSecurityFieldName() As String
			Return "DocumentTemplate_Private_Dimension_ID"
		End Function
		
		Protected Overrides ReadOnly Property TemplateSelectorId As Long
			Get
				Return Properties(TemplateSelectorPropertyName).ValueAsInt64
			End Get
		End Property
		
		Protected ReadOnly Property LanguageId As Long
			Get
				Return Properties(LanguagePropertyName).ValueAsInt64
			End Get
		End Property
		
		Protected Overrides ReadOnly Property GeneratedBusinessObjectGuid() As String
			Get
				Return Nortavex.Business.Constants.DocumentManagement.Objects.Document.Guid
			End Get
		End Property
	End Class
End Namespace
