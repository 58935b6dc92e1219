' Customizes the e-mail activity preview in three ways. It limits which new-item entries the
' search-result tree grid offers. It turns off the attachment security check. It prints by opening
' the item, passing it to the e-mail print routine and closing it. Printing errors are shown to
' the user in a message box, and failures other than security exceptions are also written to the
' trace log.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Business
Imports Nortavex.DocumentServer

Namespace Activities
    ''' <summary>Activity preview for e-mails.</summary>
    Public Class EmailPreview
        Inherits ActivityWithPreview

        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            ' Only events from the control named "TreeGridSearchResult" are filtered; the base
            ' handler has already run for every control.
            If sender.Name = "TreeGridSearchResult" Then
                If TypeOf e Is BW2Browser.Controls.TreeGrid.QueryHideNewItemMember Then
                    Dim iHide As BW2Browser.Controls.TreeGrid.QueryHideNewItemMember = CType(e, BW2Browser.Controls.TreeGrid.QueryHideNewItemMember)
                    ' Every business object type except these two GUIDs is hidden, with the event
                    ' marked handled; the two listed types keep whatever visibility the event
                    ' already carried.
                    If iHide.BusinessObjectInfo.GUID <> "25f94278-a862-405c-81ef-c1c8c59659b6" AndAlso iHide.BusinessObjectInfo.GUID <> "fd529cc4-4fe7-46d9-9ca0-84e4cac94d4d" Then
                        CType(iHide, BW2Browser.Forms.ControlEventArg).Handled = True
                        iHide.Show = False
                    End If
                    iHide = Nothing
                End If
            End If
        End Sub

        Protected Overrides ReadOnly Property CheckAttachmentSecurity As Boolean
            Get

                ' Returns False unconditionally, so e-mail previews never request the attachment
                ' security check.
                Return False

            End Get
        End Property

        ''' <summary>Shows a print preview for the document.</summary>
        Public Overrides Sub PrintPreview()

            Dim iObject As BusinessItem = Nothing

            Try

                ' If OpenItem returns Nothing, the method exits silently with no message shown.
                iObject = Me.OpenItem(m_id, BusinessItem.OpenStyle.Normal, Nothing)

                If iObject Is Nothing Then Exit Sub

                ' The cast assumes the opened item is an EmailBase; any other type throws
                ' InvalidCastException, which lands in the general Catch below.
                CType(iObject, EmailBase).PrintEmail()

                If Not iObject.IsClosed Then iObject.Close()

            Catch ioEx As BW2SecurityException

                ' Security exceptions are shown but not logged, and the item is not closed on this
                ' path.
                Me.MsgBox(ioEx.Message, "SecurityException", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")

            Catch ioEx As Exception

                Call Portal.Trace.Log(ioEx, Me)
                Call Me.MsgBox(ioEx.Message, "ActionExceptionTitle", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")

                Try

                    ' Close has its own Try because iObject is still Nothing when OpenItem itself
                    ' threw; any error from Close is swallowed.
                    iObject.Close()

                Catch

                Finally

                    iObject = Nothing

                End Try

            End Try

        End Sub

    End Class
End Namespace
