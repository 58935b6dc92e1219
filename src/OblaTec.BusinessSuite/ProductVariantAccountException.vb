''' <summary>
''' Cancellation exception shown as an exclamation, whose Title picks a title key from the Target it
''' was built with. Title returns a key for Supplier and one for Customer, and Nothing for any other
''' target; the base class gets the message and Nothing.
''' </summary>
Public Class ProductVariantAccountException
	Inherits BW2Browser.BusinessObjects.BW2CancelledException

#Region "Property"
	Private target As OblaTec.BusinessSuite.Target

#End Region

#Region "Override Property"
	Public Overrides ReadOnly Property Title() As String
		Get
			Select Case target
				Case OblaTec.BusinessSuite.Target.Supplier
					Return "AccountIsAlreadySelectedAsSupplierTitle"
				Case OblaTec.BusinessSuite.Target.Customer
					Return "AccountIsAlreadySelectedAsCustomerTitle"
			End Select
		End Get
	End Property

	Public Overrides ReadOnly Property IsExclamation() As Boolean
		Get
			Return True
		End Get
	End Property

#End Region

#Region "Constructor"
	Public Sub New(ByVal msg As String, ByVal target As OblaTec.BusinessSuite.Target)
		MyBase.New(msg, Nothing)
		Me.target = target
	End Sub

#End Region


End Class
