' Represents one page of a control container: it owns an ordered array of controls, its caption,
' key, row, visibility rules and a Protector that also holds the page's visibility flag. The
' container creates pages and looks them up by key and index. Pages write and read their layout as
' a versioned binary record and export it as XML. In the binary stream the page fields come first,
' then each control's type name and layout, then key, default visibility, row and GUID. The
' Visible setter and the Key setter both reach back into the owning Container, to change the
' active page and to update its key table.
Option Strict On
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Forms

    ''' <summary>
    ''' A page of a ControlContainer that can also be edited in the designer through IEditable.
    ''' </summary>
    Public Class Page
        Implements IDisposable, OblaTec.BW2Browser.Controls.Design.IEditable

        ''' <summary>
        ''' Number of spare slots the ControlCount setter adds when it grows the control array.
        ''' </summary>
        Private Const m_Overhead As Integer = 5
        Private ReadOnly translationService As Nortavex.ITranslationService

#Region " private variables "

        Private m_Container As ControlContainer
        Friend m_Key As String
        ''' <summary>
        ''' Holds the page's controls; only the first m_ControlCount entries are in use, and Add,
        ''' Remove and loading re-sort the array with Array.Sort.
        ''' </summary>
        Friend m_Controls(-1) As Control
        Friend m_ControlCount As Integer
        Private m_CurrentCaption As String = ""
        Private m_CaptionKey As String
        Private m_Row As Integer = 1
        ''' <summary>
        ''' Registry entry that can hide the page; CheckVisibility hides it when the portal reports
        ''' False for this key, and an empty key skips the lookup.
        ''' </summary>
        Private m_Ctrls As PageControls = New PageControls(Me)
        Private m_Protector As Protector
        Friend m_DefaultVisible As Container.VisibleType = Container.VisibleType.Always
        Friend m_AvailablePlattform As Boolean = True
        Friend m_AvailableWeb As Boolean = True
        Friend m_RegistryKey As String = ""
        Private m_GUID As String = ""
#End Region

        ''' <summary>
        ''' Gets the translation service from the container factory and gives the page a fresh GUID;
        ''' SetLayoutStream may later replace that GUID with a stored one.
        ''' </summary>
        Friend Sub New(ByVal Container As ControlContainer)
            m_Container = Container
            m_Protector = New Protector(Container, Nothing)
            translationService = Nortavex.ContainerFactory.GetItem(Of Nortavex.ITranslationService)(Nothing)

            Me.SetNewGUID()
        End Sub

