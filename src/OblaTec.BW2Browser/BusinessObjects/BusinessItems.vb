' Loads every .dll and .exe in the application's startup folder by reflection, indexes their
' types, and serves as the registry through which business items are resolved, compiled from
' per-object source patches, instantiated and tracked while open. Extraction runs from the
' constructor through Initialize, ExtractFolder, ExtractFile and Add. It fills m_typenames with
' all loaded types, and m_FullNames, m_Types and m_TypeDominance with business item classes keyed
' by lowercase full name. The lookups and CreateInstance read those tables afterwards, but a patch
' compiled for an object ID and cached in m_specClasses takes priority over the configured class.
' Created items sit in m_HT and, once they have an ID, in m_idHT, under a lock on the Application,
' until their Closed event removes them.
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports System.IO
Imports OblaTec.BW2Global

Namespace BusinessObjects
    Public Class BusinessItems

#Region " Globals "

        ''' <summary>
        ''' Determines if the portal is running in 64 or 32 bit architecture.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Is64BitComputer() As Boolean
            ' This reflects the bitness of the running process rather than the machine. A 32-bit
            ' process on 64-bit Windows gets a 4-byte IntPtr and returns False.
            Return Marshal.SizeOf(GetType(System.IntPtr)) = 8
        End Function

        Dim m_ItemFolders As String() = {System.Windows.Forms.Application.StartupPath}
        ''' <summary>
        ''' This is the growth step for m_Types and m_TypeDominance. Add enlarges them by this many
        ''' slots at a time instead of one per registered class.
        ''' </summary>
        Dim m_OverHead As Integer = 5

        ''' <summary>
        ''' Maps a lowercased full class name to its slot in m_Types and m_TypeDominance. Its key
        ''' count is the number of distinct business item classes, while m_TypeCount counts slots in
        ''' use.
        ''' </summary>
        Dim m_FullNames As New Hashtable
        ''' <summary>
        ''' Holds the dominance of each class in m_Types at the same index. Add compares it when a
        ''' second assembly supplies a class with the same full name.
        ''' </summary>
        Dim m_TypeDominance() As Integer = {}
        Dim m_Types() As Type = {}
        ''' <summary>
        ''' Holds every loaded type with a non-null FullName, not only business items, keyed
        ''' case-insensitively. A later assembly defining the same full name overwrites the earlier
        ''' entry.
        ''' </summary>
        Dim m_typenames As IDictionary(Of String, Type) = New Dictionary(Of String, Type)(StringComparer.InvariantCultureIgnoreCase)
        Dim m_TypeCount As Integer
#End Region

