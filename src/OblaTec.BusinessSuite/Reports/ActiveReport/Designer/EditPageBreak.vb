' Exposes the Enabled flag of a report PageBreak control as a single boolean designer property.
' SetControl loads the flag from the control under m_IgnorePropertyChange, so the loading is not
' taken as an edit. OnPropertyChanged writes later edits back to the control before handing them
' to the base handler. Edits made before SetControl are not applied, since m_Control is still
' Nothing.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports GrapeCity.ActiveReports.SectionReportModel

Namespace Reports.ActiveReport.Designer
  Friend Class EditPageBreak
    Inherits EditBase


#Region "Internal - Methods"

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Creates all required properties for the edited contol
    ''' </summary>
    ''' 
    '''--------------------------------------------------------------------------------
    Protected Overrides Sub OnCreate()

      MyBase.OnCreate()

      Properties.Add("Enabled", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''   Initialize the control
    ''' </summary>
    ''' <param name="Control"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Friend Overrides Sub SetControl(ByVal Control As Object)

      ' Set before MyBase.SetControl so that the base already sees the object kind.
      m_Type = Type.Control
      MyBase.SetControl(Control)

      Try

        m_IgnorePropertyChange = True
        ' A control that is not a PageBreak throws InvalidCastException here; the Finally block
        ' still clears the flag.
        m_Control = CType(Control, PageBreak)

        Properties("Enabled").ManagedValue = m_Control.Enabled

      Finally
        m_IgnorePropertyChange = False
      End Try

    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''  Reacts on property change
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="OldValue"></param>
    ''' 
    '''--------------------------------------------------------------------------------
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

      ' Other property names fall through the Select and reach only the base handler.
      If (Not m_IgnorePropertyChange) AndAlso (m_Control IsNot Nothing) Then

        Select Case sender.Name
          Case "Enabled" : m_Control.Enabled = CBool(sender.Value)
        End Select

        MyBase.OnPropertyChanged(sender, OldValue)

      End If

    End Sub

#End Region

#Region "Private - Members"

    Private m_Control As PageBreak = Nothing

#End Region

  End Class
End Namespace
