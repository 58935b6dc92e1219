Namespace Forms
    ''' <summary>
    ''' We keep this control here temporarily for backward compatibiliy in exported xti files containing editors.
    ''' It should no longer be referenced in any type and be deleted in a future release.
    ''' </summary>
    <System.ComponentModel.DesignerCategory("ObsoleteControls")> _
    Public Class RuntimeEditorControl
        Inherits Forms.Control

        Public Sub New(ByVal container As Forms.Container)
            MyBase.New(container)

        End Sub


        ''' <summary>Handles when user tries reading layout (design) data specific to this control.</summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            ' Reads the Int32 and string written by OnGetLayoutStream and discards them. Errors
            ' are swallowed so a short or damaged stream does not stop the layout from loading.
            Try
                Reader.ReadInt32()
                Reader.ReadString()

            Catch
            End Try

        End Sub

        ''' <summary>Handles when user tries writing layout data specific to this item type.</summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            ' The literal 1 is an Integer, so this writes the Int32 that OnSetLayoutStream reads
            ' back.
            Writer.Write(1)
            Writer.Write("")
        End Sub

        Public Overrides Property EditItemGUID() As String
            Get
                Return MyBase.EditItemGUID

            End Get

            Set(ByVal Value As String)
                MyBase.EditItemGUID = Value
            End Set
        End Property

    End Class

End Namespace
