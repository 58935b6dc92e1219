Imports System.Reflection
Imports OblaTec.BW2Browser.Controls

Public Class ImageControlTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A double-click on an image control that shows one document, while it has no rows (no
    ''' statement), switches it to thumbnails.
    ''' </summary>
    <Fact>
    Public Sub ADoubleClickWithoutRowsSwitchesToThumbnails()
        Dim item = FormWithControl.Show("ImageControl")
        Try
            Dim control = CType(GetType(Forms.FormHost).GetField("m_ControlNames", Flags).GetValue(item.Host), Dictionary(Of String, Object)).Values.OfType(Of ImageControl)().Single()
            GetType(ImageControl).GetMethod("OnDoubleClick", Flags).Invoke(control, {5, 5})
            Assert.Equal("Thumbnails", GetType(ImageControl).GetField("m_DisplayMode", Flags).GetValue(control).ToString())
        Finally
            item.Close()
        End Try
    End Sub
End Class
