Imports OblaTec.BW2Global

Namespace Tools.OfficeIntegration.Word
    ''' <summary>
    ''' A Word instance started through automation ("Word.Application"), with the tags that mark
    ''' placeholders in Word templates.
    ''' </summary>
    Public Class Application
        Public Shared WordInstalled As Boolean = True
        Public Shared StartTag As String = "<"
        Public Shared EndTag As String = ">"
        Private m_Portal As Portal
        Private m_Application As Object

        Public Sub New(ByVal Portal As Portal)
            MyBase.New()
            m_Portal = Portal
            Try
                Tools.OfficeIntegration.OfficeStandIn.EnsureLoaded()
                m_Application = CreateObject("Word.Application")
            Catch ex As Exception
                ' One failed start marks Word as missing for every later check in the process.
                WordInstalled = False
                Throw New BW2Exception(Utilities.GetApplicationNotInstalledCaption(Portal, "Word"), ex)
            End Try
        End Sub

        ''' <summary>
        ''' Word's language IDs are Windows locale IDs, so a locale ID passes through unchanged.
        ''' </summary>
        Public Shared Function GetWordLanguageID(ByVal LanguageCode As Integer) As Integer
            Return LanguageCode
        End Function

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

        ''' <summary>
        ''' Turns screen updating back on before Word writes or shows a document.
        ''' </summary>
        Public Sub Reset()
            Try
                m_Application.ScreenUpdating = True
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Shows Word (with screen updating on) and brings it to the front.
        ''' </summary>
        Public Sub Show()
            Reset()
            m_Application.Visible = True
            Try
                m_Application.Activate()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' A new document in this Word instance, made from the template.
        ''' </summary>
        Public Function AddDocument(ByVal Template As String) As Document
            Return New Document(Me, Template)
        End Function

        ''' <summary>
        ''' The file opened or created in this Word instance as the access method says.
        ''' </summary>
        Public Function AddDocument(ByVal File As String, ByVal Access As AccessMethod) As Document
            Return New Document(Me, File, Access)
        End Function

        ''' <summary>
        ''' Quits Word without saving and drops the COM reference.
        ''' </summary>
        Public Sub Close()
            Dispose()
            Release()
        End Sub

        ''' <summary>
        ''' Quits Word without saving; Release then drops the COM reference.
        ''' </summary>
        Friend Sub Dispose()
            On Error Resume Next
            m_Portal = Nothing
            If m_Application IsNot Nothing Then m_Application.Quit(False)
        End Sub

        Public Sub Release()
            On Error Resume Next
            If m_Application IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(m_Application)
                m_Application = Nothing
            End If
            GC.Collect()
        End Sub
    End Class
End Namespace
