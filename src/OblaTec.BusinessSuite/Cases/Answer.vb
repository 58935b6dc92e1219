' Keeps the images embedded in an answer's remarks in sync through an HtmlImageService bound to
' the Answer_Remarks field, and keeps the parent question's answer count current. Saving passes
' through the image service before the base save. Both saving a new answer and deleting one queue
' an SQL recount of the question's answers plus an update server event for that question.
Imports OblaTec.BusinessSuite.Cases.Services
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business

Namespace Cases
	Public Class Answer
		Inherits BusinessSuiteBase
		Implements IRichContentItem

		Private Const AnswerRemarksFieldName As String = "Answer_Remarks"
		Private ReadOnly m_htmlImageService As HtmlImageService

		Public Sub New()
			m_htmlImageService = New HtmlImageService(Me, AnswerRemarksFieldName, "GetAnswerImage")
		End Sub

		Public Function GetEmbeddedImages(propertyName As String) As Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
			Return m_htmlImageService.GetEmbeddedImages()
		End Function

		Protected Overrides Sub OnSaveInternal(dbs As Database.DBScript, propertyResolver As Hashtable)
			m_htmlImageService.OnSaveInternal(dbs)
			MyBase.OnSaveInternal(dbs, propertyResolver)

			' The count update is queued only when ID is 0 at this point; an item with a non-zero
			' ID returns here.
			If Not ID = 0 Then
				Return
			End If

			Dim questionId = CLng(Properties("Answer_Question_ID").Value)
			UpdateQuestionAnswerCountToDBScript(dbs, questionId)
		End Sub

		Public Shared Sub OnDeleteItem(ItemID As Long, BOI As Infos.BusinessObjectInfo, DeleteInfo As DeleteInfo)
			' The question ID is read with a separate query against the stored answer row, and the
			' recount goes into the delete's AdditionalDBScript before the base deletion logic is
			' invoked.
			Dim questionId = CLng(DeleteInfo.Portal.GetSQLValue("SELECT Answer_Question_ID FROM terpAnswers WHERE Answer_ID = " & ItemID))
			UpdateQuestionAnswerCountToDBScript(DeleteInfo.AdditionalDBScript, questionId)
			Tools.ReflectionInfo.InvokeBaseClass()
		End Sub

		Public Sub SetEmbeddedImages(propertyName As String, images As Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
			m_htmlImageService.SetEmbeddedImages(images)
		End Sub

		Public Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
			Return False
		End Function

		Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
			Return True
		End Function

		''' <summary>
		''' PropertyNeedsData is raised for the remarks before the image service prepares the save,
		''' so subscribers can supply the current remarks content it then works on.
		''' </summary>
		Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
			RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(AnswerRemarksFieldName, True))
			m_htmlImageService.OnBeforeSave()
			MyBase.OnBeforeSave(cancel)
		End Sub

		Private Shared Sub UpdateQuestionAnswerCountToDBScript(dbs As Database.DBScript, questionId As Long)
			' The count is recomputed with COUNT(*) rather than incremented, so the stored value
			' matches the answer rows present when the script runs, in whatever order adds and
			' deletes arrive.
			dbs.AddSQL("UPDATE terpQuestions SET Question_AnswersCount = (SELECT COUNT(*) FROM terpAnswers WHERE Answer_Question_ID = " & questionId & ") WHERE Question_ID = " & questionId)
			dbs.Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.UpdateEvent, questionId.ToString)
		End Sub

        Public Event PropertyNeedsData As IRichContentItem.PropertyNeedsDataEventHandler Implements IRichContentItem.PropertyNeedsData
    End Class
End Namespace
