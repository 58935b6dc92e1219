' Keeps SMS templates consistent on save: the subject is rebuilt from the remarks each time, and a
' template assigned to neither personnel nor a team is rejected. New templates get a current-date
' placeholder as their start base.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Activities
    Public Class SmsTemplate : Inherits ActivityTemplate

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            If Not Cancel Then
                Dim text As String = CStr(Me.Properties("ActivityTemplate_Remarks").Value)
                If Not String.IsNullOrEmpty(text) Then
                    ' The cut comes before replacing line breaks, and each CRLF becomes one space,
                    ' so 50 characters holding two CRLFs give a 48-character subject.
                    text = Left(text, 50).Replace(vbCrLf, " ")
                End If
                Me.Properties("ActivityTemplate_Subject").Value = text
            End If

            If Not (Cancel OrElse Me.IsAssignedToPersonnel OrElse Me.IsAssignedToTeam) Then
                Cancel = True
                Throw New BW2DataMissingException(Me.Properties("ActivityTemplate_AssignedTo_Personnel_ID"), Nothing, Nothing)
            End If

        End Sub

        Protected Overrides Sub SetDefaultValues()
            Me.Properties("ActivityTemplate_DateStart_Base").Value = "[{CurrentDate}]"
        End Sub

        Protected Overrides ReadOnly Property GeneratedBusinessObjectGuid As String
            Get
                Return Nortavex.Business.Constants.Activities.Objects.Sms.Guid
            End Get
        End Property
    End Class
End Namespace
