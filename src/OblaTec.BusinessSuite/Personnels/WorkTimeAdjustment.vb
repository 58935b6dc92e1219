' Strips the time part of the adjustment date before the normal save, so only the calendar day is
' stored.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser

Namespace Personnels
	Public Class WorkTimeAdjustment
		Inherits BusinessSuiteBase

#Region " Public methods "
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)

			' Reset the time to 0 from the given date
			Me.Properties("WorkTimeAdjustment_Date").Value = CDate(Me.Properties("WorkTimeAdjustment_Date").Value).Date
			' The truncation comes first, so the base save sees only the date-only value.
			MyBase.OnBeforeSave(Cancel)
		End Sub
#End Region

	End Class
End Namespace
