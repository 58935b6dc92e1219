' Provides clipboard copy and paste for a property input control, and the event-argument classes
' it uses for tooltip and popup-menu messages. Copy and Paste both go through the bound property
' m_Prop and do nothing without one. Paste first calls AllowPaste, so a business item list is only
' pasted after its first item has passed the group check. The event-argument classes keep every
' value in the base class under a string key.
Namespace Controls

    Partial Public Class InputControl

        Inherits Forms.Control
        Implements Forms.IPropertyControl


#Region "Clipboard"

        Public Sub Copy()

            If (Me.m_Prop IsNot Nothing) Then
                ' With no inner input, or no text selected in it, the whole display value is
                ' copied instead of a fragment.
                If (Me.m_Input Is Nothing OrElse Me.m_Input.SelectionLength = 0) Then
                    ' Passing True keeps the data on the clipboard after the application exits.
                    Clipboard.SetDataObject(Me.m_DisplayValue, True)
                Else
                    ' Let's forward this copy to the input control
                    Me.m_Input.Copy()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True for any string data, or for a business item list whose first item belongs
        ''' to the property's browse group; it returns False when the control is disabled.
        ''' </summary>
        Private Function AllowPaste() As Boolean

            ' Check if we have a property specified
            If Me.m_Prop Is Nothing OrElse Not Me.Enabled Then Return False

            ' Retrieve the clipboard
            Dim oData As IDataObject = Clipboard.GetDataObject()
            Dim sFormat As String = "System.String"

            ' String data is checked first, so it wins when the clipboard also holds a business
            ' item list.
            If (oData.GetDataPresent(sFormat, True)) Then

                Return True

            ElseIf (oData.GetDataPresent("CYRIVO/BusinessItemList", True) AndAlso Me.m_Prop.BrowseGUID <> "") Then

                ' We have a list of business items present in the clipboard.
                ' In this case we will paste the item that is of the group allowed
                ' to be associated to this property.
                ' However, the rule is to select the first item of the list...
                Dim aData As ArrayList = oData.GetData("CYRIVO/BusinessItemList", True)

                ' An empty list cannot be pasted, so the function falls through to False.
                If (aData.Count > 0) Then

                    Dim oTable As New Tools.Table()
                    oTable.SetBytes(aData(0))
                    ' The first row's Item_BOID selects the business object info that the group
                    ' check below tests.
                    Dim zID As Long = oTable.GetValue(0, "Item_BOID")

                    ' Check if this item belongs to the appropriate group
                    If (Me.m_App.Portal.IsInBOGroup(Me.m_Prop.BrowseGUID, Me.m_App.Portal.ConfigurationInfo.BusinessObjectInfos(zID))) Then
                        Return True
                    End If

                End If

            End If

            Return False

        End Function

        Public Sub Paste()

            If (Me.AllowPaste) Then

                Dim oData As IDataObject = Clipboard.GetDataObject()
                Dim sFormat As String = "System.String"

                ' This repeats AllowPaste's order of checks, so the branch taken here is the one
                ' that was validated.
                If (oData.GetDataPresent(sFormat, True)) Then

                    ' Without an inner input, the string is written straight to the property;
                    ' otherwise the input's own Paste handles it, including any current selection.
                    If (Me.m_Input Is Nothing) Then
                        Me.m_Prop.Value = oData.GetData(sFormat, True)
                    Else
                        Me.m_Input.Paste()
                    End If

                ElseIf (oData.GetDataPresent("CYRIVO/BusinessItemList", True) AndAlso Me.m_Prop.BrowseGUID <> "") Then


                    Dim aData As ArrayList = oData.GetData("CYRIVO/BusinessItemList", True)

                    ' The group check is not repeated here; it relies on AllowPaste having
                    ' accepted this same first item.
                    If (aData.Count > 0) Then

                        ' Note: the rule of CYRIVO is to take the first element in the list
                        Dim oTable As New Tools.Table()
                        oTable.SetBytes(aData(0))

                        ' The column read depends on the property's type: tID takes Item_ID and
                        ' tGUID takes Item_GUID. Any other type assigns nothing, but Renew still
                        ' runs.
                        If (Me.m_Prop.DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID) Then
                            Me.m_Prop.Value = oTable.GetValue(0, "Item_ID")
                        ElseIf (Me.m_Prop.DataType = BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID) Then
                            Me.m_Prop.Value = oTable.GetValue(0, "Item_GUID")
                        End If

                        Me.Renew()

                    End If

                End If

            End If

        End Sub


#End Region

#Region "Messages"

        ''' <summary>
        ''' Uses the event name "QueryTooltipText"; each property reads and writes its own key on
        ''' the base arguments.
        ''' </summary>
        <DebuggerStepThrough()> Public Class QueryTooltipText
            Inherits Forms.ControlEventArg

            Public Property Text() As String
                Get
                    Return CStr(Me("Text"))
                End Get
                Set(ByVal Value As String)
                    Me("Text") = Value
                End Set
            End Property

            Public Property Displaying() As Boolean
                Get
                    ' CBool turns a missing (Nothing) value into False.
                    Return CBool(Me("Displaying"))
                End Get
                Set(ByVal Value As Boolean)
                    Me("Displaying") = Value
                End Set
            End Property

            Public Property PropertyName() As String
                Get
                    Return CStr(Me("PropertyName"))
                End Get
                Set(ByVal Value As String)
                    Me("PropertyName") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("QueryTooltipText")
            End Sub
        End Class

        <DebuggerStepThrough()> Public Class ShowPopupMenu

            Inherits Forms.ControlEventArg

            ''' <summary>
            ''' Protected so that derived argument classes can pass their own event name to the base
            ''' class.
            ''' </summary>
            Protected Sub New(ByVal evtname As String)
                MyBase.New(evtname)
            End Sub


            Public Property IsReadOnly() As Boolean
                Get
                    Return CBool(Me("IsReadOnly"))
                End Get
                Set(ByVal Value As Boolean)
                    Me("IsReadOnly") = Value
                End Set
            End Property

            Public Property MenuItem() As Tools.MenuItem
                Get
                    Return DirectCast(Me("MenuItem"), Tools.MenuItem)
                End Get
                Set(ByVal Value As Tools.MenuItem)
                    Me("MenuItem") = Value
                End Set
            End Property

            Public Property MenuBar() As Tools.MenuBar
                Get
                    Return DirectCast(Me("MenuBar"), Tools.MenuBar)
                End Get
                Set(ByVal Value As Tools.MenuBar)
                    Me("MenuBar") = Value
                End Set
            End Property

            Public Property Position() As System.Drawing.Point
                Get
                    Dim obj As Object = Me("Position")
                    ' An unset position becomes the default Point (0, 0) rather than failing on
                    ' the cast.
                    Return If(obj Is Nothing, New System.Drawing.Point, DirectCast(obj, System.Drawing.Point))
                End Get
                Set(ByVal Value As System.Drawing.Point)
                    Me("Position") = Value
                End Set
            End Property

            Public Property PropertyName() As String
                Get
                    Return CStr(Me("PropertyName"))
                End Get
                Set(ByVal Value As String)
                    Me("PropertyName") = Value
                End Set
            End Property

            Public Sub New()
                ' NameOf yields "ShowPopupMenu", so the event name matches the class name.
                Me.New(NameOf(ShowPopupMenu))
            End Sub

        End Class

#End Region

#Region "Send Event"

#End Region

    End Class

End Namespace
