Namespace Global.OblaTec.BW2Global
''' <summary>
''' Names the database a storage group connects to, by its connect string.
''' </summary>
Public Class StorageGroupInfo

    Protected m_connstring As String

    Public Sub New(ByVal connstr As String)
        m_connstring = connstr
    End Sub
End Class
End Namespace
