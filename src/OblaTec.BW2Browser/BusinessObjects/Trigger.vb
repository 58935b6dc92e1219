Namespace BusinessObjects
''' <summary>
''' Binds one property's trigger statement to the properties named in its semicolon-separated
''' preconditions. It listens to their Changed events until Dispose removes the handlers.
''' </summary>
<DebuggerStepThrough()> _
Public Class Trigger
    'Dieses Objekt verbindet die Trigger-Statement Property mit der Property, für die das Statement aufzurufen ist, 
    'Wenn das Statement verändert wird. Zu den Statements gibt es evtl. Precondition-Statements, die mit Semikolon getrennt werden können.
    'Für jede Precondition, bzw. für das Trigger-Statement, wird ein Objekt dieser Klasse erzeugt und falls nötig an die entsprechenden Property Events gehängt. 
    'Mit dem Dispose einer Property wird auch dieses Objekt disposed. Dabei wird auch das Property Event wieder abgehängt.
    Private m_Triggers As Triggers
    Private m_Prop As BusinessProperty

    ''' <summary>
    ''' Starts empty so that the loops over GetUpperBound(0), which is -1 here, do nothing when
    ''' there is no precondition.
    ''' </summary>
    Private m_ListenProps() As BusinessProperty = {}

    Friend Sub New(ByVal Triggers As Triggers, ByVal p As BusinessProperty)
        m_Triggers = Triggers
        m_Prop = p
        If p.m_Info.m_TriggerPrecondition <> "" Then AnalyzePrecondition()
    End Sub

    Private Function ConditionChar(ByVal c As Char) As Boolean
        Select Case Char.ToString(c)
            Case ">", "<", "=", " " : ConditionChar = True
        End Select
    End Function

    ''' <summary>
    ''' Each statement's property path runs up to the first '&gt;', '&lt;', '=' or space. For
    ''' example, "Customer.Name&lt;&gt;''" listens to "Customer.Name".
    ''' </summary>
    Private Sub AnalyzePrecondition()
        Dim Statements() As String = Split(m_Prop.m_Info.m_TriggerPrecondition, ";")
        Dim s As String
        Dim i As Integer
        Dim p As BusinessProperty
        Dim c() As Char
        Dim c1 As Char()
        Dim c2 As Char()
        Dim lkk As Integer

        ' Sized to the statement count, because each statement yields at most one property.
        Dim listenProps(Statements.GetUpperBound(0)) As BusinessProperty
        Dim listenPropsIndex As Integer
        For i = 0 To Statements.GetUpperBound(0)
            s = Statements(i).Trim
            lkk = 0
            c = s.ToCharArray
            While (lkk <= c.GetUpperBound(0)) AndAlso Not (ConditionChar(c(lkk)))
                lkk += 1
            End While
            ' When lkk is 0 the statement starts with an operator, and c1 becomes an empty array.
            ReDim c1(lkk - 1)
            Array.Copy(c, 0, c1, 0, lkk)
            ReDim c2(c.Length - lkk - 1)
            Array.Copy(c, lkk, c2, 0, c.Length - lkk)
            s = New String(c1)
            If s <> "" Then
                ' A path that cannot be resolved throws, and that statement is skipped.
                p = Nothing
                Try
                    p = BusinessItem.GetHierarchicalProperty(m_Triggers.m_BItem, s)
                Catch
                End Try
                If Not p Is Nothing Then
                    listenProps(listenPropsIndex) = p
                    listenPropsIndex += 1
                End If
            End If
        Next
        ' Trims the array to the properties found, or leaves it empty.
        If listenPropsIndex > 0 Then
            ReDim Preserve listenProps(listenPropsIndex - 1)
            m_ListenProps = listenProps
        Else
            ReDim m_ListenProps(-1)
        End If
        For i = 0 To m_ListenProps.GetUpperBound(0)
            AddHandler m_ListenProps(i).Changed, AddressOf ListenPropChangeHandler
        Next
    End Sub

    Private Sub ListenPropChangeHandler(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        CheckCondition()
    End Sub

    ''' <summary>
    ''' Anything not matched below returns False. False, zero, Nothing and "" count as clear, but a
    ''' date is clear only when it is Nothing.
    ''' </summary>
    Private Function PropertyIsClear(ByVal p As BusinessProperty) As Boolean
        'Feststellen, ob eine Property "leer" ist. Das kann z. B. dann vorkommen, 
        'wenn ein Business Item kreiert wird, noch bevor die Properties vom Server geladen wurden.
        'Wenn also eine Property frisch geladen wird, braucht es den Trigger, 
        'wenn die Property dann gelöscht wird, braucht es ihn aber nicht.
        With p
            Select Case .DataType
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean : If Not CBool(.Value) Then Return True
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary, _
                     BusinessProperty.BusinessPropertyDataTypeEnum.tBytes : If (.Value Is Nothing) OrElse DirectCast(.Value, Byte()).Length = 0 Then Return True
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate : If .Value Is Nothing Then Return True
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal : If CDec(.Value) = 0 Then Return True
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tID, _
                     BusinessProperty.BusinessPropertyDataTypeEnum.tInteger : If CLng(.Value) = 0 Then Return True
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, _
                     BusinessProperty.BusinessPropertyDataTypeEnum.tNone, _
                     BusinessProperty.BusinessPropertyDataTypeEnum.tString : If CStr(.Value) = "" Then Return True
            End Select
        End With
    End Function

    Friend Sub CheckCondition()
        'Wird dieses Objekt durch die Vorbedingungen ausgelöst, prüft CheckCondition, 
        'ob das TriggerStatement ausgeführt werden kann:
        '-Vorbedingungen sind erfüllt, oder
        '-Wenn es ein TriggerStatement mit einer Where-Clause ist, sind alle nötigen Werte in den Properties der Einflussparameter vorhanden
        '-Wenn das Business Item noch kein Item in der Datenbank ist und das TriggerStatement mit 
        'TriggerEverytime = False konfiguriert wurde, muss die Trigger-Property noch den Wert haben, 
        'der beim Erzeugen des Business Items noch nicht bekannt war.
        'Ausserdem muss die Trigger-Property noch nicht vorher leer gewesen sein.
        'Gund: Wenn eine Property frisch geladen wird, braucht es den Trigger, 
        'wenn die Property dann gelöscht wird, braucht es ihn aber nicht.
        If m_Triggers.m_BItem.m_CreatingWithoutSubrequests Then Exit Sub

        Dim Triggers As Boolean = True
        Dim prop As BusinessProperty
        Dim i As Integer
        ' A single clear precondition property blocks the trigger.
        For i = 0 To m_ListenProps.GetUpperBound(0)
            prop = m_ListenProps(i)
            If PropertyIsClear(prop) Then Triggers = False
            If Not Triggers Then Exit For
        Next
        With m_Prop.m_Info
            ' Without TriggerEverytime, the trigger fires only on an unsaved item (ID 0), and only
            ' while its own property is still clear. For saved items it never fires.
            If .m_TriggerEverytime = False AndAlso m_Triggers.m_BItem.ID = 0 Then
                If Not PropertyIsClear(m_Prop) Then Triggers = False
            ElseIf .m_TriggerEverytime = False Then
                Triggers = False
            End If
        End With
        If Triggers Then
            With m_Prop.m_Info
                ' A statement starting with "select" is run as SQL directly. Any other statement
                ' is first resolved through SetDefaultValue.
                If .m_TriggerStatement.TrimStart.StartsWith("select", StringComparison.InvariantCultureIgnoreCase) Then
                    SetStatementValue(.m_TriggerStatement)
                Else
                    Dim dict As New Hashtable()
                    m_Triggers.m_BItem.SetDefaultValue(m_Prop, Trim(.m_TriggerStatement), dict, True)
                    If dict.Count > 0 Then
                        Dim de As DictionaryEntry
                        ' Only the first value the enumeration yields is run.
                        For Each de In dict
                            SetStatementValue(CStr(de.Value))
                            Exit For
                        Next
                    End If
                End If
            End With
        End If
    End Sub

    Private Sub SetStatementValue(ByVal Statement As String)
        Dim x As Object
        If Not m_Triggers.m_BItem.m_CreatingWithoutSubrequests Then
            Try
                ' SQL errors are swallowed. A Nothing result leaves the property unchanged.
                x = m_Triggers.m_BItem.GetSQLValue(m_Triggers.m_BItem.ReplaceSQL(Statement))
            Catch
            End Try
            If Not x Is Nothing Then
                m_Triggers.m_BItem.SetPropValue(m_Prop, x)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Must remove the same handler that AnalyzePrecondition added, or the listened properties keep
    ''' this object alive.
    ''' </summary>
    Friend Sub Dispose()
        Dim i As Integer
        For i = 0 To m_ListenProps.GetUpperBound(0)
            RemoveHandler m_ListenProps(i).Changed, AddressOf ListenPropChangeHandler
        Next
    End Sub

End Class

End Namespace