#Region " IDisposable Support "

        ''' <summary>
        ''' Disposes each control and clears its slot but leaves m_ControlCount as it is; Clear is
        ''' what resets the count.
        ''' </summary>
        Friend Overloads Sub Dispose() Implements IDisposable.Dispose

            Dim i As Integer
            For i = 0 To m_ControlCount - 1
                If Not m_Controls(i) Is Nothing Then
                    m_Controls(i).Dispose()
                    m_Controls(i) = Nothing
                End If
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Set when Visible is assigned from outside this assembly; CheckVisibility then no longer
        ''' forces an Always page back to visible.
        ''' </summary>
        Friend m_SetByCode As Boolean = False
        Public ReadOnly Property Controls() As PageControls
            Get
                Return m_Ctrls
            End Get
        End Property

        ''' <summary>
        ''' Returns the edit GUID shared by every control on the page; an empty page or controls
        ''' with different GUIDs fall back to the fixed constant GUID.
        ''' </summary>
        Friend Function GetEditItemGUID() As String Implements OblaTec.BW2Browser.Controls.Design.IEditable.GetEditItemGUID
            GetEditItemGUID = Me.GetAllGUID
            If GetEditItemGUID = "" Then GetEditItemGUID = "87f7912c-60f2-403f-8b34-522c020584de"
        End Function

        ''' <summary>
        ''' Returns Nothing (which compares equal to "") for an empty page, the single control's
        ''' GUID for one control, or the common GUID only when all controls agree.
        ''' </summary>
        Private Function GetAllGUID() As String
            Dim GUID As String

            If Me.m_ControlCount < 1 Then Exit Function

            If Me.m_ControlCount = 1 Then
                Return Me.m_Controls(0).GetEditItemGUID
            End If

            GUID = Me.m_Controls(0).GetEditItemGUID
            For i As Integer = 1 To Me.m_ControlCount - 1
                If GUID <> Me.m_Controls(i).GetEditItemGUID Then Return ""
            Next

            Return GUID

        End Function

        Public ReadOnly Property AvailableInWeb As Boolean
            Get
                Return m_AvailableWeb
            End Get
        End Property

        Public ReadOnly Property AvailableInPlattform As Boolean
            Get
                Return m_AvailablePlattform
            End Get
        End Property

        ''' <summary>
        ''' Only a page with exactly one control forwards the edit properties to it; pages with
        ''' several controls fill nothing.
        ''' </summary>
        Friend Sub FillEditProperties(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem) Implements OblaTec.BW2Browser.Controls.Design.IEditable.FillEditProperties
            If m_ControlCount <= 0 Then Exit Sub
            If m_ControlCount = 1 Then
                m_Controls(0).FillEditProperties(EditItem)
                Exit Sub
            End If

        End Sub

        Friend Sub EditPropertyChanged(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object) Implements OblaTec.BW2Browser.Controls.Design.IEditable.EditPropertyChanged
        End Sub

        Friend Sub EditControlEvent(ByRef EditItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem, ByVal sender As Forms.Control, ByVal e As ControlEventArg) Implements OblaTec.BW2Browser.Controls.Design.IEditable.EditControlEvent
        End Sub

        ''' <summary>
        ''' Errors from the data provider or portal calls are ignored and execution moves on to the
        ''' next statement. The branches run in priority order: edit mode always shows the page,
        ''' then platform availability or the registry flag hides it, then the default visibility
        ''' type decides. An Always page is forced visible only if code has not set Visible itself.
        ''' </summary>
        Friend Sub CheckVisibility()
            On Error Resume Next

            If m_Container.Editmode Then
                Me.Visible = True
            ElseIf Not m_AvailablePlattform OrElse (Me.m_RegistryKey <> "" AndAlso m_Container.ControlDataProvider.Portal.RegistryEntryBoolean(Me.m_RegistryKey, True) = False) Then
                Me.Visible = False
            ElseIf m_DefaultVisible = Container.VisibleType.OnEdit Then
                ' OnEdit pages show only for existing records and OnNew pages only for new ones.
                Me.Visible = Not m_Container.ControlDataProvider.IsNew
            ElseIf m_DefaultVisible = Container.VisibleType.OnNew Then
                Me.Visible = m_Container.ControlDataProvider.IsNew
            ElseIf m_DefaultVisible = Container.VisibleType.Never Then
                Me.Visible = False
            ElseIf Not m_SetByCode Then
                Me.Visible = True
            End If
        End Sub

        Friend ReadOnly Property Protector() As Protector
            Get
                Return m_Protector
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean
            Get
                ' The page is active when its container's current page is this same instance.
                Return Not m_Container Is Nothing AndAlso m_Container.Page Is Me
            End Get
        End Property

        Friend Sub SetNewGUID()
            m_GUID = System.Guid.NewGuid().ToString()
        End Sub

        Public ReadOnly Property GUID() As String
            Get
                Return m_GUID
            End Get
        End Property

        ''' <summary>
        ''' Visibility is stored in the Protector so that its protection state can take visibility
        ''' into account.
        ''' </summary>
        Public Property Visible() As Boolean
            Get
                Return m_Protector.m_Visible
            End Get

            Set(ByVal Value As Boolean)
                If m_Protector.m_Visible = Value Then Exit Property

                ' Only calls from another assembly count as set by code; internal calls such as
                ' CheckVisibility leave the flag alone.
                If Not Reflection.Assembly.GetCallingAssembly Is Reflection.Assembly.GetExecutingAssembly Then
                    m_SetByCode = True
                End If

                ' The protection state is captured before the change, so the container is updated
                ' only when the state actually flips.
                Dim IsProtected As Boolean = m_Protector.IsProtected

                m_Protector.m_Visible = Value
                ' Lets the Protector recompute IsProtected at ReadWrite level after the new
                ' visibility is stored.
                m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)

                If TypeOf (m_Container) Is Container AndAlso
                   IsProtected <> m_Protector.IsProtected Then

                    Dim i As Integer = CType(m_Container, Container).ActivePage
                    ' If the active page has just become protected, the first non-null,
                    ' unprotected page of the container becomes active instead; if none exists,
                    ' the active page is not changed.
                    If i = Me.PageIndex AndAlso m_Protector.IsProtected Then
                        'Ok im aktuellen Container die erste Page als Default finden
                        For i = 0 To CType(m_Container, Container).m_PageCount - 1
                            If CType(m_Container, Container).Pages(i) Is Nothing = False AndAlso
                                CType(m_Container, Container).Pages(i).Protector.IsProtected = False Then
                                CType(m_Container, Container).SetActivePage(i)
                                Exit For
                            End If
                        Next
                    Else
                        ' A page that becomes visible and unprotected is activated only when the
                        ' container has no current page or its current page is protected;
                        ' otherwise the current active page is set again to refresh it.
                        If Value = True AndAlso m_Protector.IsProtected = False AndAlso
                           (CType(m_Container, Container).Page Is Nothing OrElse
                            CType(m_Container, Container).Page.m_Protector.IsProtected) Then
                            CType(m_Container, Container).SetActivePage(Me.PageIndex)
                        Else
                            CType(m_Container, Container).SetActivePage(CType(m_Container, Container).ActivePage)
                        End If
                    End If

                    ' After the active page is settled, the container recomputes visibility, then
                    ' its caption, then repaints.
                    Me.Container.ProcessVisibility()

                    CType(m_Container, Container).SetCaption()
                    CType(m_Container, Container).Repaint()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Grows the array by one slot only when it is full, stores the control at the end and
        ''' re-sorts, so the array order follows the Control comparison and not insertion order.
        ''' </summary>
        Friend Sub Add(ByVal c As Control)
            Me.m_ControlCount += 1
            If (m_Controls.GetUpperBound(0) < m_ControlCount - 1) Then
                ReDim Preserve m_Controls(m_Controls.GetUpperBound(0) + 1)
            End If
            m_Controls(m_ControlCount - 1) = c
            Array.Sort(m_Controls)
        End Sub

        Friend Sub Sort()
            Array.Sort(m_Controls)
        End Sub

        ''' <summary>
        ''' Compacts in place every entry that is not the same reference as c, so duplicates of c
        ''' are all removed. The array is then shrunk to the kept count; with no entries kept, ReDim
        ''' to -1 leaves an empty array.
        ''' </summary>
        Friend Sub Remove(ByVal c As Control)
            Dim i As Integer, j As Integer
            For i = 0 To m_ControlCount - 1
                If m_Controls(i) Is c = False Then
                    m_Controls(j) = m_Controls(i)
                    j += 1
                End If
            Next
            m_ControlCount = j

            ReDim Preserve m_Controls(j - 1)
            Array.Sort(m_Controls)
        End Sub

        ''' <summary>
        ''' Keys are unique within a Container, ignoring case. The container's m_PageKeys maps the
        ''' lower-case invariant key to the page index.
        ''' </summary>
        Public Property Key() As String
            Get
                Return m_Key
            End Get
            Set(ByVal Value As String)
                If Value = "" Then Throw New ArgumentException("key must not be empty")

                ' A page outside a Container just stores the key, with no uniqueness check.
                If TypeOf (m_Container) Is Container = False Then
                    m_Key = Value
                    Exit Property
                End If

                ' Renaming "Main" to "main" only takes the else branch and stores the new casing.
                ' Renaming to "Details" throws if "details" is already registered. Otherwise the
                ' old entry is removed and the new key is added under the same index.
                If m_Key = "" OrElse Not String.Equals(m_Key, Value, StringComparison.InvariantCultureIgnoreCase) Then
                    With CType(m_Container, Container)
                        If .m_PageKeys.ContainsKey(Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                            Throw New ArgumentException("key already exists")
                        Else
                            Dim i As Integer = Me.PageIndex
                            If m_Key <> "" Then
                                ' When a key already exists, its stored index is reused instead of
                                ' the current PageIndex.
                                i = CInt(.m_PageKeys.Item(m_Key.ToLower(System.Globalization.CultureInfo.InvariantCulture)))
                                .m_PageKeys.Remove(m_Key.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            m_Key = Value
                            .m_PageKeys.Add(m_Key.ToLower(System.Globalization.CultureInfo.InvariantCulture), i)
                        End If
                    End With
                Else
                    m_Key = Value
                End If
            End Set
        End Property

        Public ReadOnly Property Container() As Container
            Get
                If TypeOf (m_Container) Is Container Then
                    Return CType(m_Container, Container)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Looks up the first child container at this page's index in the container's
        ''' m_FirstChildren. It returns Nothing if there is no Container, no child array or the
        ''' index is out of range.
        ''' </summary>
        Public ReadOnly Property ChildContainer() As Container
            Get
                If Me.Container Is Nothing Then
                    Return Nothing
                ElseIf Me.Container.m_FirstChildren Is Nothing Then
                    Return Nothing
                ElseIf Me.PageIndex < 0 OrElse Me.PageIndex > Me.Container.m_FirstChildren.GetUpperBound(0) Then
                    Return Nothing
                Else
                    Return Me.Container.m_FirstChildren(Me.PageIndex)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Disposes all controls, then replaces the array with an empty one and resets the count;
        ''' SetLayoutStream calls this before loading.
        ''' </summary>
        Friend Sub Clear()
            Dim i As Integer
            For i = 0 To m_ControlCount - 1
                If m_Controls(i) Is Nothing = False Then m_Controls(i).Dispose()
                m_Controls(i) = Nothing
            Next
            ReDim m_Controls(-1)
            m_ControlCount = 0
        End Sub

        ''' <summary>
        ''' Matches by reference identity within the used part of the array; the function returns
        ''' False when nothing matches.
        ''' </summary>
        Friend Function Contains(ByVal c As Control) As Boolean
            Dim i As Integer
            For i = 0 To m_ControlCount - 1
                If m_Controls(i) Is c Then Contains = True : Exit For
            Next
        End Function

        ''' <summary>
        ''' Writes format version 10; the field order here must match the version checks in
        ''' SetLayoutStream exactly.
        ''' </summary>
        Friend Sub GetLayoutStream(ByRef writer As System.IO.BinaryWriter, ByVal Container As ControlContainer)
            Dim i As Integer

            writer.Write(10) ' Version
            writer.Write(m_AvailablePlattform)
            writer.Write(m_AvailableWeb)

            writer.Write(m_RegistryKey)

            ' A missing caption key or page key is written as an empty string, because
            ' BinaryWriter.Write cannot take a null string.
            If Me.m_CaptionKey Is Nothing Then
                writer.Write("")
            Else
                writer.Write(m_CaptionKey)
            End If

            ' The Protector block is written whatever the container type; on reading,
            ' SetLayoutStream decides whether to read it.
            If TypeOf Container Is Container Then
                m_Protector.WriteToStream(writer)
            Else
                m_Protector.WriteToStream(writer)
            End If

            writer.Write(m_ControlCount)
            For i = 0 To m_ControlCount - 1
                ' Each control is prefixed by its runtime type name, which SetLayoutStream passes
                ' to CreateInstance to rebuild it.
                writer.Write(m_Controls(i).GetType.ToString)
                m_Controls(i).GetLayoutStream(writer)
            Next

            If m_Key Is Nothing Then
                writer.Write("")
            Else
                writer.Write(m_Key)
            End If

            writer.Write(CByte(m_DefaultVisible))

            writer.Write(m_Row)

            If m_GUID Is Nothing Then
                writer.Write("")
            Else
                writer.Write(m_GUID)
            End If
        End Sub

        ''' <summary>
        ''' Reads the record written by GetLayoutStream, skipping fields newer than the stored
        ''' version. For example, version 5 reads no availability flags, registry key, row or GUID,
        ''' but it does read the caption key, the Protector block (unless a pattern is loading), the
        ''' key and the default visibility, and then runs CheckVisibility.
        ''' </summary>
        Friend Sub SetLayoutStream(ByRef reader As System.IO.BinaryReader, ByVal container As ControlContainer)
            Dim i As Integer
            Clear()

            Dim Version As Integer = reader.ReadInt32

            If Version >= 6 Then
                m_AvailablePlattform = reader.ReadBoolean
                m_AvailableWeb = reader.ReadBoolean
            End If
            If Version >= 8 Then
                m_RegistryKey = reader.ReadString()
            End If

            Dim ControlType As String
            Dim ControlCount As Integer
            Dim c As Control
            Dim ci As Integer

            ' Streams older than version 3 hold 100 strings in place of the caption key; they are
            ' read only to move past them.
            If Version < 3 Then
                ' Übergangafixup
                Dim ptr(99) As String
                For i = 0 To 99
                    ptr(i) = reader.ReadString()
                Next
            Else
                m_CaptionKey = reader.ReadString()
            End If

            If Version > 0 Then
                If Version > 1 Then
                    If TypeOf (container) Is Container Then
                        ' While a pattern is loading, streams older than version 7 have their
                        ' Protector block left unread.
                        If DirectCast(container, Container).m_LoadingPattern Then ' Page wurde nicht gewünscht / überschrieben
                            If Version >= 7 Then
                                m_Protector.ReadFromStream(reader)
                            End If
                        Else
                            m_Protector.ReadFromStream(reader)
                        End If
                    Else
                        m_Protector.ReadFromStream(reader)
                    End If
                Else
                    m_Protector.ReadFromStream(reader)
                End If
            End If

            ControlCount = reader.ReadInt32()
            ReDim m_Controls(ControlCount - 1)
            For i = 0 To ControlCount - 1
                ControlType = reader.ReadString
                ' Type names starting with "absoluteControls" are mapped to "Controls." plus the
                ' last dotted segment, so "absoluteControls.A.InputControl" becomes
                ' "Controls.InputControl".
                If ControlType.StartsWith("absoluteControls") Then
                    Dim parts() As String = Split(ControlType, ".")
                    ControlType = "Controls." & parts(parts.GetUpperBound(0))
                End If
                ' When CreateInstance returns Nothing, the control gets no slot; ci counts only
                ' the controls that were created.
                c = m_Container.App.Controls.CreateInstance(ControlType, container)
                If Not c Is Nothing Then
                    m_Controls(ci) = c
                    ' Painting and events stay off while the control reads its layout and are
                    ' turned back on after InvalidateDisplay.
                    m_Controls(ci).InhibitRefreshPaint = True
                    m_Controls(ci).InhibitRaiseEvents = True

                    ' If the typed control rejects its layout, the stream is rewound and a plain
                    ' Control reads the same data. The stream is then moved to where the rejected
                    ' attempt stopped, so the next control starts from there.
                    Dim oldpos As Long = reader.BaseStream.Position
                    If Not c.SetLayoutStream(reader) Then
                        Dim newpos As Long = reader.BaseStream.Position
                        reader.BaseStream.Seek(oldpos, IO.SeekOrigin.Begin)
                        c = New Control(container)
                        c.InhibitRefreshPaint = True
                        c.InhibitRaiseEvents = True
                        m_Controls(ci) = c
                        c.SetLayoutStream(reader)
                        reader.BaseStream.Seek(newpos, IO.SeekOrigin.Begin)
                    End If

                    m_Controls(ci).InvalidateDisplay()
                    m_Controls(ci).InhibitRefreshPaint = False
                    m_Controls(ci).InhibitRaiseEvents = False
                    ci += 1
                End If
            Next
            ' The array was sized for ControlCount; it is trimmed to the number actually created
            ' and sorted as Add does.
            m_ControlCount = ci
            ReDim Preserve m_Controls(m_ControlCount - 1)
            Array.Sort(m_Controls)

            ' The caption is rebuilt from the caption key that was just read.
            SetCaption()

            If Version > 3 Then m_Key = reader.ReadString
            If Version > 4 Then m_DefaultVisible = CType(reader.ReadByte, Container.VisibleType)
            If Version >= 9 Then m_Row = reader.ReadInt32
            If Version >= 10 Then
                m_GUID = reader.ReadString
                ' An empty stored GUID is replaced by a new one, so every loaded page has a GUID.
                If m_GUID = "" Then
                    Me.SetNewGUID()
                End If
            End If

            If Version > 4 Then
                CheckVisibility()
            End If

        End Sub

        ''' <summary>
        ''' Writes the page as XML: the optional Page element with its attributes and protector,
        ''' then its controls, then its chained child containers.
        ''' </summary>
        Public Overridable Sub ExportLayout(ByVal tw As System.Xml.XmlTextWriter, ByVal Context As ExportContext, Optional ByVal AddPageInfo As Boolean = True)
            If Context Is Nothing Then Exit Sub

            If AddPageInfo = True Then
                tw.WriteStartElement("Page")
                Dim Extension As String = ""
                ' Context.CustomData records keys already exported. A repeated key "Main" in
                ' container "Detail" is written as "Main_At_Detail".
                If Context.CustomData.ContainsKey(Key) Then
                    Extension = "_At_" & Me.Container.Name
                End If
                tw.WriteAttributeString("Key", Key & Extension)
                Context.CustomData(Key & Extension) = True

                If Me.AvailableInPlattform = False Then
                    tw.WriteAttributeString("AvailableInSmartClient", "0")
                End If

                If Me.AvailableInWeb = False Then
                    tw.WriteAttributeString("AvailableInWeb", "0")
                End If

                If Me.m_DefaultVisible <> OblaTec.BW2Browser.Forms.Container.VisibleType.Always Then
                    tw.WriteAttributeString("DefaultVisibility", CStr(CInt(Me.m_DefaultVisible)))
                End If

                If Me.Visible = False Then
                    tw.WriteAttributeString("Visible", "0")
                End If

                If Me.m_RegistryKey <> "" Then
                    tw.WriteAttributeString("RegValue", Me.m_RegistryKey)
                End If

                If Me.CaptionKey <> "" Then
                    tw.WriteAttributeString("CaptionKey", Me.CaptionKey)
                End If

                Me.Protector.ExportLayout(tw, Context)
            End If

            ' A single control exports itself and an empty page writes nothing. Several controls
            ' are exported through a generated table layout, and any exception from that is logged
            ' and not rethrown.
            If Me.ControlCount = 1 Then
                Me.Control(0).ExportLayout(tw, Context)
            ElseIf Me.ControlCount = 0 Then
            Else
                Try
                    OblaTec.BW2Browser.Forms.Control.GenerateTableInfo(Me).ExportToLayout(tw, Context)
                Catch ex As Exception
                    Me.Container.App.Portal.Trace.Log(ex, Me)
                End Try
            End If

            ' ChildContainers mit exportieren
            If Not Me.Container Is Nothing Then
                Dim Child As Container = Me.ChildContainer
                ' Child containers form a chain through NextContainer, starting at the first child
                ' for this page's index.
                While Not Child Is Nothing
                    Child.ExportLayout(tw, Context)
                    Child = Child.NextContainer
                End While
            End If

            If AddPageInfo = True Then
                tw.WriteEndElement()
            End If
        End Sub

        ''' <summary>
        ''' Splits the controls into columns keyed by their Y position. Controls anchored left with
        ''' LeftRelative go into the second list, and all others into the first. Empty lists are
        ''' left out of the result.
        ''' </summary>
        Private Function GetColumns(ByVal Controls As PageControls) As ArrayList
            Dim alColums As New ArrayList
            Dim slLeftColumn As New SortedList
            Dim slRightColumn As New SortedList

            For i As Integer = 0 To Controls.Count - 1
                Dim thisControl As Control = Controls(i)

                Dim size As Integer = thisControl.Position.Y
                If thisControl.Anchor.Left AndAlso thisControl.Anchor.LeftRelative Then
                    Me.AddControl(slRightColumn, size, thisControl)
                ElseIf thisControl.Anchor.Right AndAlso thisControl.Anchor.RightRelative Then
                    AddControl(slLeftColumn, size, thisControl)
                Else
                    AddControl(slLeftColumn, size, thisControl)
                End If
            Next

            If slLeftColumn.Count > 0 Then
                AddSpacesBetweenControls(slLeftColumn)
                alColums.Add(slLeftColumn)
            End If

            If slRightColumn.Count > 0 Then
                AddSpacesBetweenControls(slRightColumn)
                alColums.Add(slRightColumn)
            End If

            Return alColums
        End Function

        ''' <summary>
        ''' Adds the control under the first free integer key at or after AtIndex and returns that
        ''' key. Two controls at Y 40 get keys 40 and 41.
        ''' </summary>
        Private Function AddControl(ByVal Controls As SortedList, ByVal AtIndex As Integer, ByVal Control As Control) As Integer
            AtIndex = Me.ValidateControlIndex(Controls, AtIndex)

            Controls.Add(AtIndex, Control)

            AddControl = AtIndex
        End Function

        ''' <summary>
        ''' Records vertical gaps larger than 2 between consecutive controls and inserts them into
        ''' the same sorted list as Integer values keyed at the gap start. The list then holds both
        ''' Control and Integer values.
        ''' </summary>
        Private Sub AddSpacesBetweenControls(ByVal Controls As SortedList)
            Dim Spaces As New Hashtable

            Dim SizeY As Integer = 0
            For i As Integer = 0 To Controls.Count - 1
                Dim thisControl As Control = CType(Controls.GetByIndex(i), Control)
                If i = 0 Then
                    SizeY = thisControl.Position.Y
                    SizeY += thisControl.Size.Height
                ElseIf SizeY <= thisControl.Position.Y Then
                    Dim Space As Integer = thisControl.Position.Y - SizeY
                    If Space > 2 Then Spaces(thisControl.Position.Y - Space) = Space

                    SizeY += Space
                    SizeY += thisControl.Size.Height
                End If
            Next

            If Spaces.Count > 0 Then
                Dim e As System.Collections.IEnumerator = Spaces.Keys.GetEnumerator

                While e.MoveNext
                    ' Gap keys go through the same collision check, so a gap never overwrites a
                    ' control entry.
                    Controls.Add(ValidateControlIndex(Controls, CInt(e.Current)), CInt(Spaces(e.Current)))
                End While
            End If
        End Sub

        Private Function ValidateControlIndex(ByVal Controls As SortedList, ByVal Index As Integer) As Integer
            Do While Controls.ContainsKey(Index)
                Index += 1
            Loop

            Return Index
        End Function

        ''' <summary>
        ''' True only for input controls whose property name ends in _PostalCode, _City or
        ''' _DateStart.
        ''' </summary>
        Private Function IsTextDoubleControl(ByVal Control As Control) As Boolean
            Dim InputC As OblaTec.BW2Browser.Controls.InputControl = Nothing
            If TypeOf Control Is OblaTec.BW2Browser.Controls.InputControl Then
                InputC = CType(Control, OblaTec.BW2Browser.Controls.InputControl)

                If InputC.PropertyName.EndsWith("_PostalCode") OrElse
                   InputC.PropertyName.EndsWith("_City") OrElse
                   InputC.PropertyName.EndsWith("_DateStart") Then

                    Return True
                End If
            End If

            Return False

        End Function

        ''' <summary>
        ''' Writes two input controls as one Type 2 InputControl element, but only when both are
        ''' available on the web.
        ''' </summary>
        Protected Sub ExportControlTextDouble(ByVal tw As System.Xml.XmlTextWriter, ByVal Control1 As OblaTec.BW2Browser.Controls.InputControl, ByVal Control2 As OblaTec.BW2Browser.Controls.InputControl)
            If Control1.AvailableInWeb AndAlso Control2.AvailableInWeb Then
                tw.WriteStartElement("InputControl")

                Dim c1 As OblaTec.BW2Browser.Controls.InputControl = Control1
                Dim c2 As OblaTec.BW2Browser.Controls.InputControl = Control2

                ' The city control is always swapped into second place, so its property becomes
                ' Property2.
                If c1.PropertyName.EndsWith("_City") Then
                    c1 = Control2
                    c2 = Control1
                End If

                tw.WriteAttributeString("Key", c1.Name)
                ' CInt of a Boolean gives -1 for True, so Enabled and Visible are written as "-1"
                ' or "0".
                tw.WriteAttributeString("Enabled", CStr(CInt(c1.Enabled)))
                tw.WriteAttributeString("Visible", CStr(CInt(c1.Visible)))
                tw.WriteAttributeString("Type", "2")
                tw.WriteAttributeString("CaptionWidth", CStr(c1.CaptionWidth))
                tw.WriteAttributeString("CaptionHAlign", CStr(c1.ToWebHorizontalAlignment(c1.Alignment)))
                If c1.CaptionKey <> "" Then
                    tw.WriteAttributeString("CaptionKey", c1.CaptionKey)
                End If
                tw.WriteAttributeString("Property", c1.PropertyName)
                If c1.ValueFormat <> "" Then
                    tw.WriteAttributeString("Format", c1.ValueFormat)
                End If
                tw.WriteAttributeString("Property2", c2.PropertyName)
                If c2.ValueFormat <> "" Then
                    tw.WriteAttributeString("Format2", c2.ValueFormat)
                End If

                tw.WriteEndElement()
            End If
        End Sub