#Region " Hashtable with all opened BusinessItems "
        ''' <summary>
        ''' Holds every open non-login BusinessItem, keyed by the item itself. Count and GetItems
        ''' read it, and entries leave only through ItemCloseHandler.
        ''' </summary>
        Friend m_HT As New Hashtable
        ''' <summary>
        ''' Maps an item ID to an ArrayList of open items with that ID. The same record can be open
        ''' in several items at once, so each ID keeps a list.
        ''' </summary>
        Dim m_idHT As New Hashtable

        Private m_App As Application
        ''' <summary>
        ''' Maps an object ID either to one compiled Type or to a Hashtable from base type to
        ''' compiled Type. The Hashtable form appears once GetPatchedType has been used for that ID,
        ''' and SpecClass reads both forms.
        ''' </summary>
        Friend m_specClasses As New Hashtable


        Friend Sub New(ByVal App As Application)
            m_App = App
            'register a new Assembly path

            Try
                ' Adds the architecture subfolder (x86 or x64) under the startup DLL path as a
                ' private probing path, so dependencies loaded later resolve to the matching
                ' bitness. Any failure here is ignored and startup continues.
                Dim Path As String = "x86"
                If Is64BitComputer() Then Path = "x64"

                Dim domainsetup As AppDomainSetup

                domainsetup = AppDomain.CurrentDomain.SetupInformation
                AppDomain.CurrentDomain.AppendPrivatePath(App.StartupDllPath & "\" & Path)
            Catch
            End Try

            ' The type tables are filled before the constructor returns, so every lookup method
            ' works on a fully extracted set.
            Initialize()
        End Sub
#End Region

#Region " Load assemblies and extract solution items"

        Private Sub Initialize()
            ' Only the top level of this folder is scanned, and every file found there gets
            ' dominance 2.
            ExtractFolder(m_App.StartupDllPath)
        End Sub

        Private Sub ExtractFolder(ByVal Path As String)
            Dim Sev_Error As Boolean = False
            ' The log is created in the scanned folder itself and overwritten on each start,
            ' because the append argument is False.
            Dim StrW As New StreamWriter(Path & "\assembly_extract.log", False)

            Try
                Dim fi As FileInfo
                Dim files() As FileInfo
                Dim DirInf As DirectoryInfo
                Try
                    DirInf = New DirectoryInfo(Path)
                Catch
                    ' If the path cannot be wrapped, the scan is skipped. The Finally block still
                    ' closes the log and checks the error flag.
                    Return
                End Try

                files = DirInf.GetFiles
                For Each fi In files
                    ' The extension test is case-sensitive, so a file ending in ".DLL" is not
                    ' loaded.
                    If fi.FullName.EndsWith(".dll") OrElse fi.FullName.EndsWith(".exe") Then
                        StrW.WriteLine("Extracting file " + fi.FullName)
                        ' The flag accumulates with Or, so a single failing assembly marks the
                        ' whole scan as failed while the remaining files are still processed.
                        Sev_Error = Sev_Error Or ExtractFile(fi.FullName, 2, StrW)
                    End If
                Next
            Finally
                StrW.Close()
                If (Sev_Error = True) Then

                    ' An interactive user can choose to continue despite load errors, and Cancel
                    ' ends the process with exit code 1. Without a user, the error surfaces as a
                    ' BW2Exception to the caller of the constructor.
                    If App.Interactive Then
                        If MsgBox("Error while loading assembly files. Please check your '" & Path & "\" & "assembly_extract.log' file for details." + vbCrLf &
                                  "Do you want to start up anyway?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then
                            Environment.Exit(1)
                        End If
                    Else
                        Throw New BW2Exception("Error while loading assembly files. Please check your '" & Path & "\" & "assembly_extract.log' file for details.")
                    End If

                End If

            End Try

        End Sub

#End Region

#Region " Methods to get Classes "
        Public Function [GetType](ByVal name As String) As Type
            Dim foundType As Type = Nothing

            ' Returns Nothing for an unknown name instead of throwing, and the match ignores case.
            m_typenames.TryGetValue(name, foundType)

            Return foundType
        End Function

        Public Function GetTypes() As Type()
            ' Sizing the array to Count - 1 gives an empty array when no types were loaded.
            Dim ret(m_typenames.Count - 1) As Type
            m_typenames.Values.CopyTo(ret, 0)
            Return ret
        End Function


        Public Function GetTypes(ByVal cond As Predicate(Of Type)) As Type()
            ' The result is allocated at full size, filled with the matches, then trimmed. With no
            ' match, idx stays 0 and the array is trimmed to bound -1, which is empty.
            Dim ret(m_typenames.Count - 1) As Type
            Dim idx As Integer

            For Each kvp As KeyValuePair(Of String, Type) In m_typenames
                Dim t As Type = kvp.Value
                If cond.Invoke(t) Then
                    ret(idx) = t
                    idx += 1
                End If
            Next

            ReDim Preserve ret(idx - 1)
            Return ret
        End Function



#End Region

        Public Function GetAssemblyFileNames() As String()
            ' Keys of m_AssembyHashCodes are Assembly objects, as stored by ExtractFile, so each
            ' entry yields one file path. CompileCode passes these paths as references.
            Dim ret(App.m_AssembyHashCodes.Count - 1) As String
            Dim idx As Integer
            Dim de As DictionaryEntry
            For Each de In App.m_AssembyHashCodes
                Dim fileName As String

                fileName = CType(de.Key, Assembly).CodeBase
                fileName = Replace(fileName, "file:///", "")

                ret(idx) = fileName
                idx += 1
            Next

            Return ret
        End Function

        ''' <summary>
        ''' Returns True when the file could not be loaded or its types could not be processed, and
        ''' also when only some types loaded. It returns False for ignored files and clean loads,
        ''' and ExtractFolder ORs this result into its error flag.
        ''' </summary>
        Friend Function ExtractFile(ByVal FileName As String, ByVal TypeDominance As Integer, Optional ByVal logstr As StreamWriter = Nothing) As Boolean
            If Portal.IgnoreAssembly(FileName) Then
                If Not logstr Is Nothing Then
                    logstr.WriteLine("Ignoring " & FileName)
                End If
                Return False
            End If

            Dim CurrentAssembly As Assembly
            Dim Hash As Byte()
            Dim LoaderException As Boolean = False

            Try

                ' A file whose name ends with this suffix is not loaded again from disk. The
                ' already executing assembly stands in for it, so its types are registered from
                ' the running copy.
                If FileName.EndsWith("galdanix.dll", StringComparison.InvariantCultureIgnoreCase) Then
                    CurrentAssembly = Assembly.GetExecutingAssembly
                Else
                    CurrentAssembly = Assembly.LoadFrom(FileName)
                End If
            Catch ex As System.Exception
                If Not logstr Is Nothing Then
                    logstr.WriteLine("...failed: " + ex.GetType.Name + ": " + ex.Message)
                End If
                Return True
            End Try
            Hash = FileManager.GetFileHash(FileName)
            ' The file hash is recorded per loaded assembly. These keys later supply the reference
            ' paths for compiled patches.
            App.m_AssembyHashCodes(CurrentAssembly) = Hash


            Dim CurrentTypes As Type()
            Dim Exceptions As Exception()


            Try
                CurrentTypes = CurrentAssembly.GetTypes()
            Catch lex As ReflectionTypeLoadException
                If Not logstr Is Nothing Then
                    logstr.WriteLine(FileName + ": " + lex.Message + " -> while reading " + CStr(lex.Types.Length) + " in " + FileName + vbCrLf + lex.StackTrace)
                End If
                ' On a partial load, the types that did load are still registered, with null
                ' entries for the ones that failed. The method then returns True through
                ' LoaderException.
                CurrentTypes = lex.Types
                Exceptions = lex.LoaderExceptions
                LoaderException = True

                Try
                    If Not logstr Is Nothing AndAlso Not Exceptions Is Nothing Then
                        For i As Integer = 0 To Exceptions.GetUpperBound(0)
                            If Not Exceptions(i) Is Nothing Then
                                Try
                                    logstr.WriteLine(Exceptions(i).Message)
                                    logstr.WriteLine(Exceptions(i).StackTrace)
                                Catch
                                End Try
                            End If
                        Next
                    End If
                Catch
                End Try

            Catch ex As Exception When Not TypeOf ex Is BW2Exception
                logstr.WriteLine(ex.Message)
                logstr.WriteLine(ex.StackTrace)
                Return True
            End Try

            If Not CurrentTypes Is Nothing Then
                Try
                    Dim BT As Type = GetType(BusinessItem)
                    Dim BT2 As Type = GetType(BusinessItemExtender)
                    For I As Integer = 0 To CurrentTypes.GetUpperBound(0)
                        Dim t As Type = CurrentTypes(I)
                        ' Null entries come from a partial load. Types without a FullName, such as
                        ' open generic parameters, cannot be keyed and are skipped.
                        If Not t Is Nothing AndAlso Not t.FullName Is Nothing Then
                            m_typenames(t.FullName) = t
                            ' Connection types are found by interface name, and the first type
                            ' registered under a full name keeps its place.
                            If Not t.GetInterface("OblaTec.BW2Browser.Transport.Connection") Is Nothing Then
                                If Not App.ConnectionTypes.ContainsKey(t.FullName) Then
                                    If Not logstr Is Nothing Then
                                        logstr.WriteLine("  ConnectionType: " + t.FullName)
                                    End If
                                    App.ConnectionTypes.Add(t.FullName, t)
                                End If
                            End If
                            ' Business item classes whose full name ends in ".loginitem" are left
                            ' out of the class table, so they are never resolved by name.
                            If BT.IsAssignableFrom(t) AndAlso Not t.FullName.EndsWith(".loginitem", StringComparison.InvariantCultureIgnoreCase) Then

                                ' The last dot-separated segment becomes the short name. For
                                ' example, "a.b.Customer" gives "Customer".
                                Dim TypeShortName() As String = t.FullName.Split(".".ToCharArray)
                                If Not logstr Is Nothing Then
                                    logstr.WriteLine("  BusinessItem: " + t.FullName)
                                End If
                                Add(t, CurrentAssembly, t.FullName, TypeShortName(TypeShortName.GetUpperBound(0)), TypeDominance)
                            End If
                            If BT2.IsAssignableFrom(t) Then
                                If Not logstr Is Nothing Then
                                    logstr.WriteLine("  ++ BusinessItemExtender: " + t.FullName)
                                    Try
                                        ' This branch runs only while a log writer is supplied.
                                        ' For a non-abstract extender with a static constructor,
                                        ' an instance is created and disposed at once, which runs
                                        ' the static constructor first. Any failure is ignored.
                                        If t.GetConstructors(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Length > 0 AndAlso Not t.IsAbstract Then
                                            DirectCast(Activator.CreateInstance(t), BusinessItemExtender).Dispose()
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If

                            Dim IT As Type = GetType(Nortavex.IStartup)
                            ' Each concrete implementer of IStartup is instantiated, initialised
                            ' and disposed once per extraction of its assembly. An exception here
                            ' aborts processing of the remaining types in that assembly through
                            ' the outer Catch.
                            If Not IT.Equals(t) AndAlso Not t.IsAbstract AndAlso IT.IsAssignableFrom(t) Then
                                Dim s As Nortavex.IStartup = DirectCast(Activator.CreateInstance(t), Nortavex.IStartup)
                                s.Init()
                                s.Dispose()
                            End If
                        End If

                    Next
                Catch ex As Exception
                    logstr.WriteLine(ex.Message)
                    logstr.WriteLine(ex.StackTrace)
                    Return True
                End Try
            End If

            Return LoaderException
        End Function

        Private Sub Add(ByVal t As Type, ByVal a As Assembly, ByVal FullName As String, ByVal Name As String, ByVal TypeDominance As Integer)
            ' Keys are lowercased with the invariant culture, so lookups must lowercase the same
            ' way, as GetObjectType and CreateInstance do.
            FullName = FullName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Name = Name.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            Dim Idx As Integer = -1
            Dim NewType As Boolean

            If m_FullNames.ContainsKey(FullName) Then
                Idx = CInt(m_FullNames(FullName))

                ' When a class name is already registered, the existing entry is kept only if its
                ' dominance is strictly higher. With an equal dominance of 2 from two folder
                ' files, the later file replaces the earlier one in its existing slot.
                If m_TypeDominance(Idx) > TypeDominance Then
                    Exit Sub
                End If
                Console.WriteLine("Ignoring BO class " + FullName + "  as " + Name)
            End If

            If m_FullNames.ContainsKey(FullName) Then
                m_FullNames.Remove(FullName)
            End If


            If Idx < 0 Then
                ' For example, on the first Add, m_Types has upper bound -1, which is below a
                ' count of 0. It grows to bound 4, and m_TypeDominance is then sized from that new
                ' bound, so it is always at least as large as m_Types.
                If m_Types.GetUpperBound(0) < m_TypeCount Then
                    ReDim Preserve m_Types(m_Types.GetUpperBound(0) + m_OverHead)
                    ReDim Preserve m_TypeDominance(m_Types.GetUpperBound(0) + m_OverHead)
                End If
                Idx = m_TypeCount
                NewType = True
            End If


            m_TypeDominance(Idx) = TypeDominance
            m_Types(Idx) = t

            ' A replaced class reuses its old index, so m_TypeCount only increases for names that
            ' were new.
            m_FullNames.Add(FullName, Idx)

            If NewType Then
                m_TypeCount += 1
            End If

        End Sub

        Public Function GetClassNames() As String()
            ' Returns the lowercased registered names sorted ordinally, and an empty array when
            ' nothing is registered.
            Dim cls(m_FullNames.Count - 1) As String

            Dim de As DictionaryEntry
            Dim I As Integer
            For Each de In m_FullNames
                cls(I) = CStr(de.Key)
                I += 1
            Next

            Array.Sort(cls)

            Return cls
        End Function

        Public Shared Function IsNonAbstract(ByVal t As System.Type) As Boolean
            Return t.IsAbstract = False
        End Function

        Public Function IsSystemSolutionItem(ByVal t As Type) As Boolean
            ' A type counts as a system solution item only when it is concrete and its full name
            ' starts, ignoring case, with one of four fixed namespace prefixes.
            If Not t.IsAbstract Then
                If t.FullName.StartsWith("oblatec.bw2browser.", StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                ElseIf t.FullName.StartsWith("nortavex.workflows.", StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                ElseIf t.FullName.StartsWith("nortavex.galdanix.", StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                ElseIf t.FullName.StartsWith("nortavex.fulltextsearch.", StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Function GetClassNames(ByVal cond As Predicate(Of Type)) As String()
            Dim cls(m_FullNames.Count - 1) As String
            Dim idx As Integer
            Dim de As DictionaryEntry
            For Each de In m_FullNames
                ' The predicate sees the resolved Type for each name. The result is trimmed to the
                ' matches and sorted, so it is empty when nothing matches.
                If cond.Invoke(m_Types(CInt(de.Value))) Then
                    cls(idx) = CStr(de.Key)
                    idx += 1
                End If
            Next
            ReDim Preserve cls(idx - 1)
            Array.Sort(cls)

            Return cls
        End Function


        ''' <summary>
        ''' An empty name means the base BusinessItem. The rewrites run in order, e.g.
        ''' "oblatec.browser.design.x" becomes "oblatec.bw2browser.design.x" and then
        ''' "oblatec.bw2browser.controls.design.x".
        ''' </summary>
        Public Function GetObjectType(ByVal TypeName As String) As Type
            ' The base class name is lowercased so it matches the key Add stored for it.
            If TypeName = "" Then
                TypeName = "OblaTec.Bw2Browser.BusinessObjects.BusinessItem"
            End If
            TypeName = TypeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            TypeName = Replace(TypeName, "oblatec.systemsolution.", "oblatec.bw2browser.systemsolution.")
            TypeName = Replace(TypeName, ".businesswideweb.", ".")
            TypeName = Replace(TypeName, ".browser.", ".bw2browser.")
            TypeName = Replace(TypeName, ".bw2browser.design.", ".bw2browser.controls.design.")


            Dim ObjectTypeID As Integer
            If m_FullNames.ContainsKey(TypeName) Then
                ObjectTypeID = CInt(m_FullNames(TypeName))
            Else
                'We don't have found this Class

                If Not TypeName.StartsWith("oblatec.bw2browser.systemsolution.") AndAlso
                            Not TypeName.StartsWith("oblatec.systemsolution.") AndAlso
                            TypeName <> "businessitem" Then

                    ' Unknown names outside the system-solution prefixes and the bare
                    ' "businessitem" degrade to the base class with a trace entry. Those reserved
                    ' names throw instead, so a missing system class fails loudly.
                    App.Portal.Trace.Log("BusinessItem class is unknown, using default BusinessItem. Missing class: " + TypeName, Nothing)
                    Return GetType(BusinessItem)
                Else
                    Throw New System.Exception("this BusinessItem-Class doesn't exist: " + TypeName)
                End If
            End If

            Return m_Types(ObjectTypeID)
        End Function

        Public Function GetObjectType(ByVal BOID As Long) As Type
            ' A non-empty patch text for this object ID overrides the configured class. The
            ' compiled type is cached and reused until the patch becomes empty, which clears the
            ' cache entry.
            Dim Patch As String = m_App.Portal.OverrideCache.GetPatch(BOID)
            If Patch <> "" Then
                If SpecClass(BOID) Is Nothing Then
                    Try
                        ' Compiling against BusinessItem returns the first exported class derived
                        ' from it. On any compile failure the entry is dropped, and the configured
                        ' class is used instead.
                        m_specClasses(BOID) = CompileCode(Patch, GetType(BusinessItem))
                    Catch ex As System.Exception
                        m_App.Portal.Trace.Log(ex, Me)
                        m_specClasses.Remove(BOID)
                    End Try
                End If
            Else
                m_specClasses.Remove(BOID)
            End If

            If Not SpecClass(BOID) Is Nothing Then
                Return SpecClass(BOID)
            End If

            ' Without a patch, the configured browser class name goes through the name-based
            ' overload, including its rewrites and its fallback or throw rules.
            Return GetObjectType(App.Portal.ConfigurationInfo.BusinessObjectInfos(BOID).BrowserClass)
        End Function

        Public Class CompileInfo
            Public CompilerResults As CompilerResults = Nothing
            ''' <summary>
            ''' When set to False, CompileCode returns the first exported type without checking the
            ''' base class and without calling DynamicTrustAssembly.
            ''' </summary>
            Public CheckEntryPoint As Boolean = True
        End Class

        Public Function CompileCode(ByVal code As String, ByVal baseclass As Type, Optional ByVal Info As CompileInfo = Nothing) As Type
            Dim ep As String = ""
            Try

                Dim cp As New VBCodeProvider
                Dim loParameters As New CompilerParameters

                loParameters.ReferencedAssemblies.Add("System.dll")
                loParameters.ReferencedAssemblies.Add("System.Drawing.dll")
                loParameters.ReferencedAssemblies.Add("System.Windows.Forms.dll")
                loParameters.ReferencedAssemblies.Add("System.Web.dll")
                loParameters.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
                ' The assembly is written to disk rather than kept only in memory, and it
                ' references every extracted assembly so patch code can use their types.
                loParameters.GenerateInMemory = False
                loParameters.ReferencedAssemblies.AddRange(Me.GetAssemblyFileNames())
                Dim sourcecode As String = code
                Dim r As CompilerResults = cp.CompileAssemblyFromSource(loParameters, sourcecode)
                If Not Info Is Nothing Then
                    Info.CompilerResults = r
                End If
                If r.Errors.HasErrors Then
                    ' This exception and any other raised inside the Try are rewrapped by the
                    ' Catch below with ep as the message, which is still empty at that point. The
                    ' compiler detail stays in the inner exception, and the full error list in
                    ' Info.CompilerResults.
                    Throw New BW2Exception("Error: " + r.Errors(0).ErrorText + " in Line " + CStr(r.Errors(0).Line))
                End If
                Dim loas As Assembly = r.CompiledAssembly
                Dim types() As Type = loas.GetExportedTypes

                If types.Length = 0 Then
                    ep = "No classes defined."
                Else
                    Dim ch As Boolean = True
                    If Not Info Is Nothing Then
                        ch = Info.CheckEntryPoint
                    End If
                    If ch Then
                        For i As Integer = 0 To types.GetUpperBound(0)
                            ' The entry point is the first exported type in reflection order that
                            ' derives from or equals baseclass. Only that path marks the assembly
                            ' through DynamicTrustAssembly.
                            If baseclass.IsAssignableFrom(types(i)) Then
                                m_App.Portal.DynamicTrustAssembly(loas)
                                Return types(i)
                            End If
                        Next
                        ep = "No entry point found. Entry point must be first class inherited from " + baseclass.FullName + "."
                    Else
                        Return types(0)
                    End If
                End If

            Catch ex As Exception
                Throw New BW2Exception(ep, ex)
            End Try
            ' This is reached only when no class was exported or none matched baseclass, and ep
            ' explains which case applied.
            Throw New BW2Exception(ep)
        End Function



        Public Function CreateInstance(ByVal PatchedItemID As Long, ByVal InstanceOfType As Type, ByVal defaultType As Type, ByVal ParamArray args() As Object) As Object
            'If New Type is same or derives from InstanceOfType instanciate it
            Dim t As Type = GetPatchedType(PatchedItemID, InstanceOfType, defaultType)
            ' Nothing from GetPatchedType means the patch failed to compile, so the unpatched
            ' default type is used.
            If t Is Nothing Then
                t = defaultType
            End If
            ' With no arguments, the parameterless constructor is required. Otherwise the
            ' constructor matching the argument types is selected.
            If args Is Nothing OrElse args.Length = 0 Then
                Return Activator.CreateInstance(t)
            Else
                Return Activator.CreateInstance(t, args)
            End If
        End Function

        Public Function GetPatchedType(ByVal PatchedItemID As Long, ByVal InstanceOfType As Type, ByVal defaultType As Type) As Type

            ' Compiled patch types are cached per object ID and per requested base type, so the
            ' same patch text can yield different entry classes for different bases.
            Dim Patch As String = m_App.Portal.OverrideCache.GetPatch(PatchedItemID)
            Dim t As Type = defaultType
            If Patch <> "" Then
                Dim hta As Hashtable = TryCast(m_specClasses(PatchedItemID), Hashtable)
                If hta Is Nothing Then
                    hta = CollectionsUtil.CreateCaseInsensitiveHashtable
                    ' A single Type cached earlier by GetObjectType or CreateInstance is moved
                    ' into the new Hashtable under the BusinessItem key, so SpecClass still finds
                    ' it.
                    If TypeOf m_specClasses(PatchedItemID) Is Type Then hta(GetType(BusinessItem)) = m_specClasses(PatchedItemID)
                    m_specClasses(PatchedItemID) = hta
                End If
                If Not hta.ContainsKey(InstanceOfType) Then
                    Try
                        t = CompileCode(Patch, InstanceOfType)
                        hta(InstanceOfType) = t
                    Catch ex As System.Exception
                        m_App.Portal.Trace.Log(ex, Me)
                        ' A compile failure drops every cached type for this ID, not only the
                        ' requested base. Returning Nothing tells CreateInstance to fall back to
                        ' its default type.
                        m_specClasses.Remove(PatchedItemID)
                        Return Nothing
                    End Try
                Else
                    Return CType(hta(InstanceOfType), Type)
                End If
            Else
                m_specClasses.Remove(PatchedItemID)
            End If

            Return t
        End Function

        Private Function SpecClass(ByVal id As Long) As Type
            Dim hta As Hashtable = TryCast(m_specClasses(id), Hashtable)
            ' This handles both cache forms. A missing entry yields Nothing, a plain Type is
            ' returned as is, and a Hashtable yields the type compiled for BusinessItem.
            If hta Is Nothing Then Return CType(m_specClasses(id), Type)
            Return CType(hta(GetType(BusinessItem)), Type)
        End Function

        Friend Function CreateInstance(ByVal TypeName As String, ByVal BR As BusinessItemConstructor) As BusinessItem
            Dim TypeID As Integer
            If TypeName = "" Then
                TypeName = "OblaTec.Bw2Browser.BusinessObjects.BusinessItem"
            End If
            TypeName = TypeName.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            TypeName = Replace(TypeName, "oblatec.systemsolution.", "oblatec.bw2browser.systemsolution.")
            TypeName = Replace(TypeName, ".businesswideweb.", ".")
            TypeName = Replace(TypeName, ".browser.", ".bw2browser.")
            TypeName = Replace(TypeName, ".bw2browser.design.", ".bw2browser.controls.design.")

            ' The patch lookup uses the ID of the object being constructed, so a compiled patch
            ' class outranks the TypeName passed in.
            Dim Patch As String = m_App.Portal.OverrideCache.GetPatch(BR.m_BInfo.ID)
            Dim WrongClass As Boolean
            Dim t As System.Type


            If Patch <> "" Then

                If SpecClass(BR.m_BInfo.ID) Is Nothing Then

                    Try
                        m_specClasses(BR.m_BInfo.ID) = CompileCode(Patch, GetType(BusinessItem))
                    Catch ex As System.Exception
                        m_App.Portal.Trace.Log(ex, Me)
                        ' WrongClass is passed to the constructor context below, so the item knows
                        ' it was not built from its intended class.
                        WrongClass = True
                        m_specClasses.Remove(BR.m_BInfo.ID)
                    End Try
                End If
            Else
                m_specClasses.Remove(BR.m_BInfo.ID)
            End If

            If Not SpecClass(BR.m_BInfo.ID) Is Nothing Then
                t = SpecClass(BR.m_BInfo.ID)
            Else
                If m_FullNames.ContainsKey(TypeName) Then
                    TypeID = CInt(m_FullNames(TypeName))
                    t = CType(m_Types(TypeID), Type)
                Else
                    ' Unlike GetObjectType, any unknown name under "oblatec.bw2browser." throws
                    ' here, not only system-solution names.
                    If Not TypeName.StartsWith("oblatec.bw2browser.") AndAlso
                        Not TypeName.StartsWith("oblatec.systemsolution.") AndAlso
                        TypeName <> "businessitem" Then

                        App.Portal.Trace.Log("BusinessItem class is unknown, using default BusinessItem. Missing class: " + TypeName, Me)
                        TypeName = "oblatec.bw2browser.businessobjects.businessitem"
                        ' This fallback reads the base class's slot directly and relies on the
                        ' base BusinessItem having been registered during extraction.
                        TypeID = CInt(m_FullNames(TypeName))
                        WrongClass = True
                        t = CType(m_Types(TypeID), Type)
                    Else
                        Throw New System.Exception("this BusinessItem-Class doesn't exist: " + TypeName)
                    End If
                End If

            End If

            BR.m_WrongClass = WrongClass
            Dim bi As BusinessItem
            Try
                Try
                    ' The pending constructor context is published per thread in a shared table
                    ' while the constructor runs, presumably so the item's constructor can pick it
                    ' up. Finally removes it even when construction throws, so a stale context
                    ' cannot leak into the next creation on this thread.
                    BusinessItemConstructor.m_constructors(Threading.Thread.CurrentThread) = BR
                    Try
                        If t Is GetType(BusinessItem) Then
                            bi = New BusinessItem
                        Else
                            bi = DirectCast(Activator.CreateInstance(t), BusinessItem)
                        End If
                    Finally
                        BusinessItemConstructor.m_constructors.Remove(Threading.Thread.CurrentThread)
                    End Try
                    Try
                        ' If initialisation fails, the half-built item is torn down with
                        ' CallOnDispose and Dispose, each guarded so cleanup errors cannot hide
                        ' the original. The original exception is then rethrown.
                        bi.CreatingItem(BR)
                    Catch ex As System.Exception
                        Try
                            bi.CallOnDispose()
                        Catch
                        End Try
                        Try
                            BR.Portal.m_Trace.BW2Trace(ex, Me)
                            bi.Dispose()
                        Catch
                        End Try
                        Throw
                    End Try
                Catch nex As MissingMethodException
                    ' A class without a usable parameterless constructor is retried through a
                    ' constructor that takes the constructor context as its only argument.
                    bi = DirectCast(Activator.CreateInstance(t, BR), BusinessItem)
                End Try

            Catch ex2 As BW2CancelledException
                BR.Portal.m_Trace.BW2Trace(ex2, Me)
                Throw
            Catch ex4 As BW2SecurityException
                Throw
            Catch ex5 As SessionException
                Throw
            Catch ex As Exception When Not TypeOf ex Is BW2CancelledException
                Dim nex As New System.Reflection.TargetException("unable to create instance of: " & t.FullName, ex)
                BR.Portal.m_Trace.BW2Trace(nex, Me)
                Throw nex
            End Try

            ' Only a successfully created item is registered as open.
            RegisterItem(bi)

            Return bi
        End Function

        Friend Function Create(ByVal BR As BusinessItemConstructor) As BusinessItem
            Try
                Return Me.CreateInstance(BR.m_BInfo.BrowserClass, BR)
            Catch ex As BW2SecurityException
                Throw
            Catch ex As SessionException
                Throw
            Catch ex As System.Exception
                ' Other failures become a plain Exception carrying the class name and the original
                ' message, with the original exception as its inner exception.
                Throw New System.Exception("unable to create class: " + BR.m_BInfo.BrowserClass + " - " + ex.Message, ex)
            End Try

        End Function

#Region " Hashtable with all opened BusinessItems "

        Friend Sub RegisterItem(ByVal i As BusinessItem)
            SyncLock App
                ' Login items are never tracked, so they do not appear in Count, GetItems or the
                ' ID index.
                If TypeOf (i) Is LoginItem Then
                    Return
                End If
                ' The Closed handler is the only path that removes an item from m_HT and m_idHT.
                ' Registering an item twice would make m_HT.Add throw.
                AddHandler i.Closed, AddressOf ItemCloseHandler
                m_HT.Add(i, i)
                If i.ID <> 0 Then
                    RegisterItemOnSave(i)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Indexes an item under its ID. RegisterItem calls this for items that already have one,
        ''' and it is also reachable separately. An ID of 0 is ignored, and calling it twice for the
        ''' same item adds a duplicate list entry.
        ''' </summary>
        Friend Sub RegisterItemOnSave(ByVal i As BusinessItem)
            SyncLock App
                If i.ID <> 0 Then
                    If m_idHT.ContainsKey(i.ID) Then
                        CType(m_idHT(i.ID), ArrayList).Add(i)
                    Else
                        Dim AL As New ArrayList
                        AL.Add(i)
                        m_idHT.Add(i.ID, AL)
                    End If
                End If
            End SyncLock
        End Sub

        Public Function OpenBusinessItems(ByVal id As Long) As BusinessItem()
            SyncLock App
                Dim AL As ArrayList = CType(m_idHT(id), ArrayList)
                ' An unknown or fully closed ID yields an empty array rather than Nothing.
                If AL Is Nothing Then Return New BusinessItem() {}
                Return CType(AL.ToArray(GetType(BusinessItem)), BusinessItem())
            End SyncLock
        End Function

        Private Sub ItemCloseHandler(ByVal sender As BusinessItem)
            SyncLock App
                If TypeOf (sender) Is LoginItem Then
                    Return
                End If
                RemoveHandler sender.Closed, AddressOf ItemCloseHandler
                m_HT.Remove(sender)


                ' An item whose ID was never indexed, for example an ID of 0, stops here after
                ' leaving m_HT.
                Dim AL As ArrayList = CType(m_idHT(sender.ID), ArrayList)
                If AL Is Nothing Then Return
                AL.Remove(sender)
                ' The list is dropped once its last item closes, so OpenBusinessItems then returns
                ' an empty array for that ID.
                If AL.Count = 0 Then
                    m_idHT.Remove(sender.ID)
                End If
            End SyncLock
        End Sub

#End Region


#Region " Properties "


        Public ReadOnly Property Count() As Integer
            Get
                ' Login items are excluded from this count, because RegisterItem never stores
                ' them.
                Return m_HT.Count
            End Get
        End Property


        Public ReadOnly Property App() As Application
            Get
                Return m_App
            End Get
        End Property


#End Region

#Region " GetItems() GetWindowedItems() "
        Public Function GetWindowedItems() As BusinessItem()
            ' The array is sized for all open items and trimmed to those hosted in an
            ' ExtendedFormHost. With no such item it is trimmed to bound -1, which is empty.
            SyncLock App
            Dim b(m_HT.Count - 1) As BusinessItem
            Dim i As Integer

            Dim de As DictionaryEntry
            For Each de In m_HT
                Dim bi As BusinessItem = CType(de.Value, BusinessItem)
                If Not bi.Host Is Nothing AndAlso TypeOf (bi.Host) Is OblaTec.BW2Browser.Forms.ExtendedFormHost Then
                    b(i) = bi
                    i = i + 1
                End If
            Next
            ReDim Preserve b(i - 1)
            Return b
            End SyncLock
        End Function

        Public Function GetItems() As BusinessItem()
            SyncLock App
            ' Returns a snapshot copy taken under the lock, so callers can iterate it while items
            ' open or close.
            Dim b(m_HT.Count - 1) As BusinessItem
            Dim i As Integer

            Dim de As DictionaryEntry
            For Each de In m_HT
                Dim bi As BusinessItem = CType(de.Value, BusinessItem)
                b(i) = bi
                i += 1
            Next
            ReDim Preserve b(i - 1)
            Return b
            End SyncLock
        End Function
#End Region

#Region " Extension related "

        ''' <summary>
        ''' The extender list is shared across all instances. Registration locks it, but
        ''' AddItemExtenders and GetItemExtenderTypes read it without the lock.
        ''' </summary>
        Private Shared m_extenders As New List(Of ItemExtenderDefinition)
        Public Class ItemExtenderDefinition
            Friend TestCondition As Predicate(Of BusinessObjectInfo)
            Friend BOGuid As String
            Public ReadOnly ExtenderType As Type

            Friend Sub New(ByVal boguid As String, ByVal t As Type, ByVal cond As Predicate(Of BusinessObjectInfo))
                Me.BOGuid = boguid
                Me.TestCondition = cond
                Me.ExtenderType = t
            End Sub

            Public Function IsMatch(ByVal boi As BusinessObjectInfo) As Boolean
                ' An empty BOGuid matches every business object. Otherwise the object's Boolean
                ' indexer for that key must be True, and only then is the optional condition
                ' tested.
                If Me.BOGuid = "" OrElse boi(BOGuid) Then
                    If Not Me.TestCondition Is Nothing Then
                        Return Me.TestCondition(boi)
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            End Function

            Public Function CreateInstance() As BusinessItemExtender
                Return DirectCast(System.Activator.CreateInstance(Me.ExtenderType), BusinessItemExtender)
            End Function
        End Class


        Public Shared Sub RegisterBusinessItemExtender(ByVal t As Type, Optional ByVal boguid As String = "", Optional ByVal cond As Predicate(Of BusinessObjectInfo) = Nothing)
            ' A type that does not derive from BusinessItemExtender is ignored silently.
            If GetType(BusinessItemExtender).IsAssignableFrom(t) Then
                SyncLock m_extenders
                    m_extenders.Add(New ItemExtenderDefinition(boguid, t, cond))
                End SyncLock
            End If

        End Sub

        ''' <summary>
        ''' Extenders are created in registration order and linked back to their item. The item's
        ''' list is created only when the first one attaches. A failure to create one extender is
        ''' swallowed, and the remaining definitions are still tried.
        ''' </summary>
        Friend Shared Sub AddItemExtenders(ByVal bi As BusinessItem)
            If m_extenders.Count > 0 Then
                For Each ied As ItemExtenderDefinition In m_extenders
                    If ied.IsMatch(bi.BusinessObject) Then
                        Dim bie As BusinessItemExtender = Nothing
                        Try
                            bie = ied.CreateInstance()

                            If Not bie Is Nothing Then
                                bie.MyItem = bi
                                If bi.m_Extenders Is Nothing Then
                                    bi.m_Extenders = New List(Of BusinessItemExtender)
                                End If
                                bi.m_Extenders.Add(bie)
                            End If
                        Catch ex As System.Exception
                        End Try
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing instead of an empty list when no definition matches, so callers must
        ''' check for Nothing.
        ''' </summary>
        Friend Shared Function GetItemExtenderTypes(ByVal boi As BusinessObjectInfo) As List(Of Type)
            Dim tl As List(Of Type) = Nothing
            If m_extenders.Count > 0 Then
                For Each ied As ItemExtenderDefinition In m_extenders
                    If ied.IsMatch(boi) Then
                        If tl Is Nothing Then
                            tl = New List(Of Type)
                        End If
                        tl.Add(ied.ExtenderType)
                    End If
                Next
            End If
            Return tl
        End Function

#End Region

    End Class
End Namespace
