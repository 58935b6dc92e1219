' Binds an HTML editor control to one named property of the container's business item, whose
' ReadOnly flag it copies. The caption comes from GetCaptionByKey on the caption key, falling back
' to the property name as the key. Layout is saved and restored as a binary stream of version,
' caption key, caption width and property name, always in that order. For export the control
' writes a single BW2HTMLEditor XML element.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Web

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms

Namespace Controls

    <System.ComponentModel.DesignerCategory("ObsoleteControls")> Public Class HTMLEditorControl
        Inherits WindowsWrapperControl
        Implements IPropertyControl

        Private m_CaptionKey As String = ""
        Private m_CaptionWidth As Integer = 90
        Private m_CurrentCaption As String = ""
        ''' <summary>
        ''' The business property this control is bound to; it is set only through PropertyName and
        ''' released on dispose.
        ''' </summary>
        Private WithEvents m_Prop As BusinessProperty
        Private m_PropName As String
        Private m_FileVersion As Integer
        Private m_TempFileName As String
        Private m_EditSessionGuid As String = System.Guid.NewGuid.ToString

        Public Sub New(ByVal c As ControlContainer)
            MyBase.New(c)
            EditItemGUID = "3f2de2e7-e04c-4682-a87b-de42d4f22caa"
        End Sub

        Protected Overrides Sub OnDispose()

            ' The property reference is dropped before the base class tears down.
            Me.m_Prop = Nothing
            MyBase.OnDispose()

        End Sub


        Public Property CaptionKey As String Implements IPropertyControl.CaptionKey
            Get
                Return Me.m_CaptionKey
            End Get
            Set(ByVal Value As String)
                Me.m_CaptionKey = Value
                ' If the key resolves to an empty caption, the property name is tried as a key
                ' instead, e.g. an empty key with property "Subject" yields
                ' GetCaptionByKey("Subject").
                Dim s As String = GetCaptionByKey(Me.m_CaptionKey)
                If s = "" AndAlso Not Me.m_PropName = "" Then
                    s = GetCaptionByKey(Me.m_PropName)
                End If
                Me.CurrentCaption = s
            End Set
        End Property

        Public Property PropertyName As String Implements IPropertyControl.PropertyName
            Get
                Return Me.m_PropName
            End Get
            Set(ByVal Value As String)

                ' Remove reference to the old property, if we had one
                If Not Me.m_Prop Is Nothing Then
                    Me.m_Prop = Nothing
                End If

                Me.m_PropName = Value
                ' The property is looked up by name on every assignment, so the container's
                ' business item must already be available when this runs.
                Me.m_Prop = Container.BusinessItem.Properties.Item(Me.m_PropName)
                Me.ReadOnly = Me.m_Prop.ReadOnly

                ' Assigning CaptionKey to itself re-runs caption resolution so the fallback can
                ' use the new property name, but only once the control has been shown.
                If NotYetVisible = False Then
                    Me.CaptionKey = Me.CaptionKey
                End If

            End Set
        End Property

        Public ReadOnly Property ConfiguredPropertyName As String Implements IPropertyControl.ConfiguredPropertyName
            Get
                Return Me.PropertyName
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property GetDefaultSize As Size
            Get
                Return New System.Drawing.Size(200, 200)
            End Get
        End Property


        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)

            ' Fields must be read in the order OnGetLayoutStream writes them. Any read failure is
            ' swallowed, so an empty stream for a new control keeps the defaults, and fields read
            ' before a failure keep their loaded values.
            Try

                Me.m_FileVersion = Reader.ReadInt32
                Me.m_CaptionKey = Reader.ReadString
                Me.m_CaptionWidth = Reader.ReadInt32
                ' Assigned through the setter, not the field, so the property is looked up and
                ' ReadOnly is applied.
                Me.PropertyName = Reader.ReadString

            Catch Ex As Exception
                ' when loading a newly created control, reader.EndOfStream is not supported
            End Try

        End Sub

        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            ' The reader stores this number but does not branch on it.
            Writer.Write(1) ' File Version
            ' Appending "" turns Nothing into an empty string, because BinaryWriter.Write(String)
            ' rejects a null string.
            Writer.Write(Me.m_CaptionKey & "")
            Writer.Write(Me.m_CaptionWidth)
            Writer.Write(Me.m_PropName & "")
        End Sub

        Protected Overrides Sub OnExportLayout(ByVal tw As System.Xml.XmlTextWriter, ByVal Context As BusinessObjects.ExportContext)
            ' Without an export context nothing is written, not even the element.
            If Context Is Nothing Then Exit Sub
            tw.WriteStartElement("BW2HTMLEditor")
            WriteControlAttributes(tw, Context)
            If Me.ReadOnly Then
                tw.WriteAttributeString("ReadOnly", "1")
            End If
            ' A full-width attribute is added only when no layout hint is set.
            If LayoutHint = "" Then
                tw.WriteAttributeString("Width", "100%")
            End If
            tw.WriteEndElement()
        End Sub

        Public ReadOnly Property AutoDrawCaption As Boolean Implements IPropertyControl.AutoDrawCaption
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Changing the width re-lays out and repaints the control.
        ''' </summary>
        Public Property CaptionWidth As Integer Implements IPropertyControl.CaptionWidth
            Get
                CaptionWidth = m_CaptionWidth
            End Get
            Set(ByVal Value As Integer)
                m_CaptionWidth = Value
                ResizeControl()
                Refresh()
            End Set
        End Property

        Public Overloads Property CurrentCaption As String Implements IPropertyControl.CurrentCaption
            Get
                CurrentCaption = m_CurrentCaption
            End Get
            Set(ByVal Value As String)
                m_CurrentCaption = Value
                Refresh()
            End Set
        End Property
    End Class


End Namespace
