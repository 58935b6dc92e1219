/*
 * Evaluates arithmetic formulas with +, -, *, / and parentheses, plus the functions MAX, MIN, SUM,
 * ABS and GETVALUE, giving decimal results. Each formula is first stripped of // comments and
 * whitespace, then scanned left to right with an operand stack and an operator stack; an implicit
 * '(' at the start and the end of text acting as ')' flush all pending operators. ProcessFunction
 * parses a call and evaluates its arguments recursively, and ExecuteFunction computes it.
 * GETVALUE(id).field reads either another formula of the same batch, evaluated on demand and
 * cached in the shared results dictionary, or the data-table row whose id column equals id.
 */
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Text;
using System.Globalization;
using System.Linq;

namespace Nortavex.Business.MathEvaluator
{
    // implements algorithm of evaluation mathematical expression,
    // using stack of values and stack of operators
    public class ExpressionEvaluator
    {
        /// <summary>
        /// Gives the decimal and group separators accepted inside numbers and the culture used to
        /// parse them.
        /// </summary>
        private CultureInfo Culture;
        /// <summary>
        /// Maps a selector written in a formula to a column name of the data table; selectors not
        /// in the map are used as column names directly.
        /// </summary>
        private Dictionary<string, string> FieldMappings;
        /// <summary>
        /// Column compared with the GETVALUE argument to find a row.
        /// </summary>
        private string IdColumnName;
        /// <summary>
        /// Selector GETVALUE uses when the formula has no '.field' suffix; if it is null or empty,
        /// such a call throws.
        /// </summary>
        private string DefaultFieldSelector;
        /// <summary>
        /// When true, a GETVALUE id found neither among the formulas nor in the table yields 0
        /// instead of an exception.
        /// </summary>
        private bool ReplaceInsufficientDataWithZero;

        public ExpressionEvaluator(CultureInfo culture, Dictionary<string, string> fieldMappings, string idColumnName, bool replaceInsufficientDataWithZero, string defaultFieldSelector = null)
        {
            Culture = culture;
            FieldMappings = fieldMappings;
            IdColumnName = idColumnName;
            DefaultFieldSelector = defaultFieldSelector;
            ReplaceInsufficientDataWithZero = replaceInsufficientDataWithZero;
        }

        /// <summary>
        /// Evaluates every formula of the batch keyed by id. A formula already in results was
        /// evaluated earlier through a GETVALUE reference and is not recomputed. Each id gets a
        /// placeholder 0 before evaluation, so a cycle reads 0 for the formula still in progress
        /// instead of recursing without end: with 1:"GETVALUE(2)+1" and 2:"GETVALUE(1)*2" and a
        /// valid selector, formula 2 sees 0 and gives 0, and formula 1 gives 1.
        /// </summary>
        public Dictionary<long, decimal> Evaluate(Dictionary<long, string> expressions, Table dataTable)
        {
            Dictionary<long, decimal> results = new Dictionary<long, decimal>(expressions.Count);

            foreach (KeyValuePair<long, string> keyValuePair in expressions)
            {
                if (!results.Keys.Contains(keyValuePair.Key))
                {
                    results.Add(keyValuePair.Key, 0);
                    results[keyValuePair.Key] = EvaluateInternal(keyValuePair.Value, dataTable, expressions, results);
                }
            }

            return results;
        }

