Imports System.Security.Cryptography.X509Certificates

Namespace Global.OblaTec.BW2Browser.Communication
''' <summary>
''' The connection of a certificate login: an HttpClientConnection that presents the client
''' certificate with the given subject from the current user's certificate store.
''' </summary>
Public Class CertificateHttpClientConnection
    Inherits HttpClientConnection

    Private ReadOnly m_CertificateSubject As String

    Public Sub New(ByVal certificateSubject As String)
        m_CertificateSubject = certificateSubject
    End Sub

    Protected Overrides Function CreateHttpClientHandler() As Net.Http.HttpClientHandler
        Dim result = MyBase.CreateHttpClientHandler()
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Try
            store.Open(OpenFlags.ReadOnly)
            result.ClientCertificates.AddRange(store.Certificates.Find(X509FindType.FindBySubjectName, m_CertificateSubject, False))
        Finally
            store.Close()
        End Try
        Return result
    End Function
End Class
End Namespace
