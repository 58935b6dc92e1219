#Region " Imports "

Imports Nortavex.Business.Constants

#End Region

Namespace Reports.ActiveReport.Reports.Financials
  ''' <summary>
  ''' Its one member is shared, so callers need no instance of this class.
  ''' </summary>
  Public Class ChartOfAccountsHelper

    ''' <summary>
    ''' Maps the six report level dimensions to levels 1 to 6. Any other id gives 0.
    ''' </summary>
    Public Shared Function GetChartOfAccountsLevel(ByVal levelDimensionId As Int64) As Integer
      ' The checks run from level 1 up to level 6, so if two level constants shared an id, the
      ' lower level would win.
      If levelDimensionId = Nortavex.Business.Constants.Common.Dimensions.ReportLevel1.Id Then
        Return 1
      ElseIf levelDimensionId = Nortavex.Business.Constants.Common.Dimensions.ReportLevel2.Id Then
        Return 2
      ElseIf levelDimensionId = Nortavex.Business.Constants.Common.Dimensions.ReportLevel3.Id Then
        Return 3
      ElseIf levelDimensionId = Nortavex.Business.Constants.Common.Dimensions.ReportLevel4.Id Then
        Return 4
      ElseIf levelDimensionId = Nortavex.Business.Constants.Common.Dimensions.ReportLevel5.Id Then
        Return 5
      ElseIf levelDimensionId = Nortavex.Business.Constants.Common.Dimensions.ReportLevel6.Id Then
        Return 6
      End If

      ' Zero lies outside the range 1 to 6 returned above, so a caller can tell a non-level id
      ' apart from a real level.
      Return 0
    End Function

  End Class
End Namespace
