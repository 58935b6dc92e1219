' Builds a registry of every concrete Control type found in the assemblies of the startup folder,
' and creates controls from it by name. At construction, each .dll or .exe file that Portal does
' not ignore is loaded, and its types are stored in an array indexed by both short and full name.
' CreateInstance rewrites legacy names first, then looks up the index by full name if the name
' contains a dot and by short name otherwise. It then builds and initialises the control. The
' registry changes only during construction.
Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.IO
Imports OblaTec.BW2Browser.Forms

Namespace Forms
    Public Class Controls
        ''' <summary>
        ''' Growth step for m_Types: the array starts empty, the first Add grows it to 5 slots, and
        ''' the sixth Add grows it to 10.
        ''' </summary>
        Private m_OverHead As Integer = 5 'Start value = Count of Base Controls.
        Private m_Types() As Type = New Type() {}
        ''' <summary>
        ''' Number of registered types; slots in m_Types beyond this count are spare.
        ''' </summary>
        Private m_TypeCount As Integer

        ''' <summary>
        ''' Both maps store the index into m_Types, keyed by short name here and by full name in
        ''' m_FullNames.
        ''' </summary>
        Private m_Names As Hashtable = New Hashtable()
        Private m_FullNames As New Hashtable()
        Private m_ControlFolder As String

        Friend Shared m_PicLocked As System.Drawing.Bitmap

        Friend Sub New(ByVal app As Application)
            m_ControlFolder = app.StartupDllPath
            Initialize()
        End Sub

        Private Sub Initialize()
            Dim dir As System.IO.DirectoryInfo = New DirectoryInfo(m_ControlFolder)
            For Each Item As FileInfo In dir.GetFiles
                ' The suffix test is case-sensitive, so files ending in ".DLL" or ".EXE" are
                ' skipped.
                If Item.FullName.EndsWith(".dll") OrElse Item.FullName.EndsWith(".exe") Then
                    ExtractFile(Item.FullName)
                End If
            Next
        End Sub

        Private Sub ExtractFile(ByVal FileName As String)
            If Portal.IgnoreAssembly(FileName) Then Return
            'Load the library, and copy them to our internal controls collection.
            Dim l As [Assembly]
            ' Files that cannot be loaded as assemblies are skipped without notice.
            Try
                l = [Assembly].LoadFrom(FileName)
            Catch
                Return
            End Try

            Dim t As System.Type
            Dim types() As System.Type
            Try
                types = l.GetTypes
            Catch ex As ReflectionTypeLoadException
                types = ex.Types
            End Try
            For Each t In types
                If t IsNot Nothing AndAlso GetType(Control).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                    ' The short name is the last dot segment, so
                    ' "OblaTec.BW2Browser.Forms.FormHost" gives "FormHost".
                    Dim p() As String = Split(t.FullName, ".")
                    Add(t, l, t.FullName, p(p.GetUpperBound(0)))
                End If
            Next
        End Sub

        Private Sub Add(ByVal t As System.Type, ByVal a As Assembly, ByVal FullName As String, ByVal Name As String)
            ' A type whose short or full name is already registered is ignored, so whichever file
            ' is scanned first keeps that name.
            If m_Names.ContainsKey(Name) OrElse m_FullNames.ContainsKey(FullName) Then Return
            m_TypeCount += 1

            If m_Types.GetUpperBound(0) < m_TypeCount - 1 Then ReDim Preserve m_Types(m_Types.GetUpperBound(0) + m_OverHead)
            m_Types(m_TypeCount - 1) = t
            m_Names.Add(Name, m_TypeCount - 1)
            m_FullNames.Add(FullName, m_TypeCount - 1)
        End Sub

        ''' <summary>
        ''' Returns a new array sized to the count, so an empty registry gives an empty array and
        ''' callers cannot alter the registry through it.
        ''' </summary>
        Public Function GetNames() As String()
            Dim s(m_TypeCount - 1) As String
            For i As Integer = 0 To m_TypeCount - 1
                s(i) = m_Types(i).Name
            Next
            Return s
        End Function

        Public Function GetTypes() As System.Type()
            Dim s(m_TypeCount - 1) As System.Type
            For i As Integer = 0 To m_TypeCount - 1
                s(i) = m_Types(i)
            Next
            Return s
        End Function

        Public Function NameExists(ByVal Name As String) As Boolean
            ' Applies only the namespace rewrites and not the renames that CreateInstance also
            ' makes, so a name that CreateInstance would rename can be reported missing here.
            Name = Replace(Name, ".DordeVia.", ".")
            Name = Replace(Name, ".Browser.", ".BW2Browser.")
            Name = Replace(Name, ".BW2Browser.Design.", ".BW2Browser.Controls.Design.")
            Return m_Names.ContainsKey(Name) OrElse m_FullNames.ContainsKey(Name)
        End Function

        Public Function CreateInstance(ByVal Name As String, ByVal Container As ControlContainer) As Control
            ' An empty name creates nothing and returns Nothing.
            If Not (Name = "") Then
                ' Each replacement matches anywhere in the name, not only whole segments, and they
                ' run in order, so each one sees the result of the one before.
                Name = Replace(Name, "absolute", "OblaTec.BW2BaseSolution")
                Name = Replace(Name, "Kernel", "Forms")

                'Backwards compatible with console:
                If Name = "OblaTec.DordeVia.NewGrid" Then
                    Throw New NotSupportedException("NewGrid identifier is no longer supported")
                End If
                Name = Replace(Name, "NewGrid", "TreeGrid")
                Name = Replace(Name, "ActiveBar", "ToolBar")
                Name = Replace(Name, "RTFControl", "RichTextControl")

                ' These run in order: "OblaTec.DordeVia.Browser.X" becomes "OblaTec.Browser.X"
                ' and then "OblaTec.BW2Browser.X".
                Name = Replace(Name, ".DordeVia.", ".")
                Name = Replace(Name, ".Browser.", ".BW2Browser.")
                Name = Replace(Name, ".BW2Browser.Design.", ".BW2Browser.Controls.Design.")

                Name = Replace(Name, "OblaTec.ImageControl", "OblaTec.BW2Browser.Controls.ImageControl")

                Name = Replace(Name, "OblaTec.BW2Browser.Controls.Pivot", "Nortavex.Controls.Pivot")


                Dim n As Integer
                ' A dotted name must match a full name exactly, e.g.
                ' "OblaTec.BW2Browser.Forms.FormHost", while a plain name such as "FormHost"
                ' matches a short name. An unknown name throws NotImplementedException.
                If InStr(Name, ".") > 0 Then
                    If Not m_FullNames.ContainsKey(Name) Then
                        Throw New System.NotImplementedException("Control not found: " & Name)
                    End If
                    n = CInt(m_FullNames.Item(Name))
                Else
                    If Not m_Names.ContainsKey(Name) Then
                        Throw New System.NotImplementedException("Control not found: " & Name)

                    End If
                    n = CInt(m_Names.Item(Name))
                End If

                Dim ctrl As Control
                Try
                    ' The three host types are built through their own two-argument constructors.
                    ' Every other type needs a public constructor taking just the container,
                    ' called through reflection.
                    If Me.m_Types(n).ToString.EndsWith("Forms.FormHost") Then
                        ctrl = New FormHost(Container, Nothing)
                        'control is added, so no need to to Container.AddControl(this)
                    ElseIf Me.m_Types(n).ToString.EndsWith("Forms.DashBoardHost") Then
                        ctrl = New DashBoardHost(Container, Nothing)
                        'control is added, so no need to to Container.AddControl(this)
                    ElseIf Me.m_Types(n).ToString.EndsWith("Forms.DashHost") Then
                        ctrl = New DashHost(Container, Nothing)
                        'control is added, so no need to to Container.AddControl(this)
                    Else
                        ctrl = CType(Activator.CreateInstance(m_Types(n), New Object() {Container}), Control)
                    End If
                Catch ex As TargetInvocationException
                    Try
                        Container.App.Portal.Trace.BW2Trace(ex.InnerException, Me)
                    Catch
                    End Try
                    Throw
                End Try
                ' Init runs first, so OriginalSize is taken from the preferred size of the
                ' initialised control.
                ctrl.Init()
                ctrl.OriginalSize = ctrl.GetPreferredSize()
                Return ctrl
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike the container overload, this one has no empty-name shortcut, no NewGrid refusal
        ''' and no Pivot mapping, and it also renames ToolBar to SimpleToolBar. It attaches the
        ''' control to Parent before Init and leaves OriginalSize unset.
        ''' </summary>
        Public Function CreateInstance(ByVal Name As String, ByVal Parent As Control) As Control
            ' This overload maps "absolute" to "OblaTec.DordeVia", which the ".DordeVia." removal
            ' then drops: "absolute.X" becomes "OblaTec.X".
            Name = Replace(Name, "absolute", "OblaTec.DordeVia")
            Name = Replace(Name, "Kernel", "Forms")
            Name = Replace(Name, "ActiveBar", "ToolBar")
            Name = Replace(Name, "RTFControl", "RichTextControl")
            ' This runs after the ActiveBar rename, so "ActiveBar" ends up as "SimpleToolBar".
            Name = Replace(Name, "ToolBar", "SimpleToolBar")

            Name = Replace(Name, ".DordeVia.", ".")
            Name = Replace(Name, ".Browser.", ".BW2Browser.")
            Name = Replace(Name, ".BW2Browser.Design.", ".BW2Browser.Controls.Design.")

            Name = Replace(Name, "OblaTec.ImageControl", "OblaTec.BW2Browser.Controls.ImageControl")

            Dim n As Integer
            If InStr(Name, ".") > 0 Then
                If Not m_FullNames.ContainsKey(Name) Then
                    Throw New System.NotImplementedException("Control not found: " & Name)
                End If
                n = CInt(m_FullNames.Item(Name))
            Else
                If Not m_Names.ContainsKey(Name) Then
                    Throw New System.NotImplementedException("Control not found: " & Name)
                End If
                n = CInt(m_Names.Item(Name))
            End If

            Dim ctrl As Control
            If Me.m_Types(n).ToString.EndsWith("Forms.FormHost") Then
                ctrl = New FormHost(Parent.Container, Nothing)
                'control is added, so no need to to Container.AddControl(this)
            ElseIf Me.m_Types(n).ToString.EndsWith("Forms.DashBoardHost") Then
                ctrl = New DashBoardHost(Parent.Container, Nothing)
                'control is added, so no need to to Container.AddControl(this)
            ElseIf Me.m_Types(n).ToString.EndsWith("Forms.DashHost") Then
                ctrl = New DashHost(Parent.Container, Nothing)
                'control is added, so no need to to Container.AddControl(this)
            Else
                ' The control is constructed with the parent's container, not with the parent
                ' itself.
                ctrl = CType(Activator.CreateInstance(m_Types(n), New Object() {Parent.Container}), Control)
            End If
            Parent.AddChildControl(ctrl)
            ctrl.Init()
            Return ctrl
        End Function

    End Class
End Namespace
