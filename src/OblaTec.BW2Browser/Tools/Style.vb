' Holds the display settings for one stylesheet rule: the selector split into tag and class, a
' font the style owns, colour, alignment, and bullet and indent settings. Equality and hashing use
' only font name, size, bold, italic, underline, colour and text alignment, so two rules that look
' the same compare equal whatever their selectors.
Namespace Tools

    Public Class Style

#Region "Private Declarations"

        Private m_Name As String = ""
        Private m_TagName As String = ""
        Private m_ClassName As String = ""
        Private m_font As Font = Nothing

#End Region

#Region "Properties"

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property TagName() As String
            Get
                Return m_TagName
            End Get
        End Property

        Public ReadOnly Property ClassName() As String
            Get
                Return m_ClassName
            End Get
        End Property

        Public Property [Font]() As Font
            Get
                Return m_font
            End Get
            Set(ByVal Value As Font)
                ' The setter builds a new Font from the given font's name, size and style instead
                ' of storing it, so the style owns its font; a Nothing value throws here.
                SetFont(Value.Name, Value.Size, Value.Style)
            End Set
        End Property
        Public BulletIndent As String = "outside"
        Public TextAlign As HorizontalAlignment = HorizontalAlignment.Left
        Public TextIndent As Integer = 0
        Public Color As Color = System.Drawing.Color.Black
        Public BackColor As Color
#End Region

#Region "Constructors"


        Public Sub New()

        End Sub

        ''' <summary>
        ''' Splits at the first dot: "p.note" gives tag "p" and class "note", ".note" gives an empty
        ''' tag, and "p" gives no class.
        ''' </summary>
        Public Sub New(ByVal name As String)

            Me.New()

            m_Name = name

            If m_Name <> "" Then

                If m_Name.IndexOf(".") > -1 Then

                    m_TagName = m_Name.Substring(0, m_Name.IndexOf("."))
                    m_ClassName = m_Name.Substring(m_Name.IndexOf(".") + 1)

                Else

                    m_TagName = m_Name
                    m_ClassName = ""

                End If

            End If

        End Sub

#End Region

#Region "Public Method"

        Public Sub SetFont(ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle)

            ' The previous font is disposed, so a Font taken earlier from the Font property must
            ' not be used after the font is replaced.
            If Not m_font Is Nothing Then m_font.Dispose()

            m_font = New Font(FontName, FontSize, FontStyle)

        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean

            Try
                ' A non-Style argument makes the cast throw and returns False. Nothing casts to
                ' Nothing, which the operator also treats as unequal.
                Return CType(obj, Style) = Me
            Catch objException As Exception
                Return False
            End Try

        End Function

        Public Overrides Function GetHashCode() As Integer

            ' The hash is built from the same fields the = operator compares, with the style
            ' masked to bold, italic and underline, so styles that compare equal get equal hashes.
            Dim hash As Integer = Color.GetHashCode() Xor TextAlign.GetHashCode()
            If Not m_font Is Nothing Then
                hash = hash Xor m_font.Name.GetHashCode() Xor m_font.Size.GetHashCode() Xor _
                    (m_font.Style And (FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline)).GetHashCode()
            End If
            Return hash

        End Function

#End Region

#Region "Operators Overload"

        Public Shared Operator =(ByVal s1 As Style, ByVal s2 As Style) As Boolean
            ' Nothing on either side is never equal, not even Nothing compared with Nothing.
            If s1 Is Nothing OrElse s2 Is Nothing Then Return False
            With s1
                If .m_font.Name = s2.m_font.Name AndAlso _
                    .m_font.Size = s2.m_font.Size AndAlso _
                    .m_font.Underline = s2.m_font.Underline AndAlso _
                    .m_font.Bold = s2.m_font.Bold AndAlso _
                    .m_font.Italic = s2.m_font.Italic AndAlso _
                    .Color = s2.Color AndAlso _
                    .TextAlign = s2.TextAlign _
                    Then
                    Return True
                Else
                    Return False
                End If
            End With
        End Operator

        Public Shared Operator <>(ByVal s1 As Style, ByVal s2 As Style) As Boolean
            Return Not (s1 = s2)
        End Operator


#End Region

    End Class

End Namespace
