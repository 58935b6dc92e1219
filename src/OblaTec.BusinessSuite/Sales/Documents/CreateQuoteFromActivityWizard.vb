' Extends the copy-documents wizard with a required quote picker and stores the chosen quote id
' before the base wizard handles the OK button.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms.Editing
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Relations
Imports OblaTec.Enums
Imports Nortavex.Extensions
Imports BusinessLogic = Nortavex.Business

Namespace Sales.Documents


	Public Class CreateQuoteFromActivityWizard
		Inherits SalesPurchaseBase.CopyDocumentsWizard


		Private _SalesDocumentId As Long
		Public Property SalesDocumentId() As Long
			Get
				Return _SalesDocumentId
			End Get
			Set(Value As Long)
				_SalesDocumentId = Value
			End Set
		End Property

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' Browsing is limited to quote objects, and RequiresValue makes the field mandatory.
			Dim salesDocumentProperty As BusinessProperty = Me.Properties.Add("Runtime_SalesDocument_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
			salesDocumentProperty.BrowseGUID = BusinessLogic.Constants.Sales.Objects.Quote.Guid
			salesDocumentProperty.RequiresValue = True
		End Sub

		Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
			If e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
				' On OK with no quote chosen, a data-missing error pointing at the field's control
				' is raised and the base handler is skipped, so the wizard does not proceed.
				If Me.Properties("Runtime_SalesDocument_ID").IsDataMissing Then
					Dim missingProperty As BusinessProperty = Me.Properties("Runtime_SalesDocument_ID")
					Dim missingPropertyControl As Forms.Control = missingProperty.FindControl()
					Dim exc As New OblaTec.BW2Browser.BusinessObjects.BW2DataMissingException(missingProperty, missingPropertyControl)
					OnDataException(exc, False)
					Return
				Else
					' SalesDocumentId is set only here, just before the base handler runs.
					Me.SalesDocumentId = Me.Properties("Runtime_SalesDocument_ID").ValueAsInt64()
				End If
			End If

			MyBase.OnControlEvent(sender, e)
		End Sub

	End Class

End Namespace
