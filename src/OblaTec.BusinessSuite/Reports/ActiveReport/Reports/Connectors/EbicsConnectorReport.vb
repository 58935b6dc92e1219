' Prepares the data for two EBICS key reports: one shows a signature key, the other an
' authentication key and an encryption key. After the data load, each binder extends the master
' table with runtime columns for the timestamp, user, partner and bank name, plus, per key, the
' version, exponent, modulus, bit lengths, hash and hash algorithm. Shared helpers in the abstract
' base first add any missing columns and later write row 0. Columns are added even when the table
' is empty, so the report layout always finds its fields, but they are filled only when a row
' exists. Key material comes from the connector configuration XML in the master row, and byte
' arrays are rendered as hex grids whose width comes from an optional ColumnsNumber column or
' defaults to 16 bytes.
#Region " Imports "

Imports Nortavex.Business.Constants
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports Nortavex.Connectivity.Ebics
Imports System.IO

#End Region

Namespace Reports.ActiveReport.Reports.Connectors
  ''' <summary>
  ''' Ebics connector report
  ''' </summary>
  Public Class EbicsConnectorReport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
      MyBase.New(R)
    End Sub

  End Class

  ''' <summary>
  ''' Base class for Ebics connector reports
  ''' </summary>
  Public MustInherit Class DataEbicsConnectorReportBase
    Inherits DataBinder

#Region " Constants "

    ''' <summary>
    ''' Number of bytes per hex line when the master row supplies no ColumnsNumber.
    ''' </summary>
    Protected Const DefaultColumnsNumber As Integer = 16

#End Region

#Region " Protected attributes "

    ''' <summary>
    ''' Set in OnAfterGetData before FillInfoColumns reads it for the hex layout.
    ''' </summary>
    Protected ColumnsNumber As Integer

#End Region

