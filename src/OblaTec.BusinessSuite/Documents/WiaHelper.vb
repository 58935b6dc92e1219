' Scans pages from a WIA device into a temporary folder, merges them into one PDF or multipage
' TIFF, and wraps COM scan failures in an exception that carries a scanner error code.
' SelectScanner shows the device picker and creates the shared WiaScan object. Scan reuses that
' object, or creates one if none exists, and selects the device by id without a dialog. It then
' loops, asking after each page whether to add more, orders the page files by creation time and
' passes them to SaveAsPdf or SaveAsMultipageTiff. COM failures from either public method surface
' as WiaOperationException, whose ErrorCode setter also fills in ErrorText.
Imports OblaTec.BW2Browser.BusinessObjects.BusinessItem
Imports Nortavex.DocumentServer
Imports Nortavex.DocumentServer.DocumentServer
Imports WiaScanAssembly
Imports Nortavex.DocumentServer.ImageConversions
Imports System.IO
Imports System.Runtime.InteropServices
Namespace Documents
Public Class WiaHelper
    ''' <summary>
    ''' Shared across all calls: SelectScanner always replaces it, and Scan creates it only while it
    ''' is still Nothing.
    ''' </summary>
    Protected Shared wiaScanObject As WiaScan

    ''' <summary>
    ''' toFile is ByRef because SaveAsPdf fills in a generated temp path when it is empty. A type of
    ''' "pdf" or "tif" forces the format; otherwise the name in toFile decides.
    ''' </summary>
    Public Shared Sub Scan(ByVal biOwner As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal scannerId As String, ByRef toFile As String, Optional ByRef type As String = "")
        ' Each call gets its own randomly named working folder under the portal temp path, and the
        ' Finally block deletes it along with everything in it.
        Dim dirName As String = biOwner.Portal.TempPath & System.IO.Path.GetRandomFileName()
        System.IO.Directory.CreateDirectory(dirName)

        Try

            biOwner.Application.Hourglass()
            If wiaScanObject Is Nothing Then wiaScanObject = New WiaScan()

            ' This COM result is treated as an offline device, and a localizable error is raised
            ' instead of scanning.
            If wiaScanObject.SelectDeviceWithoutGUI(scannerId) = -2145320955L Then
                Throw New Nortavex.LocalizableException("ScannerIsOffline", "Default scanner is offline!")
            End If

            Dim ofolder As New DirectoryInfo(dirName)

            Dim sRet As Boolean = False
            Do
                Dim tempFileName As String = System.IO.Path.GetRandomFileName()

                ' The scan dialog's parent window is the owner's host form, or the application's
                ' main form when there is no host. Every pass writes a page under a new random
                ' file name in dirName.
                Dim res As Long = wiaScanObject.Scan(If(biOwner.Host IsNot Nothing, biOwner.Host.GetForm.Handle, Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.IApplicationContext)(Nothing).MainForm.Handle), dirName, tempFileName)
                sRet = False
                ' The decrement before the question and the increment after it lower the
                ' busy-cursor count only while the Yes/No box is on screen.
                biOwner.Application.NoHourglassDec()
                If OblaTec.BW2Browser.Forms.MessageBoxButton.Yes = OblaTec.BW2Browser.Application.MsgBox(biOwner, biOwner.GetCaptionByKey("ScanningDocument_AskMorePages"), biOwner.GetCaptionByKey("Menu_ScanDocument"), OblaTec.BW2Browser.Forms.MessageBoxStyle.Question, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") Then
                    sRet = True
                End If
                biOwner.Application.NoHourglassInc()
            Loop While sRet
            Dim imagesList As New List(Of String)
            Dim files() As System.IO.FileSystemInfo = ofolder.GetFileSystemInfos()

            ' If nothing was scanned, the method returns without saving, so toFile is left
            ' unchanged; the Finally block still cleans up.
            If files.Length = 0 Then Return
            ' The page files have random names, so sorting by creation time is what restores the
            ' scan order.
            For Each Page As System.IO.FileSystemInfo In files.OrderBy(Function(f) f.CreationTime).ToArray

                imagesList.Add(Page.FullName)

            Next
            If type.Equals("pdf") Then
                SaveAsPdf(imagesList, toFile)
            ElseIf type.Equals("tif") Then
                SaveAsMultipageTiff(imagesList, toFile)
            ElseIf String.IsNullOrEmpty(toFile) OrElse Not toFile.EndsWith(".pdf") Then
                SaveAsMultipageTiff(imagesList, toFile)
            Else
                SaveAsPdf(imagesList, toFile)

            End If
            For Each image As String In imagesList
                File.Delete(image)
            Next

        Catch comEx As COMException
            ' The WiaOperationException constructor takes its ErrorCode from the HRESULT of the
            ' COM exception.
            Throw New WiaOperationException("Error selecting scanner.", comEx)
        Finally
            Directory.Delete(dirName, True)
            biOwner.Application.EndHourglass()
            GC.Collect()
        End Try

    End Sub


    ''' <summary>
    ''' When no output name was given, a temp file path ending in ".pdf" is created, and that path
    ''' flows back to the caller through Scan's ByRef toFile.
    ''' </summary>
    Private Shared Sub SaveAsPdf(ByVal inputFileNames As List(Of String), ByRef outputFileName As String)
        If String.IsNullOrEmpty(outputFileName) Then
            outputFileName = Path.GetTempFileName() & ".pdf"
        End If
        ExportImagesToPdf(outputFileName, inputFileNames)
    End Sub
    ''' <summary>
    ''' Returns True on success and throws on failure, so callers never receive False from this
    ''' code.
    ''' </summary>
    Public Shared Function SelectScanner(ByRef scannerId As String, ByRef scannerName As String) As Boolean
        ' Declare a GuidResult structure to get the device GUID.
        Dim SelectedDevice As New GuidResult()


        Try


            ' Create the scan object.
            wiaScanObject = New WiaScan()

            ' Select a device, with a GUI.
            If wiaScanObject.SelectDevice() = -2145320939L Then
                ' This COM result from the picker is treated as meaning no scanner is connected.
                Throw New WiaOperationException("There is no connected scanner.", WiaScannerError.ScannerNotAvailable)
            End If
            ' Extract the GUID from the device manager.
            wiaScanObject.GetDeviceGuid(SelectedDevice)

            ' Return the GUID.
            scannerId = SelectedDevice.guid
            scannerName = SelectedDevice.name
            Return True
        Catch comEx As COMException
            Throw New WiaOperationException("Error selecting scanner.", comEx)
        End Try
    End Function
End Class

<Serializable()> _
Public Class WiaOperationException
    Inherits Exception
    Private _errorCode As WiaScannerError
    Private _errorText As String
    ''' <summary>
    ''' Setting the code also sets ErrorText, so every constructor that assigns ErrorCode gets a
    ''' matching description. Codes without their own case get a generic text.
    ''' </summary>
    Public Property ErrorCode() As WiaScannerError
        Get
            Return _errorCode
        End Get
        Protected Set(ByVal value As WiaScannerError)
            _errorCode = value
            Select Case _errorCode
                Case WiaScannerError.LibraryNotInstalled
                    ErrorText = "Library not installed"
                Case WiaScannerError.OperationCancelled
                    ErrorText = "Operation canceled"
                Case WiaScannerError.OutputFileExists
                    ErrorText = "Output file exists"
                Case WiaScannerError.ScannerNotAvailable
                    ErrorText = "Scanner not available"
                Case WiaScannerError.ScannerIsOffline
                    ErrorText = "Scanner is offline"
                Case Else
                    ErrorText = "Error text not specified"
            End Select
        End Set
    End Property

    Public Property ErrorText() As String
        Get
            Return _errorText
        End Get
        Protected Set(ByVal value As String)
            _errorText = value
        End Set
    End Property

    Public Sub New(ByVal theErrorCode As WiaScannerError)
        ErrorCode = theErrorCode
    End Sub

    Public Sub New(ByVal message As String, ByVal theErrorCode As WiaScannerError)
        MyBase.New(message)
        ErrorCode = theErrorCode
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
        ' When inner is a COMException, its HRESULT becomes the error code. Otherwise ErrorCode
        ' keeps its default value and ErrorText stays Nothing.
        Dim comException As COMException = TryCast(InnerException, COMException)
        If Not comException Is Nothing Then
            ErrorCode = CType(comException.ErrorCode, WiaScannerError)
        End If
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception, ByVal theErrorCode As WiaScannerError)
        MyBase.New(message, inner)
        ErrorCode = theErrorCode
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Only the code is stored in the serialized data; going through the ErrorCode setter
        ' rebuilds ErrorText after deserialization.
        Me.ErrorCode = CType(info.GetInt32("ErrorCode"), WiaScannerError)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("ErrorCode", CInt(_errorCode))
    End Sub

    ''' <summary>
    ''' Appends ErrorText and the error code, formatted in hexadecimal, to the base message.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return MyBase.Message & " Detail: " & ErrorText & " (Code: 0x" & _
                String.Format("{0:x}", ErrorCode) & "). "
        End Get
    End Property
End Class
End Namespace
