Namespace Tools
''' <summary>
''' Evaluates +, -, *, /, \ and ^ with parentheses by rewriting the expression string until only one
''' number is left.
''' </summary>
Public Class ExpressionSolver
    ''' <summary>
    ''' Every failure, including division by zero and bad characters, ends up as the same exception,
    ''' and the cause is not passed on.
    ''' </summary>
    Public Function Calculate(Expression As String) As Decimal
        Dim d As Decimal
        Dim strExpression As String
        Try
            ' Saved before PrepareEquation rewrites Expression ByRef, so the error message shows
            ' what the caller passed in.
            strExpression = Expression
            If PrepareEquation(Expression) Then
                If Not FormattedCalc(Expression, d) Then Throw New Exception("The expressionsion '" & strExpression & "' could not be solved!")
                Return d
            Else
                Throw New Exception("The expressionsion '" & Expression & "' could not be solved!")
            End If
        Catch ex As Exception
            Throw New Exception("The expressionsion '" & strExpression & "' could not be solved!")
        End Try
    End Function

    ''' <summary>
    ''' Returns False and sets Solution to 0 on any error instead of throwing.
    ''' </summary>
    Private Function FormattedCalc(ByRef Equation As String, ByRef Solution As Decimal) As Boolean
        On Error GoTo ErrHandler
        Dim e, f As Long
        Dim l, g As Long
        Dim ch As String
        Dim d As Decimal
        'recursively call this function to simplify everything in and between parenthesis
        'by starting in the middle of the equation we avoid arrays

        e = InStr(1, Equation, "(", CompareMethod.Text)
        'this finds mathematically open/closed pairs of parenthesis
        Do While e > 0
            ' l is the nesting depth. The matching ')' is where it drops back to 0.
            l = 1
            g = e
            Do
                g = g + 1
                ch = Mid(Equation, g, 1)
                If ch = "(" Then l = l + 1
                If ch = ")" Then l = l - 1
            Loop Until l = 0 Or g = Len(Equation)
            ' Reached the end of the string without finding the closing parenthesis.
            If l <> 0 Then GoTo ErrHandler
            ' The inner part is solved recursively and written back as a number. Example:
            ' "2*(3+4)" becomes "2*7".
            f = g
            'if we finished the loop with l = 0, we must have found a pair, so f marks that pair
            If FormattedCalc(Mid(Equation, e + 1, f - e - 1), d) = False Then GoTo ErrHandler
            'take everything within the parenthesis, simplify it, and plug in the answer
            Equation = Left(Equation, e - 1) & d & Right(Equation, Len(Equation) - f)

            e = InStr(1, Equation, "(", CompareMethod.Text)
        Loop
        ' Each operator is cleared completely, left to right, before the next one. Example:
        ' "2*7^2" becomes "2*49" and then "98".
        If SimplifyOperator(Equation, "^") = False Then GoTo ErrHandler
        If SimplifyOperator(Equation, "/") = False Then GoTo ErrHandler
        If SimplifyOperator(Equation, "*") = False Then GoTo ErrHandler
        If SimplifyOperator(Equation, "\") = False Then GoTo ErrHandler
        If SimplifyOperator(Equation, "-") = False Then GoTo ErrHandler
        If SimplifyOperator(Equation, "+") = False Then GoTo ErrHandler
        'simplify everything at the most top level via order of operations
        Solution = CDec(Equation)
        Return True
ErrHandler:
        Solution = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Replaces every "a op b" in the string with its value. Returns False and clears Equation on
    ''' failure.
    ''' </summary>
    Private Function SimplifyOperator(ByRef Equation As String, [Operator] As String) As Boolean
        On Error GoTo ErrHandler
        Dim i As Long
        Dim o As Integer
        Dim l, r, d As Decimal
        'finds the first instance of a reference to the operator
        i = InStr(1, Equation, [Operator], CompareMethod.Text)
        'this is the ascii 8-bit ascii for the first letter with which the program deals
        o = Asc([Operator])
        Do While i > 0
            If GetOperand(Equation, i, l) = True And GetOperand(Equation, i, r, False) = True Then
                Select Case o
                    Case 44, 46
                        GoTo ErrHandler
                    Case 47
                        ' A zero divisor raises an error and lands in ErrHandler.
                        d = l / r
                    Case 92
                        d = l \ r
                    Case 42
                        d = l * r
                    Case 45
                        d = l - r
                    Case 43
                        d = l + r
                    Case 94
                        d = l ^ r
                    Case Else
                        GoTo ErrHandler
                End Select
                If SubstituteAnswer(Equation, i, d) = False Then
                    GoTo ErrHandler
                End If
                ' The search restarts at the beginning because the string length has changed.
                i = InStr(1, Equation, [Operator], CompareMethod.Text)
            ElseIf GetOperand(Equation, i, l) = False And GetOperand(Equation, i, r, False) = True Then
                ' A minus with no number to its left is a sign, for example a leading "-1" left by
                ' an earlier result, so the search moves past it.
                If o = 45 Then
                    'this function only worries about subtraction taking the wrong form
                    i = InStr(i + 1, Equation, [Operator], CompareMethod.Text)
                Else
                    GoTo ErrHandler
                End If
            Else
                GoTo ErrHandler
            End If
        Loop
        Return True
ErrHandler:
        Equation = ""
        Return False
    End Function

    ''' <summary>
    ''' Finds the span "left operand, operator, right operand" and replaces it. Example: "5-2*3"
    ''' becomes "5-6".
    ''' </summary>
    Private Function SubstituteAnswer(ByRef Equation As String, Location As Long, Answer As Decimal) As Boolean
        On Error GoTo ErrHandler
        Dim ch As Integer
        Dim s, e As Long
        Dim r As Decimal
        s = Location - 1
        'first we need to find the left-most point to replace
        ch = Asc(Mid(Equation, s, 1))
        'this checks to see if there is a value immediately to the left, if there is we move
        'our position to the left of that value.  It does so within reason
        Do While (ch >= 48 And ch <= 57) Or (ch = 44 Or ch = 46)
            s = s - 1
            If s < 1 Then
                ch = 0
            Else
                ch = Asc(Mid(Equation, s, 1))
            End If
        Loop
        'this checks to make sure a negative number is properly represented
        If ch = 45 Then
            ' The minus is kept as part of the operand only when no number stands before it.
            ' Example: "-2*3" becomes "-6".
            If GetOperand(Equation, s, r) = False Then s = s - 1
        End If
        'now we find our right-most point to replace
        e = Location + 1
        ch = Asc(Mid(Equation, e, 1))
        'this checks to see if there is a value immediately to the right, if there is we move
        'our position to the right of that value.  It does so within reason
        If ch = 45 Then
            ' Skips a sign right after the operator, as in "2*-3".
            e = e + 1
            ch = Asc(Mid(Equation, e, 1))
        End If
        'this checks to make sure a negative number is properly represented
        Do While (ch >= 48 And ch <= 57) Or (ch = 44 Or ch = 46)
            e = e + 1
            If e > Len(Equation) Then
                ch = 0
            Else
                ch = Asc(Mid(Equation, e, 1))
            End If
        Loop
        'now that we know our section to replace, do it
        Equation = Left(Equation, s) & Answer & Right(Equation, Len(Equation) - e + 1)
        Return True
ErrHandler:
        Equation = ""
        Return False
    End Function

    ''' <summary>
    ''' Reads the number next to the operator on one side. The number is made of digits, ',' and
    ''' '.'.
    ''' </summary>
    Private Function GetOperand(Equation As String, Location As Long, ByRef Operand As Decimal, Optional LeftSide As Boolean = True) As Boolean
        On Error GoTo ErrHandler
        Dim d As Decimal
        Dim ch As Integer
        Dim e As Long
        Dim op As Integer
        If LeftSide = True Then
            op = -1
        Else
            op = 1
        End If
        e = Location + op
        'op gives direction of search
        ch = Asc(Mid(Equation, e, 1))
        'this searches for the closest values to the left or right side of the operator
        If ch = 45 Then
            e = e + 1
            ch = Asc(Mid(Equation, e, 1))
        End If
        'this checks to make sure a negative number is properly represented
        Do While (ch >= 48 And ch <= 57) Or (ch = 44 Or ch = 46)
            e = e + op
            If e < 1 Or e > Len(Equation) Then
                ch = 0
            Else
                ch = Asc(Mid(Equation, e, 1))
            End If
        Loop
        'this loop finds where the number ends.  When ch condition is met, the search ends
        If LeftSide = True Then
            If ch = 45 Then
                ' A minus with nothing numeric before it belongs to the operand as its sign.
                If GetOperand(Equation, e, d) = False Then e = e - 1
            End If
            ' An empty substring makes CDec fail, and that failure is how "no operand here" is
            ' reported.
            Operand = CDec(Mid(Equation, e + 1, Location - e - 1))
            Return True
        Else
            Operand = CDec(Mid(Equation, Location + 1, e - Location - 1))
            Return True
        End If
ErrHandler:
        Operand = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Strips spaces, tabs, line breaks and backspace. It rejects any other character that is not a
    ''' digit, ',', '.', an operator or a parenthesis, and it checks that the parentheses balance.
    ''' </summary>
    Private Function PrepareEquation(ByRef Equation As String) As Boolean
        On Error GoTo ErrHandler
        Dim c, l As Long
        Dim ch As Integer
        Equation = Trim(Equation)
        c = 1
        ' After a character is removed, c is not advanced, because the next character moves into
        ' position c.
        Do While c <= Len(Equation)
            ch = Asc(Mid(Equation, c, 1))
            'this function checks each character to see if it is an appropriate mathematical symbol
            If ch = 8 Or ch = 9 Or ch = 10 Or ch = 13 Or ch = 32 Then
                'the character is a non-id-ing ascii control character
                Equation = Mid(Equation, 1, c - 1) & Mid(Equation, c + 1)
            ElseIf (ch >= 48 And ch <= 57) Or (ch >= 44 And ch <= 46) Or ch = 42 Or ch = 43 Or ch = 45 Or ch = 47 Or ch = 92 Or ch = 94 Then
                'the character is an appropriate mathematical expression
                c = c + 1
            ElseIf ch = 40 Then
                'the character is an open parenthesis
                l = l + 1
                c = c + 1
            ElseIf ch = 41 Then
                'the character is a closed parenthesis
                l = l - 1
                c = c + 1
            Else
                'the character is inappropriate
                GoTo ErrHandler
            End If
            ' Leaving here keeps l below 0, so the check below fails and ErrHandler is reached.
            If l < 0 Then
                'too many closed parenthesis
                Exit Do
            End If
        Loop
        ' An empty expression also passes here, but it fails later when CDec reads it.
        If l = 0 Then
            'the correct number of parenthesis means that they are paired properly
            Return True
        End If
ErrHandler:
        Equation = ""
        Return False
    End Function

End Class
End Namespace
