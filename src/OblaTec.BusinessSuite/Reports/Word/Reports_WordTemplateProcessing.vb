' Word document wrappers that open a report engine's report file through its portal. ReportBase
' keeps the engine and, given IDs, fills placeholders from each item opened read-only in turn.
' When the ID list is null or empty, it uses the passed item itself. TemplateViewer only opens the
' file and keeps the engine.
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word

Namespace Reports.Word



	Namespace Reports

		Public Class ReportBase
			Inherits Document

#Region "Members "
			Private m_RE As ReportEngine
#End Region


#Region "Properties"
			Public ReadOnly Property ReportEngine As ReportEngine
				Get
					Return m_RE
				End Get
			End Property
#End Region


#Region "Constructor"
			Sub New(ByVal R As ReportEngine)
				MyBase.New(R.Portal, R.ReportFile, BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
				Me.m_RE = R
			End Sub
#End Region


#Region "Methods"
			Public Overridable Overloads Sub ReplaceBW2PlaceHolders(ByVal BItem As BW2Browser.BusinessObjects.BusinessItem, ByVal IDs As Long())
				If Not IDs Is Nothing AndAlso IDs.GetUpperBound(0) >= 0 Then
					For i As Integer = 0 To IDs.GetUpperBound(0)
						Dim BI As BW2Browser.BusinessObjects.BusinessItem = Nothing
						' A failing item is traced and skipped, and Finally closes every opened
						' item even after an error.
						Try
							BI = BItem.OpenItem(IDs(i), BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly)
							MyBase.ReplaceBW2PlaceHolders(BI, "")
						Catch ex As Exception
							BItem.Portal.Trace.UserTrace(ex, BItem)
						Finally
							If BI IsNot Nothing Then BI.Close()
						End Try
					Next
				Else
					MyBase.ReplaceBW2PlaceHolders(BItem, "")
				End If
			End Sub
#End Region

		End Class

	End Namespace


	Public Class TemplateViewer
		Inherits Document

#Region "Members "
		Private m_RE As ReportEngine
#End Region


#Region "Constructor"
		Sub New(ByVal R As ReportEngine)
			MyBase.New(R.Portal, R.ReportFile, BW2Browser.Tools.OfficeIntegration.AccessMethod.Open)
			Me.m_RE = R
		End Sub
#End Region

	End Class


End Namespace