#Region " Protected methods "

    ''' <summary>
    ''' Column names are "Runtime_" + prefix + suffix, so prefix "Signature" gives
    ''' Runtime_SignatureModulus. The existence checks make repeated calls with the same prefix
    ''' harmless.
    ''' </summary>
    Protected Shared Sub AddInfoColumns(ByVal table As Tools.Table, ByVal prefix As String)

      If Not table.Columns.Exists("Runtime_" + prefix + "Version") Then
        table.Columns.Add("Runtime_" + prefix + "Version", DataTypeEnum.tString)
      End If

      If Not table.Columns.Exists("Runtime_" + prefix + "Exponent") Then
        table.Columns.Add("Runtime_" + prefix + "Exponent", DataTypeEnum.tString)
      End If

      If Not table.Columns.Exists("Runtime_" + prefix + "Modulus") Then
        table.Columns.Add("Runtime_" + prefix + "Modulus", DataTypeEnum.tString)
      End If

      If Not table.Columns.Exists("Runtime_" + prefix + "ExponentLength") Then
        table.Columns.Add("Runtime_" + prefix + "ExponentLength", DataTypeEnum.tInteger)
      End If

      If Not table.Columns.Exists("Runtime_" + prefix + "ModulusLength") Then
        table.Columns.Add("Runtime_" + prefix + "ModulusLength", DataTypeEnum.tInteger)
      End If

      If Not table.Columns.Exists("Runtime_" + prefix + "Hash") Then
        table.Columns.Add("Runtime_" + prefix + "Hash", DataTypeEnum.tString)
      End If

      If Not table.Columns.Exists("Runtime_" + prefix + "HashAlgorithm") Then
        table.Columns.Add("Runtime_" + prefix + "HashAlgorithm", DataTypeEnum.tString)
      End If
    End Sub

    ''' <summary>
    ''' Writes to row 0 only, so the table needs at least one row and AddInfoColumns must already
    ''' have run with the same prefix. Lengths are byte counts times 8: a 256-byte modulus gives
    ''' 2048.
    ''' </summary>
    Protected Shared Sub FillInfoColumns(ByVal table As Tools.Table, ByVal prefix As String, ByVal info As PublicKeyInfo, ByVal columnsNumber As Integer)

      table.SetValue(0, "Runtime_" + prefix + "Version", PrimeEbicsSecurityCodeToString(info.Version))
      table.SetValue(0, "Runtime_" + prefix + "Exponent", FormatHex(info.Exponent, columnsNumber))
      table.SetValue(0, "Runtime_" + prefix + "Modulus", FormatHex(info.Modulus, columnsNumber))
      table.SetValue(0, "Runtime_" + prefix + "ExponentLength", info.Exponent.Length * 8)
      table.SetValue(0, "Runtime_" + prefix + "ModulusLength", info.Modulus.Length * 8)
      table.SetValue(0, "Runtime_" + prefix + "Hash", FormatHex(info.Hash, columnsNumber))
      table.SetValue(0, "Runtime_" + prefix + "HashAlgorithm", HashAlgorithmToString(info.HashAlgorithm))

    End Sub

    ''' <summary>
    ''' Maps the known codes to their names; any other value yields an empty string, so the report
    ''' shows a blank version.
    ''' </summary>
    Protected Shared Function PrimeEbicsSecurityCodeToString(code As PrimeEbicsSecurityCode) As String
      Select Case code
        Case PrimeEbicsSecurityCode.A004
          Return "A004"
        Case PrimeEbicsSecurityCode.A005
          Return "A005"
        Case PrimeEbicsSecurityCode.A006
          Return "A006"
        Case PrimeEbicsSecurityCode.X001
          Return "X001"
        Case PrimeEbicsSecurityCode.X002
          Return "X002"
        Case PrimeEbicsSecurityCode.E001
          Return "E001"
        Case PrimeEbicsSecurityCode.E002
          Return "E002"
        Case Else
          Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' Nothing maps to RIPEMD-160. Otherwise the match is a case-sensitive substring test for
    ''' lowercase "sha1" or "sha256", so an upper-case name such as "SHA256" falls through to an
    ''' empty string.
    ''' </summary>
    Protected Shared Function HashAlgorithmToString(ByVal hashAlgorithm As String) As String
      If hashAlgorithm Is Nothing Then
        Return "RIPEMD-160"
      ElseIf hashAlgorithm.Contains("sha1") Then
        Return "SHA1"
      ElseIf hashAlgorithm.Contains("sha256") Then
        Return "SHA256"
      Else
        Return String.Empty
      End If
    End Function

    ''' <summary>
    ''' Same pattern as AddInfoColumns, but for the fixed columns shared by both reports.
    ''' </summary>
    Protected Shared Sub AddGeneralColumns(ByVal table As Tools.Table)

      If Not table.Columns.Exists("Runtime_DateTime") Then
        table.Columns.Add("Runtime_DateTime", DataTypeEnum.tDate)
      End If

      If Not table.Columns.Exists("Runtime_UserId") Then
        table.Columns.Add("Runtime_UserId", DataTypeEnum.tString)
      End If

      If Not table.Columns.Exists("Runtime_PartnerId") Then
        table.Columns.Add("Runtime_PartnerId", DataTypeEnum.tString)
      End If

      If Not table.Columns.Exists("Runtime_BankName") Then
        table.Columns.Add("Runtime_BankName", DataTypeEnum.tString)
      End If

    End Sub

    ''' <summary>
    ''' Writes to row 0 only, so AddGeneralColumns must have run and the table must have a row.
    ''' </summary>
    Protected Shared Sub FillGeneralColumns(ByVal table As Tools.Table, ByVal ddate As DateTime, ByVal userId As String, ByVal partnerId As String, ByVal bankName As String)
      table.SetValue(0, "Runtime_DateTime", ddate)
      table.SetValue(0, "Runtime_UserId", userId)
      table.SetValue(0, "Runtime_PartnerId", partnerId)
      table.SetValue(0, "Runtime_BankName", bankName)
    End Sub

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits. Bytes on one line are separated by two spaces,
    ''' and a newline follows every nColumns bytes, never after the last byte. For bytes 0A FF 10
    ''' with nColumns 2 the result is "0A  FF", a newline, then "10". An empty array gives an empty
    ''' string, and nColumns 0 throws DivideByZeroException once there are two or more bytes.
    ''' </summary>
    Protected Shared Function FormatHex(ByVal vb() As Byte, ByVal nColumns As Integer) As String
      Dim sb As New System.Text.StringBuilder

      For i As Integer = 0 To vb.Length - 1
        sb.Append(vb(i).ToString("X2"))
        If i + 1 < vb.Length Then
          If (i + 1) Mod nColumns = 0 Then
            sb.Append(Environment.NewLine)
          Else
            sb.Append("  ")
          End If
        End If
      Next

      Return sb.ToString()
    End Function

#End Region


  End Class

  ''' <summary>
  ''' Ebics connector INI data report
  ''' </summary>
  Public Class DataEbicsConnectorIniReport
    Inherits DataEbicsConnectorReportBase

    Public Sub New()
      MyBase.New()
    End Sub

