' Answers assembly-resolve requests by mapping two simple assembly names onto assemblies already
' loaded, logging each redirection.
Imports OblaTec.BW2Global.Portal.Entities
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports System.Windows.Forms
Imports System.Web
Imports System.Reflection

Partial Public Class Portal
    Implements IDisposable

#Region " VARIABLES "

#Region " MODULE VARIABLES "


#End Region

#End Region

#Region " EVENTS "

    ''' <summary>
    ''' Compares only the simple name parsed from args.Name, so any version, culture or key token
    ''' requested under these names gets the same loaded assembly.
    ''' </summary>
    Private Function ResolveSolutionImportDllDependencies(sender As Object, args As ResolveEventArgs) As Assembly
        Dim assemblyName As AssemblyName = New AssemblyName(args.Name)
        If assemblyName.Name = "GaldaNix" Then
            Trace.Log($"Redirecting request for dependency {args.Name} to {Me.GetType().Assembly.FullName}", Nothing)
            Return Me.GetType().Assembly
        ElseIf assemblyName.Name = "BW2Global" Then
            Trace.Log($"Redirecting request for dependency {args.Name} to {GetType(BW2GlobalModule).Assembly.FullName}", Nothing)
            Return GetType(BW2GlobalModule).Assembly
        Else
            ' Any other name is left unresolved by this handler.
            Return Nothing
        End If
    End Function

#End Region

End Class