#Region " friend properties "

        ''' <summary>
        ''' The setter only reserves space: a larger value resizes the array to Value plus
        ''' m_Overhead slots, and the count is changed only by Add, Remove, Clear and loading.
        ''' </summary>
        Friend Property ControlCount() As Integer
            Get
                Return m_ControlCount
            End Get
            Set(ByVal Value As Integer)
                If Value > m_ControlCount Then
                    ReDim Preserve m_Controls(Value + m_Overhead - 1)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Any exception while reading the slot, such as an out-of-range index, is swallowed and
        ''' Nothing is returned.
        ''' </summary>
        Default Friend ReadOnly Property Control(ByVal Index As Integer) As Control
            Get
                Try
                    Control = m_Controls(Index)
                Catch
                End Try
            End Get
        End Property

#End Region

#Region " public properties "

        Public Property CaptionKey() As String
            Get
                Return m_CaptionKey
            End Get
            Set(ByVal Value As String)
                ' Setting a different caption key rebuilds CurrentCaption at once through
                ' SetCaption.
                If m_CaptionKey <> Value Then
                    m_CaptionKey = Value
                    Me.SetCaption()
                End If
            End Set
        End Property

        Public Property CurrentCaption() As String
            Get
                Return m_CurrentCaption
            End Get
            Set(ByVal Value As String)
                m_CurrentCaption = Value
            End Set
        End Property

        Public Property Row() As Integer
            Get
                Return m_Row
            End Get
            Set(ByVal Value As Integer)
                m_Row = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Without a container the caption is the raw key. Otherwise it is the translated key plus
        ''' any suffix starting at the last " (" of the current caption. For example, "Orders (3)"
        ''' keeps " (3)" after the new translation.
        ''' </summary>
        Friend Sub SetCaption()
            If m_Container Is Nothing Then
                m_CurrentCaption = m_CaptionKey
            Else
                Dim PlusText As String = m_CurrentCaption
                PlusText = If(PlusText, "")
                Dim pos As Integer = PlusText.LastIndexOf(" (")
                If pos >= 0 Then
                    PlusText = PlusText.Substring(pos)
                Else
                    PlusText = ""
                End If

                m_CurrentCaption = translationService.GetTranslationByKey(m_CaptionKey)
                m_CurrentCaption += PlusText
            End If
        End Sub

        ''' <summary>
        ''' Position of this instance in the container's m_Pages, or -1 if it is not there; it
        ''' assumes the container is a Container.
        ''' </summary>
        Public ReadOnly Property PageIndex() As Integer
            Get
                Return System.Array.IndexOf(CType(m_Container, Container).m_Pages, Me)
            End Get
        End Property
    End Class

End Namespace