#Region " Data overrides "

    ''' <summary>
    ''' Creates an empty master table when none was loaded, so the columns can still be added for
    ''' the layout.
    ''' </summary>
    Protected Overrides Sub OnAfterGetData()
      If TableMaster Is Nothing Then
        TableMaster = New Tools.Table
      End If

      ' ColumnsNumber is read from the first row only when both the column and a row exist.
      If TableMaster.Columns.Exists("ColumnsNumber") AndAlso TableMaster.RowCount > 0 Then
        ColumnsNumber = CInt(TableMaster.GetValue("ColumnsNumber"))
      Else
        ColumnsNumber = DefaultColumnsNumber
      End If

      ' Added before the empty-table return, so the report binds even without data.
      AddGeneralColumns(TableMaster)
      AddInfoColumns(TableMaster, "Signature")

      If TableMaster.RowCount = 0 Then
        Return
      End If

      ' Builds the configuration from the connector XML in the master row; the key info is
      ' obtained using an "Ebics" subfolder of the instance's temp path.
      Dim configuration As IEbicsConnectorConfiguration = New EbicsConnectorConfiguration(CStr(TableMaster.GetValue("ExternalConnector_ConfigXML")))
      Dim info As IniInfo = configuration.GetIniInfo(Path.Combine(Portal.CurrentInstance.TempPath, "Ebics"))
      FillGeneralColumns(TableMaster, configuration.IniTimestamp, info.UserId, info.PartnerId, configuration.BankName)
      FillInfoColumns(TableMaster, "Signature", info.SignatureKeyInfo, ColumnsNumber)

    End Sub

#End Region

  End Class


  ''' <summary>
  ''' Same flow as the INI binder, but it reads HiaInfo and HiaTimestamp and fills two key groups
  ''' instead of one.
  ''' </summary>
  Public Class DataEbicsConnectorHiaReport
    Inherits DataEbicsConnectorReportBase

    Public Sub New()
      MyBase.New()
    End Sub

#Region " Data overrides "

    Protected Overrides Sub OnAfterGetData()
      If TableMaster Is Nothing Then
        TableMaster = New Tools.Table
      End If

      If TableMaster.Columns.Exists("ColumnsNumber") AndAlso TableMaster.RowCount > 0 Then
        ColumnsNumber = CInt(TableMaster.GetValue("ColumnsNumber"))
      Else
        ColumnsNumber = DefaultColumnsNumber
      End If

      AddGeneralColumns(TableMaster)
      AddInfoColumns(TableMaster, "Authentication")
      ' Each prefix gets its own seven columns, so the two keys never overwrite each other.
      AddInfoColumns(TableMaster, "Encryption")

      If TableMaster.RowCount = 0 Then
        Return
      End If

      Dim configuration As IEbicsConnectorConfiguration = New EbicsConnectorConfiguration(CStr(TableMaster.GetValue("ExternalConnector_ConfigXML")))
      Dim info As HiaInfo = configuration.GetHiaInfo(Path.Combine(Portal.CurrentInstance.TempPath, "Ebics"))

      FillGeneralColumns(TableMaster, configuration.HiaTimestamp, info.UserId, info.PartnerId, configuration.BankName)
      FillInfoColumns(TableMaster, "Authentication", info.AuthenticationKeyInfo, ColumnsNumber)
      FillInfoColumns(TableMaster, "Encryption", info.EncryptionKeyInfo, ColumnsNumber)

    End Sub

#End Region

  End Class

End Namespace