        /// <summary>
        /// Evaluates one formula in the context of a batch; GETVALUE calls inside it read from and
        /// add to results. For example "2+3*4": '+' is pushed over '(', '*' is pushed over '+', and
        /// the end of text pops '*' (giving 12) then '+' (giving 14).
        /// </summary>
        public decimal EvaluateInternal(string exp, Table dataTable, Dictionary<long, string> expressions, Dictionary<long, decimal> results)
        {
            // operands and operators stacks
            Stack<decimal> vStack = new Stack<decimal>();
            Stack<Char> opStack = new Stack<char>();

            exp = ClearExpression(exp);

            // An empty or comment-only formula evaluates to 0: the end-of-text step only pops the
            // implicit '(' and the 0 is returned.
            if (exp.Length == 0)
                vStack.Push(0);

            // push open parenthesis into operator stack
            opStack.Push('(');

            int p = 0;
            while (p <= exp.Length)
            {
                // ending string with parenthesis simulation
                if (p == exp.Length || exp[p] == ')')
                {
                    // Applies operators down to the nearest '(' and removes it; at the end of text
                    // that is the implicit '(', which is why p runs up to exp.Length inclusive.
                    ProcessClosingParenthesis(vStack, opStack);
                    p++; //move next due to we called this method due to ')' or end, we should skip this symbol
                    continue;
                }

                if (Char.IsDigit(exp, p))
                {
                    // ProcessInputNumber returns the position just past the whole number,
                    // separators included.
                    p = ProcessInputNumber(exp, p, vStack);
                    continue;
                }

                if (CharIsOperator(exp[p]))
                {
                    // a '-' right after '(' is unary, so it gets its own 0 on the left
                    if (exp[p] == '-' && p > 0 && exp[p - 1] == '(')
                        vStack.Push(0);
                    // '(' also comes through here; OperatorCausesEvaluation has no case for it, so
                    // it is pushed without evaluating anything.
                    ProcessInputOperator(exp[p], vStack, opStack);
                    p++;
                    continue;
                }

                // Any other character starts a function call; ProcessFunction pushes its value and
                // returns the position after the call and any field selector.
                p = ProcessFunction(exp, p, vStack, dataTable, expressions, results);
            }

            // After the end-of-text step has popped the implicit '(', any remaining entry is a '('
            // that was never closed, e.g. in "(1+2".
            if (opStack.Count > 0)
            {
                LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                exception.LocalizableMessage.SetString("reason", "'(' is not balanced with corresponding ')'");
                throw exception;
            }

            return vStack.Pop();
        }

        /// <summary>
        /// Evaluates a lone formula with an empty batch, so GETVALUE can only read from dataTable.
        /// </summary>
        public decimal Evaluate(string exp, Table dataTable)
        {
            return EvaluateInternal(exp, dataTable, new Dictionary<long, string>(), new Dictionary<long, decimal>());
        }

        /// <summary>
        /// Called with pos on the first character of a name. Reads the name up to '(' and the body
        /// up to the matching ')' by counting nesting; for "MAX(1,(2+3))*2" the name is "MAX", the
        /// body "1,(2+3)", and pos ends on '*'.
        /// </summary>
        private int ProcessFunction(string exp, int pos, Stack<decimal> vStack, Table dataTable, Dictionary<long, string> expressions, Dictionary<long, decimal> results)
        {
            StringBuilder sExp = new StringBuilder();
            StringBuilder sExpTemp = new StringBuilder();
            StringBuilder addInfo = new StringBuilder();
            bool fieldSelectorExist = false;

            for (; pos < exp.Length && exp[pos] != '('; pos++)
                sExp.Append(exp[pos]);
            // A name with no '(' anywhere after it is an error, so a bare word such as "abc" fails
            // here.
            if (pos < exp.Length)
                pos++;
            else
            {
                LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                exception.LocalizableMessage.SetString("reason", "'(' expected after function name near '" + sExp.ToString() + "'");
                throw exception;
            }
            // The closing ')' brings the count to 0 and is not appended; the loop's pos++ still
            // steps past it.
            int parenthesesCount = 1;
            for (; pos < exp.Length && parenthesesCount > 0; pos++)
            {
                if (exp[pos] == ')')
                    parenthesesCount--;
                if (exp[pos] == '(')
                    parenthesesCount++;
                if (parenthesesCount > 0)
                    sExpTemp.Append(exp[pos]);
            }

            if (parenthesesCount > 0)
            {
                LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                exception.LocalizableMessage.SetString("reason", "')' expected before end of formula near '" + sExpTemp.ToString() + "'");
                throw exception;
            }

            // calculate function parameter(s)
            List<string> exprParts = new List<string>();
            // parenthesesCount is 0 again here and now tracks nesting inside the body, so only
            // commas at depth 0 split arguments and "MAX(1,MIN(2,3))" has two. Splitting happens
            // before numbers are parsed, so a comma inside a call always separates arguments even
            // where Culture uses it inside numbers.
            StringBuilder part = new StringBuilder();
            for (int j = 0; j < sExpTemp.Length; j++)
            {
                if (sExpTemp[j] == ')')
                    parenthesesCount--;
                if (sExpTemp[j] == '(')
                    parenthesesCount++;
                if (sExpTemp[j] == ',' && parenthesesCount == 0)
                {
                    exprParts.Add(part.ToString());
                    part = new StringBuilder();
                }
                else
                {
                    part.Append(sExpTemp[j]);
                }
            }
            // An empty body gives no arguments, so "MAX()" has zero; an empty argument between
            // commas, as in "MAX(1,,2)", is kept and evaluates to 0.
            if (part.Length > 0)
                exprParts.Add(part.ToString());

            decimal[] funcParams = new decimal[exprParts.Count];
            // Each argument is a full formula evaluated recursively with the same batch, so it may
            // hold operators, calls and GETVALUE.
            for (int j = 0; j < exprParts.Count; j++)
                funcParams[j] = EvaluateInternal(exprParts[j], dataTable, expressions, results);

            // A '.' right after the call starts a field selector that runs to the next operator
            // character: "GETVALUE(7).Price*2" gives selector "Price" and leaves pos on '*'.
            if (pos < exp.Length)
                if ('.'.Equals(exp[pos]))
                {
                    pos++; //move after period
                    fieldSelectorExist = true;
                    for (; pos < exp.Length && !CharIsOperator(exp[pos]); pos++)
                        addInfo.Append(exp[pos]);
                }

            decimal res = ExecuteFunction(sExp.ToString(), funcParams, addInfo.ToString(), fieldSelectorExist, dataTable, expressions, results);
            vStack.Push(res);

            return pos;
        }


