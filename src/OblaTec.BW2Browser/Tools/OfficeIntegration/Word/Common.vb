' Wraps late-bound Word tables and an Excel instance, and declares the enums and event delegates
' the Word document wrapper uses. Table methods call straight into the stored COM table and return
' Range wrappers that share the table's Application. The Excel Application starts Excel, switches
' the current thread to en-US culture and turns off screen updating. Show turns screen updating
' back on and makes Excel visible. Close first quits Excel through Dispose, then Release frees the
' COM reference and restores the culture saved at construction.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Word
Namespace Tools.OfficeIntegration.Word
    Partial Public Class Document
        Partial Public Class WTables
            Implements IDisposable
            Partial Class Table
                Implements IDisposable
                Private m_InnerTable As Object
                Private m_App As Application

                ''' <summary>
                ''' Row and Column go unchanged to the COM table's Cell, so they follow Word's
                ''' 1-based indexing; the new Range shares m_App with this table.
                ''' </summary>
                Public Function GetCell(ByVal Row As Integer, ByVal Column As Integer) As Range
                    Return New Range(m_App, m_InnerTable.cell(Row, Column).Range)
                End Function

                Public Function GetRow(ByVal Index As Integer) As Range
                    Return New Range(m_App, m_InnerTable.Rows.Item(Index).Range)
                End Function

                Public Sub SelectCell(ByVal Row As Integer, ByVal Column As Integer)
                    m_InnerTable.Cell(Row, Column).Select()
                End Sub

                Public Sub SelectColumn(ByVal Index As Integer)
                    m_InnerTable.Columns.Item(Index).Select()
                End Sub

                Public Sub SelectRow(ByVal Index As Integer)
                    m_InnerTable.Rows.Item(Index).Select()
                End Sub

                ''' <summary>
                ''' Only tables with more than one column are changed. After DistributeWidth evens
                ''' out the columns, their widths are summed; three columns of 100 each give W =
                ''' 300. AutoFitBehavior and PreferredWidthType then run, and the preferred width is
                ''' set to that total, so the table's overall width stays what it was before the
                ''' autofit. Any COM error ends the method silently.
                ''' </summary>
                Public Sub Autosize()
                    Try
                        If m_InnerTable.Columns.Count > 1 Then
                            m_InnerTable.Columns.DistributeWidth()
                            Dim W As Single = 0
                            ' Columns.Item is 1-based, so the loop runs from 1 to Count inclusive.
                            For C As Integer = 1 To m_InnerTable.Columns.Count
                                W += m_InnerTable.Columns.Item(C).Width
                            Next
                            m_InnerTable.AutoFitBehavior(1)
                            m_InnerTable.PreferredWidthType = 3
                            m_InnerTable.PreferredWidth = W
                        End If
                    Catch
                    End Try
                End Sub

                ''' <summary>
                ''' The integer goes unchanged to BackgroundPatternColor, and COM errors are
                ''' swallowed.
                ''' </summary>
                Public Sub SetBackgroundColor(ByVal RGB As Integer)
                    Try
                        m_InnerTable.Shading.BackgroundPatternColor = RGB
                    Catch
                    End Try
                End Sub

            End Class

            Public Enum AutoFormatStyle As Integer
                None = 0
                Standard = 1
                NoBorder = 2
                Catalog = 3
                CatalogVertical = 4
                Catalog2 = 5
                CatalogVertical2 = 6
            End Enum
        End Class

        Public Enum Encoding As Integer
            UTF8 = 1
        End Enum

        Public Delegate Sub OnAfterResolvePlaceHolderEventHandler(ByVal Document As Document, ByVal R As TagReplacer)
        ''' <summary>
        ''' IgnoreStandard is ByRef, so a handler can set a value that the raising code reads back.
        ''' </summary>
        Public Delegate Sub OnResolvePlaceHolderEventHandler(ByVal Document As Document, ByVal R As TagReplacer, ByVal Type As TagReplacer.TagType, ByVal PlaceHolderInfo As TagReplacer.TagInfo, ByRef IgnoreStandard As Boolean)

        Private Enum PrintContent As Integer
            Content = 0
            Comments = 2
        End Enum

        Public Enum PrintRange As Integer
            Document = 0
            CurrentPage = 2
            RangeOfPages = 4
        End Enum

        Public Enum SaveFormat As Integer
            Document = 0
            Template = 1
            RTF = 6
            HTML = 8
            FilteredHTML = 10
            PDF = 17
        End Enum
    End Class
