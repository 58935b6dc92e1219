' Change-request task that adds nothing of its own and takes all parent-case behaviour from
' CaseTaskBase.
Imports System.Runtime

Imports OblaTec.BW2Browser.Extensions
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Cases.Tasks
  Public Class ChangeRequestTask
    Inherits CaseTaskBase

  End Class
End Namespace
