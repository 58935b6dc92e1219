' Works out whether a form container or control is hidden, read-only or writable for the current
' user, and persists the role rules behind that decision. Protector belongs to one container, or
' to one control in it, and keeps the result in m_Protected and m_RoleProtection. CheckProtected
' combines the visibility flags, the RoleProtector's answer for the container's business item and
' an optional pre-layout event, then hands the level to SetProtectionLevel. SetProtectionLevel
' also marks the owner protected when an ancestor is protected. RoleProtector holds the role
' rules, evaluates them for the portal user, and writes them to binary streams and to the XML
' layout export.
Option Strict On
Option explicit on
Imports System.IO

Namespace Forms

''' <summary>
''' When m_Control is Nothing the protector stands for the container itself; otherwise it stands for
''' that control inside the container.
''' </summary>
Friend Class Protector
	Dim m_Container as controlcontainer
	Dim m_Control as Control
		
	''' <summary>
	''' The rules come from the container's data provider portal; with no provider the portal is
	''' Nothing, and Protection then always answers ReadWrite.
	''' </summary>
	Friend m_Roles As RoleProtector
	Dim m_Protected As Boolean
        Dim m_RoleProtection As RoleProtector.ProtectionLevel
        ''' <summary>
        ''' Either flag being False makes CheckProtected mark the owner protected outside edit mode,
        ''' before any role is evaluated.
        ''' </summary>
        Friend m_Visible As Boolean = True
        Friend m_InnerVisible As Boolean = True
        Friend Sub New( Container As ControlContainer,Optional ByVal Control As Control = Nothing)

		m_Container = Container
		m_Control = Control
            m_Roles = New RoleProtector(Container.ControlDataProvider?.Portal)
        End Sub

        ''' <summary>
        ''' Layout is a version byte of 1, an Int32 count of Int64 entries (written as zero), then
        ''' the role rules.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As BinaryWriter)
        bw.Write(CByte(1))
            bw.Write(0)
            m_Roles.WriteToStream(bw)
        End Sub
        ''' <summary>
        ''' The Int64 entries counted in the stream are read and discarded; role data is read only
        ''' when the version byte is above zero, so streams with version 0 leave m_Roles as it was.
        ''' </summary>
        Friend Sub ReadFromStream(ByVal br As BinaryReader)
            Dim v As Integer = br.ReadByte
            Dim i As Integer
            For i = 0 To br.ReadInt32 - 1
                br.ReadInt64()
            Next
            If v > 0 Then m_Roles.ReadFromStream(br)
        End Sub
        ''' <summary>
        ''' With no export context nothing is written, so the Security attribute appears only in
        ''' context-driven exports.
        ''' </summary>
        Public Overridable Sub ExportLayout(tw As Xml.XmlTextWriter, Context As OblaTec.BW2Browser.BusinessObjects.ExportContext)
            If Context IsNot Nothing Then
                If m_Roles IsNot Nothing Then m_Roles.ExportLayout(tw, Context)
            End If
        End Sub
        Public ReadOnly Property IsProtected() As Boolean
            Get
                Return m_Protected
            End Get
        End Property
        Public Function ProtectionLevel() As RoleProtector.ProtectionLevel
            Return m_RoleProtection
        End Function

        ''' <summary>
        ''' m_Protected is reset first; in edit mode nothing else runs, so the owner stays
        ''' unprotected and m_RoleProtection keeps its previous value.
        ''' </summary>
        Friend Sub CheckProtected(Optional ByVal MinProtectionLevel As RoleProtector.ProtectionLevel = RoleProtector.ProtectionLevel.ReadWrite)
            m_Protected = False
            If m_Container.InEditmode = False Then
                If m_Visible = False Then
                    m_Protected = True
                    Exit Sub
                End If

                If m_InnerVisible = False Then
                    m_Protected = True
                    Exit Sub
                End If
                ' Enum order is FullProtection 0, Read 1, ReadWrite 2, so the smaller value is the
                ' stricter one: roles giving Read with a requested ReadWrite yield Read, and roles
                ' giving ReadWrite with a requested Read also yield Read.
                MinProtectionLevel = CType(math.Min(CByte(m_Roles.Protection(m_Container.BusinessItem)), CByte(MinProtectionLevel)), RoleProtector.ProtectionLevel)

                ' Only container-level protectors raise the event, so handlers of
                ' CheckContainerVisibility can replace the level for a whole container; the
                ' container's name is passed, or an empty string when it is not a Container.
                If m_Control Is Nothing Then
                    Dim E As New ControlEventArg("CheckContainerVisibility", Nothing)
                    E.Argument("ProtectionLevel")=MinProtectionLevel
                    If TypeOf m_Container Is Container Then
                        E.Argument("ContainerName")=CType(m_Container, Container).Name
                    Else
                        E.Argument("ContainerName")=""
                    End If
                    m_Container.RaisePreLayoutControlEvent(m_Container.Host, E)
                    MinProtectionLevel = CType(E.Argument("ProtectionLevel"), RoleProtector.ProtectionLevel)
                End If
                SetProtectionLevel(MinProtectionLevel)
            End If
        End Sub
        ''' <summary>
        ''' m_Protected is not cleared here, so a True left by an earlier call persists unless
        ''' CheckProtected reset it first.
        ''' </summary>
        Friend Sub SetProtectionLevel(val As RoleProtector.ProtectionLevel)
            m_RoleProtection = val
            If m_RoleProtection = RoleProtector.ProtectionLevel.FullProtection Then
                m_Protected = True
                Exit Sub
            End If
            ' Ancestors are judged by their stored IsProtected, so a parent must be checked before
            ' its children for the protection to pass down; one protected ancestor anywhere up the
            ' chain is enough.
            If m_Control Is Nothing Then
                If TypeOf m_Container Is Container Then
                    Dim C As Container = CType(m_Container, Container)
                    Dim P As Container = C.Parent
                    Do While P IsNot Nothing
                        If P.m_Protector.IsProtected = True Then
                            m_Protected = True
                            Exit Sub
                        End If
                        P = P.Parent
                    Loop
                End If
            Else
                Dim C As Control = m_Control
                Dim P As Control = C.Parent
                Do While P IsNot Nothing
                    If P.m_Protector.IsProtected = True Then
                        m_Protected = True
                        Exit Sub
                    End If
                    P = P.Parent
                Loop
            End If
        End Sub
    End Class

    Public Class RoleProtector
        Dim m_Active As Boolean = False
        ''' <summary>
        ''' Not read anywhere in the shown code.
        ''' </summary>
        Dim m_OverHead As integer = 5

        Public Enum ProtectionLevel As byte
            'not visible, not accesible in edit mode
            FullProtection
            'only visible and readonly in edit mode
            Read
            'only visible and writable in editmode
            ReadWrite
        End Enum
        Friend Enum RoleProtectorAccess As byte
            Read
            ReadWrite
        End Enum

        ''' <summary>
        ''' One rule: a role id, an optional statement, and the access granted when the rule
        ''' matches; an empty Statement means role membership alone decides.
        ''' </summary>
        Friend Structure RoleProtectorItem
            Dim GUID As String
            Dim Statement As String
            Dim Access As RoleProtectorAccess
            ''' <summary>
            ''' Nothing strings are written as empty strings, so after a round trip they come back
            ''' as "" rather than Nothing, which Protection treats as a role-only rule.
            ''' </summary>
            Friend Sub WriteToStream(ByVal bw As BinaryWriter)
                If GUID Is Nothing Then
                    bw.Write("")
                Else
                    bw.Write(GUID)
                End If

                If Statement Is Nothing Then
                    bw.Write("")
                Else
                    bw.Write(Statement)
                End If
                bw.Write(CByte(Access))
            End Sub
            Friend Sub ReadFromStream(ByVal br As BinaryReader)
                GUID=br.ReadString
                Statement=br.ReadString
                Access=CType(br.ReadByte, RoleProtectorAccess)
            End Sub
            ''' <summary>
            ''' Produces id:R or id:RW, followed by :Base64(statement) when a statement exists, for
            ''' example a ReadWrite rule with a statement gives id:RW:encoded.
            ''' </summary>
            Public Function GetExportSecurity() As String
                GetExportSecurity = GUID & ":R"
                Select Case Access
                Case RoleProtectorAccess.ReadWrite 
                    GetExportSecurity &= "W"
                End Select
                If Statement<>"" Then GetExportSecurity &= ":" & Textconverter.Base64Encode(Statement)
            End Function
        End Structure
        Dim m_Items(5) As RoleProtectorItem
        Dim m_Count As Integer
        Dim m_Portal as Portal
        Friend Sub New( Portal As Portal )
            m_Portal = Portal
        End Sub
        Friend Sub Clear()
            ReDim m_Items(5)
            m_Count = 0
        End Sub
        ''' <summary>
        ''' The array is sized exactly to the rows, so an empty table leaves no items; Access must
        ''' hold a value convertible to Byte.
        ''' </summary>
        Friend Sub SetTable(tb As Tools.Table)
            ReDim m_Items(tb.RowCount - 1)
            m_Count = 0
            Dim i As Integer
            For i=0 to tb.RowCount - 1
                m_Items(m_Count).GUID = CStr(tb.GetValue(i, "Role_Guid"))
                m_Items(m_Count).Statement = CStr(tb.GetValue(i, "SQLStatement"))
                m_Items(m_Count).Access =  CType(CByte(tb.GetValue(i, "Access")), RoleProtectorAccess)
                m_Count = m_Count + 1
            Next
        End Sub
        ''' <summary>
        ''' Columns match the names SetTable reads, so the table can be passed back to SetTable.
        ''' </summary>
        Friend Function GetTable() As Tools.Table
            dim Table As New Tools.Table
            Table.Columns.Add("Role_Guid", Global.OblaTec.BW2Global.DataTypeEnum.tUniqueID)
            Table.Columns.Add("Access", Global.OblaTec.BW2Global.DataTypeEnum.tByte)
            Table.Columns.Add("SQLStatement", Global.OblaTec.BW2Global.DataTypeEnum.tByteArray)
            Table.Rows.Add(m_Count)
            dim i As integer
            For i = 0 To m_Count - 1
                Table.SetValue(i, "Role_Guid", m_Items(i).GUID)
                Table.SetValue(i, "Access", m_Items(i).Access)
                Table.SetValue(i, "SQLStatement", m_Items(i).Statement)
            Next
            Return Table
        End Function
        ''' <summary>
        ''' Writes nothing when there are no rules or the rules are inactive; otherwise rules are
        ''' joined with semicolons into one Security attribute.
        ''' </summary>
        Public Overridable Sub ExportLayout(tw As Xml.XmlTextWriter, Context As OblaTec.BW2Browser.BusinessObjects.ExportContext)
            If m_Count = 0 Then Exit Sub
            If m_Active = False Then Exit Sub
            Dim SB As New Text.StringBuilder
            Dim i As Integer
            For i = 0 To m_Count - 1
                If i > 0 Then SB.Append(";")
                SB.Append(m_Items(i).GetExportSecurity)
            Next
            tw.WriteAttributeString("Security", SB.ToString)
        End Sub
        Friend Property Active() As Boolean
            Get
                Return m_Active
            End Get
            Set(ByVal Value As Boolean)
                m_Active = Value
            End Set
        End Property
        ''' <summary>
        ''' Without a portal, or while inactive, everything is writable. Otherwise the strongest
        ''' grant wins, in three passes: role-only rules, then statement rules granting ReadWrite,
        ''' then statement rules granting Read. With no match the result is FullProtection.
        ''' </summary>
        Friend Function Protection(ByVal item As IControlDataProvider,Optional Dict As System.Collections.IDictionary=Nothing) As ProtectionLevel

            If m_Portal Is Nothing OrElse m_Active = False Then 
                Protection = ProtectionLevel.ReadWrite
            Else
                Dim CurrentAccess As ProtectionLevel = ProtectionLevel.FullProtection
                Dim i As Integer
                For i=0 to m_Count - 1
                    ' A role-only ReadWrite match returns at once; a Read match only lowers the
                    ' fallback to Read and the loop goes on looking for a writable rule.
                    If m_Items(i).Statement = "" Then
                        If m_Portal.User.IsInRole(m_Items(i).GUID)=True Then
                            If m_Items(i).Access = RoleProtectorAccess.ReadWrite Then
                                Protection = ProtectionLevel.ReadWrite
                                Exit Function
                            Else
                                CurrentAccess = ProtectionLevel.Read
                            End If
                        End If
                    End If
                Next
                Dim statements(m_Count-1) As String
                Dim ind = 0
                ' Statement rules need a data provider to fill in the statement, so with item
                ' Nothing only role-only rules count.
                If Not item is Nothing Then
                    For i=0 To m_Count - 1
                        If m_Items(i).Statement <> "" Then
                            If m_Items(i).Access = RoleProtectorAccess.ReadWrite  Then
                                If m_Portal.User.IsInRole(m_Items(i).GUID)=True  Then
                                    Dim resultitem As Object
                                    Try
                                        Dim res = item.ReplaceSQL(m_Items(i).Statement,True,Dict,True)
                                        resultitem = Nothing
                                        ' Text beginning with select is queued to be run later in
                                        ' one batch; any other text is evaluated as a boolean
                                        ' condition, and False becomes Nothing so it grants
                                        ' nothing.
                                        If res.StartsWith("select", StringComparison.InvariantCultureIgnoreCase) Then
                                            statements(ind) = res
                                            ind += 1
                                        Else
                                            resultitem = Iif(Textconverter.EvalBool(Textconverter.EvalCondition(res)),True,Nothing)
                                        End If
                                        If  resultitem IsNot Nothing Then
                                            Protection = ProtectionLevel.ReadWrite
                                            Exit Function
                                        End If 
                                    Catch ex As Exception
                                        ' A rule whose substitution or evaluation throws is logged
                                        ' and skipped, and the remaining rules are still tried.
                                        m_Portal.Trace.Log(ex,item)
                                    End Try
                                End If
                                                
                            End If
                        End If
                    Next
                    ' The queued queries run together; any query returning a non-Nothing value
                    ' grants ReadWrite.
                    If ind > 0 Then
                        ReDim Preserve statements(ind - 1)
                        Dim objs() As Object = m_Portal.GetSQLValues(statements)
                        If objs IsNot Nothing Then
                            For i=0 to objs.GetUpperBound(0)
                                If objs(i) IsNot Nothing Then
                                    Protection = ProtectionLevel.ReadWrite
                                    Exit Function
                                End If
                            Next
                        End If
                    End If
                    ' The buffer is reset so that ReadWrite queries already run are not sent again
                    ' with the Read queries.
                    ind = 0
                    ReDim statements(m_Count - 1)
                    ' Read statement rules are tried only if no role-only rule already granted
                    ' Read, because a match here could give nothing more than Read.
                    If CurrentAccess = ProtectionLevel.FullProtection Then
                        For i=0 To m_Count - 1
                            If m_Items(i).Statement <> "" Then
                                If m_Items(i).Access = RoleProtectorAccess.Read Then
                                    If m_Portal.User.IsInRole(m_Items(i).GUID)=True Then
                                        Try
                                            Dim res = item.ReplaceSQL(m_Items(i).Statement,True,Dict,True)
                                            Dim resultitem As Object
                                            resultitem = Nothing
                                            If res.StartsWith("select", StringComparison.InvariantCultureIgnoreCase) Then
                                                statements(ind) = res
                                                ind += 1
                                            Else
                                                resultitem = Iif(Textconverter.EvalBool(Textconverter.EvalCondition(res)),True,Nothing)
                                            End If
                                            If  resultitem IsNot Nothing Then
                                                Protection = ProtectionLevel.Read
                                                Exit Function
                                            End If 
                                        Catch ex As Exception
                                            m_Portal.Trace.Log(ex,item)
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If ind > 0 Then
                        ReDim Preserve statements(ind - 1)
                        Dim objs() As Object = m_Portal.GetSQLValues(statements)
                        If objs IsNot Nothing Then
                            For i=0 to objs.GetUpperBound(0)
                                If objs(i) IsNot Nothing Then
                                    Protection = ProtectionLevel.Read
                                    Exit Function
                                End If
                            Next
                        End If
                    End If
               End If
               ' Reached when nothing returned early, for example a role-only Read match followed
               ' by a writable query returning no value yields Read.
               Protection = CurrentAccess
            End If

        End Function
        ''' <summary>
        ''' Layout is an Int32 of 0, an active byte, the rule count, then each rule.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As BinaryWriter)
            bw.Write(0)
            bw.Write(CByte(m_Active))
            bw.Write(m_Count)
            Dim i As Integer
            For i = 0 To m_Count - 1
                m_Items(i).WriteToStream(bw)
            Next
        End Sub
        Friend Sub ReadFromStream(ByVal br As BinaryReader)
            br.ReadInt32()
            ' Any nonzero byte reads as active, and the leading Int32 is skipped unread.
            m_Active = br.ReadByte<>0
            m_Count = br.ReadInt32
            ' The array is sized to the stored count, so a count of zero leaves an empty array and
            ' the loop does nothing.
            ReDim m_Items(m_Count -1)
            Dim i As Integer
            For i = 0 To m_Count - 1
                m_Items(i).ReadFromStream(br)
            Next
        End Sub
    End Class
End Namespace