End Namespace

Namespace Tools.OfficeIntegration.Excel
    Public Class Application
        ''' <summary>
        ''' Shared by all instances and starts True; the shown code only ever sets it to False, when
        ''' Excel cannot be created.
        ''' </summary>
        Public Shared ExcelInstalled As Boolean = True
        Public Shared StartTag As String = "<"
        Public Shared EndTag As String = ">"
        Private m_Portal As Portal
        Private m_Application As Object
        ''' <summary>
        ''' Holds the thread culture from before the constructor switched it; Release puts it back.
        ''' </summary>
        Private m_OriginCulture As Globalization.CultureInfo
        Public ReadOnly Property CultureInfo As Globalization.CultureInfo
            Get
                Return m_OriginCulture
            End Get
        End Property
        Public Sub New(ByVal Portal As Portal)
            MyBase.new()
            m_Portal = Portal
            ' If creation fails, the error is wrapped in a BW2Exception with a not-installed
            ' caption, and the throw happens before the culture is changed.
            Try
                Tools.OfficeIntegration.OfficeStandIn.EnsureLoaded()
                m_Application = CreateObject("Excel.Application")
            Catch ex As Exception
                ExcelInstalled = False
                Throw New BW2Exception(Utilities.GetApplicationNotInstalledCaption(Portal, "Excel"), ex)
            End Try
            m_OriginCulture = Threading.Thread.CurrentThread.CurrentCulture
            ' The en-US culture applies to everything on this thread until Release runs, not just
            ' to Excel calls.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("en-US")
            GainPerformance()
        End Sub
        ''' <summary>
        ''' On Error Resume Next keeps later steps running when one fails, and Quit still runs after
        ''' Restore errors; the COM reference itself is kept until Release.
        ''' </summary>
        Friend Sub Dispose()
            On Error Resume Next
            Restore()
            m_Portal = Nothing
            If m_Application IsNot Nothing Then m_Application.Quit()
        End Sub
        ''' <summary>
        ''' The order matters: Dispose quits Excel while m_Application is still set, and Release
        ''' then clears it and restores the culture.
        ''' </summary>
        Public Sub Close()
            On Error Resume Next
            Dispose()
            Release()
        End Sub
        ''' <summary>
        ''' The culture is restored even when no application is held. GC.Collect runs after the
        ''' reference is cleared so that leftover runtime wrappers can be collected.
        ''' </summary>
        Public Sub Release()
            On Error Resume Next
            If m_Application IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(m_Application)
                m_Application = Nothing
            End If
            Threading.Thread.CurrentThread.CurrentCulture = m_OriginCulture
            GC.Collect()
        End Sub
        ''' <summary>
        ''' Sets ScreenUpdating to False on the application; failures are ignored.
        ''' </summary>
        Private Sub GainPerformance()
            Try
                m_Application.ScreenUpdating = False
            Catch
            End Try
        End Sub
        Private Sub Restore()
            Try
                m_Application.ScreenUpdating = True
            Catch
            End Try
        End Sub
        Public ReadOnly Property InnerApplication As Object
            Get
                Return m_Application
            End Get
        End Property
        Public ReadOnly Property Portal As Portal
            Get
                Return m_Portal
            End Get
        End Property

        Public Function AddChart() As Chart
            Dim Instance As Object = m_Application.Charts.Add
            Return New Chart(Instance)
        End Function
        Public Function AddBook() As Workbook
            Dim Instance As Object = m_Application.Workbooks.Add()
            Return New Workbook(Me, Instance)
        End Function
        ''' <summary>
        ''' Passes Template to Workbooks.Add, so the new workbook is based on that file.
        ''' </summary>
        Public Function AddBook(ByVal Template As String) As Workbook
            Dim Instance As Object = m_Application.Workbooks.Add(Template)
            Return New Workbook(Me, Instance)
        End Function
        ''' <summary>
        ''' Unlike the other overloads, this one does not call Workbooks.Add here; it passes File
        ''' and Access to the Workbook constructor.
        ''' </summary>
        Public Function AddBook(ByVal File As String, ByVal Access As AccessMethod) As Workbook
            Return New Workbook(Me, File, Access)
        End Function
        ''' <summary>
        ''' Screen updating is turned back on before the window is shown, and Visible is set only if
        ''' Excel is still hidden.
        ''' </summary>
        Public Sub Show()
            Restore()
            If Not m_Application.Visible Then m_Application.Visible = True
        End Sub
    End Class
End Namespace