        private LocalizableException GetWrongNumberOfParametersException(int parametersNumber, string functionName)
        {
            LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
            exception.LocalizableMessage.SetString("reason", "unexpected number of parameters '" + parametersNumber + "' for function '" + functionName + "'");
            return exception;
        }


        /// <summary>
        /// The name is matched case-insensitively after upper-casing with the invariant culture;
        /// the selector is passed unchanged, and only GETVALUE accepts one.
        /// </summary>
        private decimal ExecuteFunction(string FunctionName, decimal[] parameterValues, string fieldSelector, bool fieldSelectorExist, Table dataTable, Dictionary<long, string> expressions, Dictionary<long, decimal> results)
        {
            FunctionName = FunctionName.ToUpper(CultureInfo.InvariantCulture);

            decimal retVal = 0;

            if (fieldSelectorExist && !FunctionName.Equals("GETVALUE"))
            {
                LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                exception.LocalizableMessage.SetString("reason", "unexpected field selector '" + fieldSelector + "' for function '" + FunctionName + "'");
                throw exception;
            }

            switch (FunctionName)
            {
                case "MAX":
                    // MAX and MIN need at least one argument and start from the first value, so a
                    // one-argument call returns that value.
                    if (parameterValues.Length == 0)
                        throw GetWrongNumberOfParametersException(parameterValues.Length, FunctionName);
                    decimal max = parameterValues[0];
                    for (int i = 0; i < parameterValues.Length; i++)
                        if (parameterValues[i] > max)
                            max = parameterValues[i];
                    retVal = max;
                    break;

                case "MIN":
                    if (parameterValues.Length == 0)
                        throw GetWrongNumberOfParametersException(parameterValues.Length, FunctionName);
                    decimal min = parameterValues[0];
                    for (int i = 0; i < parameterValues.Length; i++)
                        if (parameterValues[i] < min)
                            min = parameterValues[i];
                    retVal = min;
                    break;

                case "SUM":
                    // SUM needs at least two arguments, so SUM(5) throws.
                    if (parameterValues.Length <= 1)
                        throw GetWrongNumberOfParametersException(parameterValues.Length, FunctionName);
                    decimal sum = 0;
                    for (int i = 0; i < parameterValues.Length; i++)
                        sum += parameterValues[i];
                    retVal = sum;
                    break;

                case "ABS":
                    if (parameterValues.Length != 1)
                        throw GetWrongNumberOfParametersException(parameterValues.Length, FunctionName);
                    retVal = Math.Abs(parameterValues[0]);
                    break;

                case "GETVALUE":
                    {
                        bool isValueFound = false;

                        if (parameterValues.Length != 1)
                            throw GetWrongNumberOfParametersException(parameterValues.Length, FunctionName);

                        // Without a suffix the default selector applies; an alias in FieldMappings
                        // is then replaced by its column, and the result must be a column of
                        // dataTable. This check runs even when the id later resolves to a formula,
                        // so formula references still need a valid selector.
                        if (!fieldSelectorExist)
                            fieldSelector = DefaultFieldSelector;
                        bool needNewQuery = false;
                        if (string.IsNullOrEmpty(fieldSelector))
                            needNewQuery = true;
                        else
                        {
                            if (FieldMappings.ContainsKey(fieldSelector))
                                fieldSelector = FieldMappings[fieldSelector];
                            needNewQuery = !dataTable.Columns[fieldSelector];
                        }

                        if (needNewQuery)
                        {
                            LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                            exception.LocalizableMessage.SetString("reason", "Wrong field selector '" + fieldSelector + "' for function '" + FunctionName + "'");
                            throw exception;
                        }

                        long findID = 0;

                        try
                        {
                            // Convert.ToInt64 rounds the decimal to the nearest integer with
                            // halves to even, so 7.5 gives 8 and 6.5 gives 6; a value outside the
                            // long range throws and is reported as an unexpected parameter.
                            findID = Convert.ToInt64(parameterValues[0]);
                        }
                        catch (Exception)
                        {
                            LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                            exception.LocalizableMessage.SetString("reason", "unexpected parameter value '" + parameterValues[0] + "' for function '" + FunctionName + "'");
                            throw exception;
                        }

                        // Formula ids take precedence over table rows. A formula not yet evaluated
                        // is evaluated now with a placeholder 0, as in Evaluate; one already in
                        // results, including one still in progress, returns its stored value.
                        if (!isValueFound && expressions.Keys.Contains(findID))
                        {
                            if (!results.Keys.Contains(findID))
                            {
                                results.Add(findID, 0);
                                results[findID] = EvaluateInternal(expressions[findID], dataTable, expressions, results);
                            }
                            retVal = results[findID];
                            isValueFound = true;
                        }

                        // Otherwise the first row whose id column, converted with Convert.ToInt64,
                        // equals findID supplies the selected column through Convert.ToDecimal.
                        for (int i = 0; !isValueFound && i < dataTable.RowCount; i++)
                        {
                            if (findID == Convert.ToInt64(dataTable.GetValue(i, IdColumnName)))
                            {
                                isValueFound = true;
                                retVal = Convert.ToDecimal(dataTable.GetValue(i, fieldSelector));
                            }
                        }
                        if (!isValueFound)
                        {
                            if (ReplaceInsufficientDataWithZero)
                                retVal = 0;
                            else
                            {
                                LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                                exception.LocalizableMessage.SetString("reason", "failed to proceed parameter value '" + findID + "' for function '" + FunctionName + "'");
                                throw exception;
                            }
                        }
                    }

                    break;

                default:
                    {
                        LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                        exception.LocalizableMessage.SetString("reason", "unsupported function '" + FunctionName + "'");
                        throw exception;
                    }
            }

            return retVal;
        }

