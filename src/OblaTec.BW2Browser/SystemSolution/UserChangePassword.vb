Imports System.Security.Cryptography
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.BusinessProperty
Imports OblaTec.BW2Browser.Tools

Namespace SystemSolution
    Public Class UserChangePassword
        Inherits BusinessItem

        ''' <summary>
        ''' Declares the dialog's in-memory fields, none bound to a table column, and defaults the
        ''' target user to the logged-in user, so the dialog changes the caller's own password
        ''' unless SetUserID picks someone else before layout.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            '
            'Properties
            '
            With Properties.Add("Runtime_User_ID", BusinessPropertyDataTypeEnum.tID, True)
            End With
            With Properties.Add("Runtime_OldPassword", BusinessPropertyDataTypeEnum.tString, True)
            End With
            With Properties.Add("Runtime_NewPassword", BusinessPropertyDataTypeEnum.tString, True)
            End With
            With Properties.Add("Runtime_PasswordValidation", BusinessPropertyDataTypeEnum.tString, True)
            End With
            With Properties.Add("Runtime_PasskeyCreationDate", BusinessPropertyDataTypeEnum.tDate, True)
            End With
            With Properties.Add("Runtime_PasskeyLastUsedDate", BusinessPropertyDataTypeEnum.tDate, True)
            End With
            '
            ' Default values
            '  
            Properties("Runtime_User_ID").Value = Portal.User.ID
        End Sub

        ''' <summary>
        ''' Assigned in OnLayout, so the passkey button handlers depend on layout having run before
        ''' any click arrives.
        ''' </summary>
        Private windowsHelloAuthService As IWindowsHelloAuthService

        Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
            ' Dispatches on control name and then event name; only Click events on the four
            ' buttons below do anything.
            Select Case sender.Name
                Case "ButtonOK"
                    Select Case e.Name
                        Case "Click"
                            ' UpdatePassword throws on any failed check, so the success message
                            ' and the OK result are reached only after the new hash has been
                            ' written.
                            UpdatePassword()
                            ShowInformation(Of IInteractive)("PasswordSuccessfullyChanged")
                            DialogResult = BW2DialogResult.OK
                    End Select
                Case "ButtonGenerate"
                    Select Case e.Name
                        Case "Click"
                            ' The generated password is put into both the new and the confirmation
                            ' field so the equality check in UpdatePassword passes. Clearing the
                            ' password character shows it in plain text, and disabling both inputs
                            ' keeps the shown value from being edited.
                            Dim password As String = GetInitialPassword()
                            CType(Properties("Runtime_NewPassword").FindControl(), Controls.InputControl).SetPasswordChar("")
                            CType(Properties("Runtime_NewPassword").FindControl(), Controls.InputControl).Enabled = False
                            CType(Properties("Runtime_PasswordValidation").FindControl(), Controls.InputControl).Enabled = False
                            Properties("Runtime_NewPassword").Value = password
                            Properties("Runtime_PasswordValidation").Value = password
                    End Select
                Case "ActivatePasskeyButton"
                    Select Case e.Name
                        Case "Click"
                            ' Registration runs on a worker task, so the click handler returns
                            ' before it finishes. Failures are logged and rethrown as localizable
                            ' exceptions: one key when the platform does not support it, and
                            ' another for anything else.
                            Task.Run(Async Function()
                                         Try
                                             Await windowsHelloAuthService.RegisterWindowsHelloAsync()
                                             ' On success the creation date is set to today and
                                             ' the two buttons swap, so only deletion is offered
                                             ' while a passkey exists.
                                             Properties("Runtime_PasskeyCreationDate").Value = DateTime.Today
                                             Host("ActivatePasskeyButton").Enabled = False
                                             Host("DeletePasskeyButton").Enabled = True
                                         Catch ex As NotSupportedException
                                             Portal.Trace.Log(ex.Message, Me)
                                             Throw New Nortavex.LocalizableException("WinHelloNotSupportedError")
                                         Catch ex As Exception
                                             Portal.Trace.Log(ex.Message, Me)
                                             Throw New Nortavex.LocalizableException("UnableRegisterWindowsHello")
                                         End Try
                                     End Function) _
                                .ContinueWith(Async Function(t)
                                                  ' Runs only when the registration task faulted, on
                                                  ' the scheduler captured at click time, and hands
                                                  ' that faulted task to ExecuteAsInteractiveAsync.
                                                  Await ExecuteAsInteractiveAsync(Of IInteractive)(Function(interactive) t)
                                              End Function, Threading.CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.FromCurrentSynchronizationContext)

                    End Select
                Case "DeletePasskeyButton"
                    Select Case e.Name
                        Case "Click"
                            Try
                                ' Unregisters for the logged-in user, not for Runtime_User_ID.
                                ' Dates and buttons are reset only if the call returns without
                                ' throwing.
                                windowsHelloAuthService.UnRegisterWindowsHello(Portal.User.ID)

                                Properties("Runtime_PasskeyCreationDate").Value = Nothing
                                Properties("Runtime_PasskeyLastUsedDate").Value = Nothing

                                Host("ActivatePasskeyButton").Enabled = True
                                Host("DeletePasskeyButton").Enabled = False
                            Catch ex As Exception
                                Portal.Trace.Log(ex.Message, Me)
                                Throw New Nortavex.LocalizableException("UnableUnRegisterWindowsHello")
                            End Try
                    End Select
            End Select
        End Sub


        '---------------------------------------------------------------------------------------------------
        ' Layout
        '---------------------------------------------------------------------------------------------------

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' When editing another user the old password is not checked, so its field shows a
            ' fixed placeholder and is read-only. The generate button is offered only in that
            ' case.
            If ChangePasswordForAnotherUser Then
                Properties("Runtime_OldPassword").OverrideReadOnly("...")
                Properties("Runtime_OldPassword").ReadOnly = True
                Host("ButtonGenerate").Visible = True
            Else
                Host("ButtonGenerate").Visible = False
            End If

            ' The passkey service is resolved here and kept in the field for the click handlers. A
            ' non-Nothing result from GetCreationAndLastUsedDates means a passkey exists, so its
            ' two dates are shown and activation is disabled. Otherwise deletion is disabled.
            windowsHelloAuthService = Nortavex.ContainerFactory.GetItem(Of IWindowsHelloAuthService)()
            Dim creationAndUsedDate = windowsHelloAuthService.GetCreationAndLastUsedDates(Portal.User.ID)
            If creationAndUsedDate IsNot Nothing Then
                Properties("Runtime_PasskeyCreationDate").Value = creationAndUsedDate?.Item1
                Properties("Runtime_PasskeyLastUsedDate").Value = creationAndUsedDate?.Item2

                Host("ActivatePasskeyButton").Enabled = False
            Else
                Host("DeletePasskeyButton").Enabled = False
            End If

            ' The window caption gets the target user's display text in parentheses, so an
            ' administrator can see whose password is being changed.
            Host.CaptionKey = BusinessObject.CurrentCaption & " (" & Properties("Runtime_User_ID").GetDisplayText("Medium", "*") & ")"
        End Sub

        '---------------------------------------------------------------------------------------------------
        ' PUBLIC OBJECT INTERFACE FOR CHANGING PASSWORD
        '---------------------------------------------------------------------------------------------------

        Public Sub SetUserID(UserID As Long)
            ' A caller who is not a portal administrator may only pass their own ID. Any other ID
            ' throws before the property is touched.
            If Not Portal.User.IsPortalSaaSAdministrator AndAlso UserID <> Portal.User.ID Then
                Throw New BW2Global.BW2SecurityException("Only portal administrator can change passwords for other users")
            End If

            Properties("Runtime_User_ID").Value = UserID
        End Sub

        Private ReadOnly Property ChangePasswordForAnotherUser() As Boolean
            Get
                ' True whenever the target ID differs from the logged-in user. This flag decides
                ' whether the old password, the change frequency and the history are checked.
                Return CType(Properties("Runtime_User_ID").Value, Long) <> Portal.User.ID
            End Get
        End Property

        'This method updates the password for the current user or another user
        Private Sub UpdatePassword()
            Dim UserID As Long = CType(Properties("Runtime_User_ID").Value, Long)

            ' The rights check is repeated here because Runtime_User_ID is an ordinary property
            ' and could change after SetUserID.
            If ChangePasswordForAnotherUser And Not Portal.User.IsPortalSaaSAdministrator Then
                Throw New InvalidOperationException("Chaning password for another user requires administrator rights")
            End If

            ' The left join still returns the user row when no personnel record exists. In that
            ' case the personnel name columns are empty, and AssertPasswordValid skips empty
            ' prohibited strings.
            Dim t As Table = GetTable("SELECT * FROM tbw2Users LEFT JOIN terpPersonnels ON Personnel_ID = User_ID WHERE User_ID = " & UserID)
            If t.RowCount = 0 Then
                Throw New BW2Global.BW2Exception("PasswordNoUserSelected")
            End If

            Dim NewPassword As String = CType(Properties("Runtime_NewPassword").Value, String)
            If NewPassword <> CType(Properties("Runtime_PasswordValidation").Value, String) Then
                Throw New BW2Global.BW2Exception("Password1<>Password2")
            End If

            '
            ' check old password by comparing SHA1 hashes
            '
            If Not ChangePasswordForAnotherUser Then 'user changes his own password
                Dim uph As String = CStr(t.GetValue(0, "User_PasswordHash"))
                Dim pwd As String = CStr(Properties("Runtime_OldPassword").Value)
                ' If both the entered old password and the stored hash are empty, the account has
                ' no password and the comparison is skipped. Otherwise the SHA1 hash of the
                ' entered text must equal the stored hash exactly.
                If pwd <> "" OrElse uph <> "" Then
                    If BW2Global.Security.CryptoProvider.GetPasswordHashSHA1(pwd) <> uph Then
                        Throw New BW2Global.BW2Exception("PasswordOldInvalid")
                    End If
                End If
            End If

            '
            ' validate new password
            '
            If Portal.RegistryEntryBoolean("8d81480a-d028-4b96-a9b6-9ead2d20ae47") Then ' password validation
                ' Stays Nothing when changing another user's password, which makes
                ' AssertPasswordValid skip the history comparison.
                Dim hashHistory As String = Nothing

                If Not ChangePasswordForAnotherUser Then
                    hashHistory = CStr(t.GetValue(0, "User_PasswordHashHistory"))
                    Dim pwdDate As Date = CDate(t.GetValue(0, "User_PasswordDate"))
                    Dim initialPassword As String = CStr(t.GetValue(0, "User_PasswordInitial"))

                    ' Rejects a second change within one day of User_PasswordDate unless
                    ' User_PasswordInitial is set. SavePasswordToDBScript sets that flag on
                    ' resets, so a user can replace a reset password right away.
                    If pwdDate.AddDays(1) > Date.Now AndAlso String.IsNullOrEmpty(initialPassword) Then
                        Throw New BW2Global.BW2Exception("PasswordValidationChangeFrequence")
                    End If
                End If

                ' The user's names, short name and login code may not appear anywhere in the new
                ' password, compared without regard to case.
                Dim prohibitedStrings As String() = New String() {
                    CStr(t.GetValue("Personnel_LastName")),
                    CStr(t.GetValue("Personnel_FirstName")),
                    CStr(t.GetValue("Personnel_ShortName")),
                    CStr(t.GetValue("User_Code"))
                }

                AssertPasswordValid(NewPassword, prohibitedStrings, hashHistory)
            End If

            '
            ' save password hashes to the database
            '
            Using dbs As Database.DBScript = Application.CreateDBScript
                ' The update and the server event are queued in one script that opens a
                ' transaction and commits it on Execute, so both are applied together or neither
                ' is.
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                SavePasswordToDBScript(dbs, UserID.ToString, NewPassword, ChangePasswordForAnotherUser)

                ' Queues a notification event about the changed user, sent by the logged-in user,
                ' as part of the same script.
                Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.AsyncNotificationEvent, UserID, Portal.GetItemBOID(UserID), Portal.User.ID, Long.MaxValue, "", "")

                dbs.Execute()
            End Using

        End Sub

        '---------------------------------------------------------------------------------------------------
        ' INTERNAL CLASS INTERFACE FOR CREATING NEW USERS FROM IMPORT, CATALOG MAINTENANCE AND SIMILAR
        '---------------------------------------------------------------------------------------------------

        Friend Shared Function UpdatePassword(dbs As Database.DBScript, userID As String, Optional pwd As String = Nothing) As String
            ' With no password given, a random one is generated. Either way it is stored as a
            ' reset, with the initial flag set, and no validation rules are applied. The SQL is
            ' only added to dbs, so the caller must execute the script.
            If pwd Is Nothing Then
                pwd = GetInitialPassword()
            End If

            SavePasswordToDBScript(dbs, userID, pwd, True)

            ' return password so that it could be mailed to the user for example
            Return pwd
        End Function

        Private Shared Sub SavePasswordToDBScript(dbs As Database.DBScript, userID As String, pwd As String, isPasswordReset As Boolean)
            ' create hash
            Dim passwordHash As String = String.Empty
            Dim shortHash As String = String.Empty

            ' A Nothing or empty password stores empty strings for both hashes, which the old
            ' password check in UpdatePassword treats as an account without a password.
            If Not String.IsNullOrEmpty(pwd) Then
                passwordHash = BW2Global.Security.CryptoProvider.GetPasswordHashSHA1(pwd)
                shortHash = GetPasswordShortHash(pwd)
            End If

            Dim isInitialText As String = "NULL"

            If isPasswordReset Then
                ' '*' marks a password set by a reset or by an administrator, while NULL marks one
                ' the user chose. The frequency rule in UpdatePassword reads this flag.
                isInitialText = "'*'"
            End If

            ' The short hash is prepended to the history, separated by ';', and the column is cut
            ' to 200 characters, so the oldest entries drop off the end.
            dbs.AddSQL("UPDATE tbw2Users SET " &
                            "User_PasswordInitial = " & isInitialText & ", " &
                            "User_PasswordDate = GETDATE(), User_PasswordHash = @1, " &
                            "User_PasswordHashHistory = LEFT(@2 + ';' + COALESCE(User_PasswordHashHistory, ''), 200) " &
                       "WHERE User_ID = @3", passwordHash, shortHash, userID)
        End Sub

        Private Shared Function GetInitialPassword() As String
            Dim pwd As String = ""

            Using r As RandomNumberGenerator = RandomNumberGenerator.Create()
                ' The length is drawn from PasswordMinLength up to and including
                ' PasswordMaxLength, because the upper bound passed in is exclusive.
                For i As Integer = 1 To GetSecureRandomNumber(r, PasswordMinLength, PasswordMaxLength + 1)
                    ' j is drawn from 0 to 62: 0-9 for digits, 10-35 for uppercase, 36-61 for
                    ' lowercase and 62 for the underscore. The first three characters are forced
                    ' to a digit, an uppercase letter and a lowercase letter, which meets the
                    ' three-class rule in AssertPasswordValid.
                    Dim j As Integer = GetSecureRandomNumber(r, 0, 63)
                    If i = 1 Then
                        j = GetSecureRandomNumber(r, 0, 10)
                    ElseIf i = 2 Then
                        j = GetSecureRandomNumber(r, 10, 36)
                    ElseIf i = 3 Then
                        j = GetSecureRandomNumber(r, 36, 62)
                    End If
                    Dim c As String
                    If j < 10 Then
                        c = Chr(48 + j)
                    ElseIf j < 36 Then
                        c = Chr(65 + j - 10)
                    ElseIf j < 62 Then
                        ' Maps the index onto its character range. For example, j = 40 gives
                        ' Chr(97 + 4) = "e", and j = 12 gives Chr(65 + 2) = "C".
                        c = Chr(97 + j - 10 - 26)
                    Else
                        c = "_"
                    End If
                    ' Each character goes in at a random position from 0 to the current length, so
                    ' the three forced characters do not stay at the front.
                    pwd = pwd.Insert(GetSecureRandomNumber(r, 0, pwd.Length + 1), c)
                Next
            End Using

            Return pwd
        End Function

        ''' <summary>
        ''' Returns a uniform value from minValue up to but not including maxValue, or minValue when
        ''' the range is empty.
        ''' </summary>
        Private Shared Function GetSecureRandomNumber(rng As RandomNumberGenerator, minValue As Integer, maxValue As Integer) As Integer
            If maxValue <= minValue Then
                Return minValue
            End If

            Dim range As Long = CLng(maxValue) - minValue
            ' Rejection sampling removes modulo bias. For range 10, limit is 4294967290, so raw
            ' 32-bit values from there to 4294967295 are drawn again and every remainder from 0 to
            ' 9 stays equally likely.
            Dim limit As Long = (4294967296L \ range) * range
            Dim bytes(3) As Byte
            Dim value As Long

            Do
                rng.GetBytes(bytes)
                value = BitConverter.ToUInt32(bytes, 0)
            Loop While value >= limit

            Return CInt(minValue + value Mod range)
        End Function

        Protected Shared ReadOnly Property PasswordMaxLength() As Integer
            Get
                Dim l = 12

                Try
                    ' A missing or non-numeric registry value falls back to 12. The registry is
                    ' read again on every access.
                    l = Integer.Parse(Global.OblaTec.BW2Browser.Portal.CurrentInstance.RegistryEntry("e16fdb2e-608a-4259-98f8-d2ddc511e5fd"))
                Catch ex As Exception
                    l = 12
                End Try

                Return l
            End Get
        End Property

        Protected Shared ReadOnly Property PasswordMinLength() As Integer
            Get
                Dim l = 8

                Try
                    ' Falls back to 8 whenever the registry value cannot be parsed as an integer.
                    l = Integer.Parse(Global.OblaTec.BW2Browser.Portal.CurrentInstance.RegistryEntry("fa218bd1-4757-48e7-8cd5-21c80c2467cb"))
                Catch ex As Exception
                    l = 8
                End Try

                Return l
            End Get
        End Property

        Private Shared Function GetPasswordShortHash(s As String) As String
            ' Each step multiplies by 33 and adds the character code. For "a" this gives 5381 * 33
            ' + 97 = 177670, returned as "2B606".
            Dim h As ULong = 5381
            For Each c As Char In s
                ' Masking to 56 bits keeps (h << 5) + h + code below 2^64, so the checked ULong
                ' addition cannot overflow.
                h = h And &HFFFFFFFFFFFFFF
                h = CULng((h << 5) + h + Asc(c))
            Next

            Return h.ToString("X")
        End Function

        Private Sub AssertPasswordValid(password As String, prohibitedStrings As IEnumerable(Of String), hashHistory As String)
            '
            ' check length
            '
            If String.IsNullOrEmpty(password) OrElse password.Length < PasswordMinLength OrElse password.Length > PasswordMaxLength Then
                ' The translated caption is used as a format string, with the current minimum and
                ' maximum lengths filled in.
                Throw New BW2Global.BW2Exception(String.Format(Portal.Translation.GetFieldCurrentCaption("PasswordValidationLength"), PasswordMinLength, PasswordMaxLength))
            End If

            '
            ' required character classes
            '
            Dim ccc As Integer = 0
            ' The four patterns match uppercase letters, lowercase letters, digits and a fixed set
            ' of punctuation. At least three must match, so "Abcdefg1" passes with three, while
            ' "abcdefgh" has one and fails.
            For Each cc As String In New String() {
                "[A-Z]",
                "[a-z]",
                "[0-9]",
                "[\+\-_\.:;=\[\]\(\)!#*\\\{\}<>]"
            }
                If Text.RegularExpressions.Regex.IsMatch(password, cc) Then
                    ccc += 1
                End If
            Next

            If ccc < 3 Then
                Throw New BW2Global.BW2Exception("PasswordValidationCharacters")
            End If

            '
            ' prohibited words
            '
            If prohibitedStrings IsNot Nothing Then
                For Each s As String In prohibitedStrings
                    If Not String.IsNullOrEmpty(s) Then
                        ' Any non-empty prohibited string found as a case-insensitive substring
                        ' rejects the password.
                        If password.IndexOf(s, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            Throw New BW2Global.BW2Exception("PasswordValidationProhibitedWord")
                        End If
                    End If
                Next
            End If

            '
            ' previous passwords
            '
            If Not String.IsNullOrEmpty(hashHistory) Then
                Dim passwordHash As String = BW2Global.Security.CryptoProvider.GetPasswordHashSHA1(password)
                Dim shortHash As String = GetPasswordShortHash(password)

                ' The history holds short hashes written by SavePasswordToDBScript. Each entry is
                ' compared with both the SHA1 hash and the short hash of the new password.
                Dim hashes As String() = hashHistory.Split(";"c)

                ' Only the ten most recent entries are checked, and empty segments produced by the
                ' ';' separators are skipped.
                For i As Integer = 0 To Math.Min(hashes.Length - 1, 9)
                    Dim h As String = hashes(i)
                    If Not String.IsNullOrEmpty(h) Then
                        If h = passwordHash OrElse h = shortHash Then
                            Throw New BW2Global.BW2Exception("PasswordInPasswordHistory")
                        End If
                    End If
                Next
            End If

        End Sub

    End Class
End Namespace
