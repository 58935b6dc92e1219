Namespace Forms
    Partial Public Class Control

        ''' <summary>
        ''' Adds the IntelliSense entries this control offers; the plain control offers none.
        ''' </summary>
        Public Overridable Sub OnCollectIntelliSenseItems(ByVal ispc As IntelliSensePropertyCollector) Implements IntelliSensePropertyProvider.OnCollectIntelliSenseItems
        End Sub

        ''' <summary>
        ''' Fills MI with the IntelliSense entries of this control (OnCollectIntelliSenseItems) and
        ''' keeps the collector, so a click on one of them is pasted (PasteIntelliSense).
        ''' </summary>
        Protected Sub GetIntelliSenseMenuItems(ByVal MI As Tools.MenuItem)
            ispc = New IntelliSensePropertyCollector(MI, Me)
            OnCollectIntelliSenseItems(ispc)
        End Sub

        ''' <summary>
        ''' Inserts the chosen IntelliSense entry; controls with a text input override it.
        ''' </summary>
        Protected Overridable Sub PasteIntelliSense(ByVal text As String)
        End Sub

    End Class
End Namespace