        /// <summary>
        /// Executes pending operators down to the nearest '(' and discards it, leaving the
        /// bracketed value on the operand stack.
        /// </summary>
        private void ProcessClosingParenthesis(Stack<decimal> vStack, Stack<char> opStack)
        {
            while (opStack.Peek() != '(')
                ExecuteOperation(vStack, opStack);
            opStack.Pop();
        }

        /// <summary>
        /// Collects digits and the first characters of the culture's decimal and group separators,
        /// then parses with Culture; with en-US "1,234.5" gives 1234.5. A run such as "1.2.3" is
        /// collected whole, fails to parse and raises the localized error.
        /// </summary>
        private int ProcessInputNumber(string exp, int pos, Stack<decimal> vStack)
        {
            char decSeparator = Culture.NumberFormat.NumberDecimalSeparator[0];
            char numSeparator = Culture.NumberFormat.NumberGroupSeparator[0];

            StringBuilder sbNumber = new StringBuilder();
            for (; pos < exp.Length && (Char.IsDigit(exp[pos]) || exp[pos] == decSeparator || exp[pos] == numSeparator); pos++)
                sbNumber.Append(exp[pos]);

            try
            {
                decimal number = Decimal.Parse(sbNumber.ToString(), Culture);
                vStack.Push(number);
            }
            catch (Exception)
            {
                LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                exception.LocalizableMessage.SetString("reason", "unexpected number '" + sbNumber + "' ");
                throw exception;
            }
            return pos;
        }


        // operator causes to evaluate expression, e.g.:
        // "*" - causes to evaluate previous "/" 
        // ")" - causes to evaluate operator before "("
        // "-" - causes to evaluate previous "+" and "-"
        // before pushing operator to operator stack
        private void ProcessInputOperator(Char op, Stack<decimal> vStack, Stack<Char> opStack)
        {
            // we don't evaluate all previous operations, but only, corresponding parenthesis
            // so we evaluate while previous operation has greater priority
            while (opStack.Count > 0 && OperatorCausesEvaluation(op, opStack.Peek()))
                ExecuteOperation(vStack, opStack);

            opStack.Push(op);
        }

