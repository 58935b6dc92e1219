' Provides a spreadsheet report base that runs LoadSheet under the culture of the report language.
' Run skips dataset reports whose business item is unsaved. Otherwise it switches the thread
' culture to the language culture while keeping the current number format, calls the overridable
' LoadSheet, and always restores the previous culture afterwards. BW2SpreadSheet is created for
' each report; it switches the thread to the invariant culture during InitializeReport and wraps
' failures in a ReportException that names the report file.
Imports System.Threading.Thread
Imports System.Globalization

Namespace Reports.SpreadSheet.Reports
    Public Class ReportBase
        Implements IDisposable

        Private m_RE As ReportEngine
        Private WithEvents m_SpreadSheet As BW2SpreadSheet

        Public Sub New(R As ReportEngine)
            m_RE = R
            m_SpreadSheet = New BW2SpreadSheet(m_RE)
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            On Error Resume Next
        End Sub

        Public ReadOnly Property ReportEngine As ReportEngine
            Get
                Return m_RE
            End Get
        End Property

        Public ReadOnly Property InnerSpreadSheet As Object
            Get
                Return m_SpreadSheet
            End Get
        End Property

        Public Sub Run()
            ' A dataset-oriented report needs a saved item; when the item's ID is 0, nothing is
            ' loaded.
            If m_RE.Orientation = ReportEngine.ReportOrientation.Dataset _
            AndAlso m_RE.BusinessItem.ID = 0 Then
                Exit Sub
            End If

            Dim Culture As CultureInfo
            Culture = CurrentThread.CurrentCulture

            Try
                ' A LanguageNumber of 0 or less keeps the current culture unchanged.
                If Me.ReportEngine.LanguageNumber > 0 Then
                    Dim LanguageCulture As CultureInfo = Me.GetLanguageCulture
                    ' Only the number format is kept from the current culture; everything else
                    ' follows the report language.
                    LanguageCulture.NumberFormat = Culture.NumberFormat
                    System.Threading.Thread.CurrentThread.CurrentCulture = LanguageCulture
                End If
                LoadSheet()
            Finally
                ' The culture is restored in Finally so that an exception from LoadSheet does not
                ' leave the thread in the report culture.
                CurrentThread.CurrentCulture = Culture
            End Try

        End Sub
        Public Function GetLanguageCulture() As CultureInfo
            Return m_RE.Portal.User.GetLanguageCulture(m_RE.LanguageNumber)
        End Function


        Public Overridable Sub LoadSheet()
        End Sub

    End Class
    Friend Class BW2SpreadSheet

        Private m_RE As ReportEngine

        Public Sub New(R As ReportEngine)
            m_RE = R
            InitializeReport()
        End Sub


        Protected Overridable Sub InitializeReport()

            Dim Culture As CultureInfo
            Culture = CurrentThread.CurrentCulture

            Try
                CurrentThread.CurrentCulture = CultureInfo.InvariantCulture

            Catch ex As Exception
                ' The caption's [{FileName}] marker is replaced with the report file path, and the
                ' inner message is appended on a new line.
                Throw New ReportException(Replace(m_RE.BusinessItem.GetCaptionByKey("BW2CouldNotLoadReport"), _
                                                  "[{FileName}]", m_RE.ReportFile) & vbNewLine & _
                                          ex.Message)
            Finally
                CurrentThread.CurrentCulture = Culture
            End Try

        End Sub

    End Class
End Namespace
