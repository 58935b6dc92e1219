' Wraps a report file in an Excel workbook built from a ReportEngine, which supplies the portal
' and the file path, and fills BW2 placeholders on its sheets. The constructor passes R.Portal and
' R.ReportFile to the Workbook base and keeps the engine so subclasses can reach it through
' ReportEngine. ReplaceBW2PlaceHolders chooses which business item or items feed each sheet's own
' placeholder replacement. It passes Prefix and AdditionalFields through unchanged.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

Namespace Reports.Excel.Reports
    Public Class ReportBase
        Inherits Workbook

        Private m_RE As ReportEngine

        Public Sub New(R As ReportEngine)
            MyBase.New(R.Portal, R.ReportFile)
            m_RE = R
        End Sub

        Public ReadOnly Property ReportEngine As ReportEngine
            Get
                Return m_RE
            End Get
        End Property

        ''' <summary>
        ''' Fills CYRIVO placeholders on every sheet. With no IDs, BItem fills them. With only
        ''' BItem's own ID, BItem is used without reopening. Otherwise each ID is opened in turn and
        ''' fills all sheets.
        ''' </summary>
        Public Overridable Sub ReplaceBW2PlaceHolders(BItem As BusinessItem, _
                                                      IDs As Long(), _
                                                      Optional Prefix As String = "", _
                                                      Optional AdditionalFields As Hashtable = Nothing)
            ' q stays -1 for a null array. An empty array also gives GetUpperBound(0) = -1, so
            ' both cases reach the final loop, which fills from BItem.
            Dim q As Integer = -1
            If Not IDs Is Nothing Then q = IDs.GetUpperBound(0)
            If q >= 0 Then
                If q = 0 AndAlso IDs(0) = BItem.ID Then
                    ' Fill the current item itself
                    For s = 1 To Me.SheetCount
                        Me.GetSheet(s).ReplaceBW2PlaceHolders(BItem, Prefix, AdditionalFields)
                    Next
                Else
                    For i As Integer = 0 To IDs.GetUpperBound(0)
                        Dim objItem As BusinessItem = Nothing
                        ' A failure opening or filling one ID is traced against BItem and the loop
                        ' goes on with the next ID. Sheets already filled by earlier IDs keep
                        ' their values.
                        Try
                            objItem = BItem.OpenItem(IDs(i))
                            For s = 1 To Me.SheetCount
                                Me.GetSheet(s).ReplaceBW2PlaceHolders(objItem, Prefix, AdditionalFields)
                            Next
                        Catch BWE As Exception
                            BItem.Portal.Trace.UserTrace(BWE, BItem)
                        Finally
                            ' objItem is still Nothing if OpenItem threw, so only items that were
                            ' actually opened get closed.
                            If objItem IsNot Nothing Then objItem.Close()
                        End Try
                    Next
                End If
                ' Returning here stops the closing loop from filling the sheets a second time from
                ' BItem.
                Exit Sub
            End If

            ' Sheets are numbered from 1 to SheetCount, not from 0.
            For s = 1 To Me.SheetCount
                Me.GetSheet(s).ReplaceBW2PlaceHolders(BItem, Prefix, AdditionalFields)
            Next
        End Sub

    End Class
End Namespace