        /// <summary>
        /// '(' and ')' count as operators here, so they also end a field selector.
        /// </summary>
        private bool CharIsOperator(char symbol)
        {
            if ('+'.Equals(symbol) ||
                '-'.Equals(symbol) ||
                '/'.Equals(symbol) ||
                '*'.Equals(symbol) ||
                '('.Equals(symbol) ||
                ')'.Equals(symbol)
                )
                return true;
            else
                return false;
        }

        // check referer operator vs previous operator
        // to determine should we evaluate or not
        private bool OperatorCausesEvaluation(char op, char prevOp)
        {
            bool doEvaluate = false;

            // '+' and '-' evaluate everything back to the nearest '(' for left-to-right order: in
            // "5-2-1" the second '-' first applies 5-2, then the end gives 3-1 = 2. '*' and '/'
            // evaluate only an earlier '*' or '/', so pending '+' and '-' wait. Any other
            // operator, '(' included, evaluates nothing.
            switch (op)
            {
                case '+':
                case '-':
                    doEvaluate = prevOp != '(';
                    break;

                case '*':
                case '/':
                    doEvaluate = prevOp == '*' || prevOp == '/';
                    break;

                case ')':
                    doEvaluate = true;
                    break;
            }
            return doEvaluate;
        }

        /// <summary>
        /// Pops one operator and its operands, v2 being the right operand because it was pushed
        /// last, and pushes the result.
        /// </summary>
        private void ExecuteOperation(Stack<decimal> vStack, Stack<Char> opStack)
        {
            char op = opStack.Pop();

            decimal v2, v1;

            // Only '-' may run with a single operand, taking the missing left side as 0, so "-5"
            // at the start of a formula becomes 0-5.
            if ('-'.Equals(op))
            {
                // unary minus
                if (vStack.Count < 1)
                {
                    LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                    exception.LocalizableMessage.SetString("reason", "unsufficient operator parameters: '" + op.ToString() + "' ");
                    throw exception;
                }
                v2 = vStack.Pop();
                if (vStack.Count < 1)
                    v1 = 0;
                else
                    v1 = vStack.Pop();
            }
            else
            {
                // binary operator
                if (vStack.Count < 2)
                {
                    LocalizableException exception = new LocalizableException("ExpressionEvaluatorWrongFormula", "Expression evaluator failed to process formula: [{reason}]");
                    exception.LocalizableMessage.SetString("reason", "unsufficient operator parameters: '" + op.ToString() + "' ");
                    throw exception;
                }
                v2 = vStack.Pop();
                v1 = vStack.Pop();
            }

            decimal res = 0;
            switch (op)
            {
                case '+':
                    res = v1 + v2;
                    break;

                case '-':
                    res = v1 - v2;
                    break;

                case '*':
                    res = v1 * v2;
                    break;

                case '/':
                    // Decimal division by zero throws DivideByZeroException, which is not turned
                    // into a LocalizableException.
                    res = v1 / v2;
                    break;
            }

            vStack.Push(res);
        }

        /// <summary>
        /// Removes // comments up to the end of the line, keeping the line break, then removes all
        /// whitespace, compacting the same char array in place; the write index never passes the
        /// read index, so no unread character is overwritten. "10 // base\n + 5" becomes "10+5". A
        /// single '/' is held back one character and written back with the next one, so "6/2" is
        /// unchanged.
        /// </summary>
        private string ClearExpression(string exp)
        {
            int len = exp.Length;
            char[] expInArray = exp.ToCharArray();

            int j = 0;
            int state = 0;
            //states
            //0 - all chars go to clean expression
            //1 - first slash char
            //2 - wait for line terminator

            for (int i = 0; i < len; ++i)
            {
                char currentChar = expInArray[i];
                switch (state)
                {
                    case 0:
                        if (currentChar == '/')
                        {
                            state = 1;
                        }
                        else
                        {
                            expInArray[j++] = currentChar;
                        }
                        break;
                    case 1:
                        if (currentChar == '/')
                        {
                            state = 2;
                        }
                        else
                        {
                            expInArray[j++] = '/';
                            expInArray[j++] = currentChar;
                            state = 0;
                        }
                        break;
                    case 2:
                        if (currentChar == '\r' || currentChar == '\n')
                        {
                            state = 0;
                            expInArray[j++] = currentChar;
                        }
                        break;
                }
            }
            len = j;
            //remove spaces from the expression
            j = 0;
            // Removing whitespace also joins tokens, so "1 2" reads as the number 12.
            for (int i = 0; i < len; ++i)
            {
                if (!Char.IsWhiteSpace(expInArray[i])) expInArray[j++] = expInArray[i];
            }
            return new string(expInArray, 0, j);
        }


    }
}
