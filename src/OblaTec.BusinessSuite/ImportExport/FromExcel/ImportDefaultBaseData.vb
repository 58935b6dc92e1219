Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

Namespace ImportExport.FromExcel
    Public Class ImportDefaultBaseData
        Inherits ImportBase

        ''' <summary>
        ''' Column index of the BOID header on the sheet; 0 means the header was not found.
        ''' </summary>
        Protected m_ColumnIndexBOGUID As Integer = 0

        Public Sub New(BItem As BusinessItem)
            MyBase.New(BItem)
            Me.ImportName = "ImportDefaultBaseData"
        End Sub

        ''' <summary>
        ''' Does not call the base check, so BOID is the only column required by this import.
        ''' </summary>
        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            CheckColumnAvailable("BOID", Message)
        End Sub

        ''' <summary>
        ''' The constructor passes no BOGUID, so it is read from row 2 of the column where BOID was
        ''' found and handed to Initialize before the base hook runs. If BOID is absent, Initialize
        ''' is skipped.
        ''' </summary>
        Protected Overrides Sub OnBeforeImport()
            Dim MyRange As Workbook.Sheet.Range = Sheet.Find("BOID")
            If MyRange IsNot Nothing Then
                m_ColumnIndexBOGUID = MyRange.Cell.ColumnIndex
                If m_ColumnIndexBOGUID > 0 Then
                    Initialize(GetValue(2, m_ColumnIndexBOGUID))
                End If
            End If
            MyBase.OnBeforeImport()
        End Sub

    End Class
End Namespace
