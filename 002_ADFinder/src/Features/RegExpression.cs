/*
 * Runs small text rules against a row held as a name-to-value dictionary. ApplyRule hands the rule
 * to IfStatement, which splits it into a condition and true/false bodies, evaluates the
 * parenthesised conditions left to right and picks one body. ProcessIfThen then assembles that
 * body's pieces and writes the result back into the dictionary, adding placeholder entries for
 * names it has not seen. FindFirstParenthesesContent supplies the delimiter matching used
 * throughout, and ExecuteStringOperation applies chained edits such as Substring or Replace.
 * IfMathcThenAppendString and IsMatch are separate prefix/suffix helpers.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.DirectoryServices;
using System.Security.Permissions;

namespace ADFinder.Features
{
    /// <summary>
    /// Every field and method is static, so rules are applied without creating an instance.
    /// </summary>
    public class RegExpression
    {
        /// <summary>
        /// Outcome a rule reports to its caller. ProcessIfThen sets CMD_REJECT_RECORD when a chosen
        /// body is the bare word REJECT_RECORD.
        /// </summary>
        public enum eRegExpCommand
        {
            CMD_NONE = -1,
            CMD_REJECT_RECORD = 0,
            CMD_ACCEPT_RECORD
        };

        /// <summary>
        /// None means no operator has been read yet. Once set, an operator stays in force for every
        /// later condition until another '&amp;' or '|' replaces it.
        /// </summary>
        private enum LogicOperator
        {
            None,
            Or,
            And
        };

        /// <summary>
        /// Shared across all callers and reset to -1 at the start of every IfStatement call. It
        /// then holds 1 when the true or unconditional body was chosen, 0 when the false body was
        /// chosen, and -1 otherwise, so it reflects only the latest rule.
        /// </summary>
        public static int m_ifConditionResult = -1;

        /// <summary>
        /// Where IfMathcThenAppendString places the added text.
        /// </summary>
        public enum RegExp_AppendOptions
        {
            start,
            middle,
            end
        };
        /// <summary>
        /// Which test IsMatch performs.
        /// </summary>
        public enum RegExp_IsMatch
        {
            startWith,
            middle,
            endWith
        };

        public RegExpression()
        {
        }
        //'"If(C1)(EXE_TRUE)<Var>=VAL1|VAL2"="VAL3"; If( 1)(EXE_TRUE)<a2> = '105 Not Available' graphic = '<Data!105x75_image>' "; If(!100)(EXE_FALSE)<b2>='b1' | 'VAL4' = 'VAL5'; If(-1)(EXE_TRUE)<c2> = '909999 - <Name>'";
        //if((C1)&(C2)&(C3)){EXE1}[{EX2}]
        static public bool ApplyRule(string szRule, ref Dictionary<string,string> rexpInOutVarsList, ref eRegExpCommand regExpResponse)
        {
            // If no body is selected, the result is false and the dictionary is untouched, because
            // condition evaluation only reads it. Example: {<Full>=<First>+ +<Last>} has no if
            // part, so IfStatement returns its body, and ProcessIfThen sets Full to First, a
            // space, then Last.
            szRule = szRule.Trim();
            bool bRet = false;

            // IfStatement returns the text of the body to run, or null when the rule is malformed
            // or selects nothing.
            string szIfThen = IfStatement(szRule, ref rexpInOutVarsList);
            if (szIfThen != null)
            {
                bRet = ProcessIfThen(szIfThen, ref rexpInOutVarsList, ref regExpResponse);
            }
            else
            {
                bRet = false;
            }
            return bRet;
        }
        static private bool ProcessIfThen(string szIfThen, ref Dictionary<string, string> rexpInOutVarsList, ref eRegExpCommand regExpResponse)
        { //<a2>=1000 - <Data!105x75_image>
            char[] cInput = szIfThen.ToCharArray();
            // Splitting on =, >, +, [ and ] turns <Phone>=<Area>+-+<Num> into the pieces <Phone,
            // <Area, - and <Num. Each variable keeps its leading '<' as the marker isArgVariable
            // looks for, and '+' is how literal text is separated from variables.
            string[] szArgs = new string[] { "=", ">" ,"+","[","]"};
            string[] varArgs;

            varArgs = szIfThen.Trim().Split(szArgs, StringSplitOptions.RemoveEmptyEntries);
            int iArgs = varArgs .Length;
            // A body made only of separators, or an empty one, leaves nothing to assign.
            if ( iArgs == 0)
            {
                AppLogger.LogMsgErr0("RegExpression.cs:ProcessIfThen: Sytax Err08: Invalid 'szIfThen' input Parameter: " + szIfThen);
                return false;
            }
            // The first piece must be the target variable. Passing it by ref strips its '<', so
            // varArgs[0] becomes the bare dictionary key that is written at the end.
            if ( !isArgVariable( ref varArgs[0] , ref rexpInOutVarsList) )
            {
                // A body that is the bare word REJECT_RECORD reports a reject through
                // regExpResponse. It still logs the variable message and returns false, so nothing
                // is assigned.
                if (varArgs[0].Equals("REJECT_RECORD"))
                { // reject record
                    regExpResponse = eRegExpCommand.CMD_REJECT_RECORD;
                }
                AppLogger.LogMsgErr0("RegExpression.cs:ProcessIfThen: Sytax Err01: First element is expected to be a Variable e.g. <Phone> Invalid Argument:" + varArgs[0]);
                return false;
            }
            string strToAdd = null;
            string srcStr = null;
            // Pieces are concatenated in order. With Area = 214 and Num = 5550100, the body
            // <Phone>=<Area>+-+<Num> gives Phone = 214-5550100.
            for (int i = 1; i < varArgs.Length ; i++ )
            {
                string szVarLiteral = varArgs[i];

                if (isArgVariable(ref szVarLiteral, ref rexpInOutVarsList))
                {
                    srcStr = rexpInOutVarsList[szVarLiteral];

                    // A piece starting with '.' right after a variable is an operation chain on
                    // that value. <Code>=<Id>.Substring(0,3) splits into <Code, <Id and
                    // .Substring(0,3); i++ consumes the chain, so Id = ABC123 yields Code = ABC.
                    if ( i+1 < varArgs.Length  && varArgs[i+1].StartsWith("."))
                    {
                        i++;
                        strToAdd += ExecuteStringOperation(srcStr, varArgs[i]);
                    }
                    else
                    {
                        strToAdd += srcStr;

                    }
                }
                else
                {
                    // Literal pieces are copied as written, spaces included, since only the whole
                    // body was trimmed.
                    strToAdd += szVarLiteral;
                }
            }
            // If the body names only the target, strToAdd is still null and the key is set to
            // null.
            rexpInOutVarsList[varArgs[0]] = strToAdd;
            return true;
        }


        /// <summary>
        /// A piece counts as a variable only when it begins with '&lt;'. The '&lt;' is removed
        /// through ref, so the caller ends up with the bare key. An unseen key is first added with
        /// the text Error:name:not initialized!, so later lookups cannot miss, and that text is
        /// what gets copied into output.
        /// </summary>
        static private bool isArgVariable(ref string arg, ref Dictionary<string, string> rexpInOutVarsList)
        {
            if (!arg.StartsWith("<"))
                return false;
            arg = arg.Remove(0, 1); //remove '<' at the beginng
            if (!rexpInOutVarsList.ContainsKey(arg))
            {
                rexpInOutVarsList.Add(arg, "Error:" + arg + ":not initialized!");

            }
            return true;

        }

        // Decompose the if statement:
        //<a2>=1000 - <Data!105x75_image>
        //if()(){}{}
        // {        input = string in bewteeen the open brace  
        //       • <NotFound1><Params!userAccountControl> || <Params!userAccountControl>.StartWith(99), 
        //       • <NotFound2><Params!userAccountControl> ||  <Params!userAccountControl>.EndWith(99), (viceversa)
        //       • -
        //}{          
        // {          input = string in bewteeen the open brace  
        //}{ }         -
        //
        // Parameter : 
        // (szRule) : this string is composed by :
        //  {<var1>+<var2>}{<var1>=<4>+<var2>}{<var4>} or
        //  {<var1>=10+555}{} or
        //  {<var1>=<4>+<var2>}{}]
        //  {}{ <6> }
        //
        // IfConditionArgs: ((<a1>=555)&((<a2>="party")||(<a3>="vendor")))
        //IfConditionArgs<0> = <a1>=555
        //IfConditionArgs<1> = &
        //IfConditionArgs<2> = <a2>= "party"
        //IfConditionArgs<3> = ||
        //IfConditionArgs<4> = <a3>= "vendor"

        static private string IfStatement(string szRule, ref Dictionary<string, string> rexpInOutVarsList)
        {

            // The separators peel apart the keyword and braces.
            // if((<City>.Equals(Dallas))|(<City>.Equals(Austin))){<Region>=South}{<Region>=Other}
            // yields the condition (<City>.Equals(Dallas))|(<City>.Equals(Austin)), the true body
            // <Region>=South and the false body <Region>=Other, so totalArgs is 3.
            string[] szArgs = new string[] { "if(", "){", "}{", "{", "}" };
            string[] inputArgs;

            inputArgs = szRule.Trim().Split(szArgs, StringSplitOptions.RemoveEmptyEntries);

            int totalArgs = inputArgs.Length;
            // The shared result is cleared first, so every early return leaves it at -1 unless a
            // branch sets it.
            m_ifConditionResult = -1;
            if (totalArgs == 0)
            {
                AppLogger.LogMsgErr0("RegExpression.cs:IfStatement: Sytax Err02: No argument in If statement RULE: Invalid Rule:" + szRule);
                return null;
            }

            // A rule wrapped only in braces, such as {<a>=x}, has no condition. Its single body
            // runs unconditionally.
            if (totalArgs == 1 && szRule.StartsWith("{") && szRule.EndsWith("}"))
            {
                m_ifConditionResult = 1;//execute only first statment
                return inputArgs[0];
            }
            
            // Yields the conditions and the '&'/'|' tokens in order, for example <a>.StartWith(2),
            // | and <b>.Equals(x). It returns null for an unclosed parenthesis, which leaves the
            // result at -1.
            ArrayList ifConditionArgs = GetIfConditionArgs(inputArgs[0]); // <Data!City>="Dallas" , "||, <var2>.StartWith(VAL1)
            LogicOperator logOp = LogicOperator.None;

            int last_evalResult = -1;
            int current_evalResult = -1;

            if (ifConditionArgs != null)
            {
                // Conditions are combined strictly left to right with no precedence. For
                // (A)|(B)&(C) with A true, B false and C false: the first result is 1, Or with 0
                // keeps it at 1, then And meets 0 and selects the false body.
                foreach (string cond in ifConditionArgs)
                {
                    switch (cond)
                    {
                        case "&": logOp = LogicOperator.And; continue;
                        case "|": logOp = LogicOperator.Or; continue;
                    }
                    current_evalResult = evaluateBooleanExpression(cond, ref rexpInOutVarsList);
                    // Only a condition missing its <name>, .operation or (operand) gives -1. A
                    // name absent from the dictionary evaluates to 0.
                    if (current_evalResult == -1)
                        return null; // variable doesn't exist - ignore thereule
                    if (last_evalResult == -1)
                    {
                        last_evalResult = current_evalResult;
                        continue;
                    }
                    //evaluate two conditions
                    if (logOp == LogicOperator.None) //there is no logical oporation {If(C1)(C2)}
                        return null;
                    // A false operand under And ends evaluation at once. The false body runs when
                    // one exists; otherwise nothing runs.
                    if (logOp == LogicOperator.And)
                    {
                        if (current_evalResult == 0) // first condition is 1 second condition = 0
                        {
                            if (totalArgs == 3)
                            {
                                m_ifConditionResult = 0;
                                return inputArgs[2]; //execute for false
                            }
                            else
                                return null;
                        }
                        // A true condition leaves the result as it was, so (false)&(true) stays false.
                    }
                    else if (logOp == LogicOperator.Or)
                    {
                        // Under Or, a true operand makes the running result true, and a false one
                        // leaves it as it was.
                        if (current_evalResult == 1)
                            last_evalResult = 1;
                    }
                }
            }
            // Records the combined result for callers before the matching body is picked.
            m_ifConditionResult = last_evalResult;
            switch (last_evalResult)
            {
                case -1:
                    return null;//result is not evalated (variable might not be initialized)
                case 1:
                    return inputArgs[1]; //execute for true
                case 0:
                    // A false result with no false body selects nothing.
                    if (totalArgs == 3)
                        return inputArgs[2]; //execute for false;
                    break;
            }
            return null;



        }

        /// <summary>
        /// Seperate the string enclosed with two parenthesis and seperate '|' and '&' from all strings enlcosed in parenthesis
        /// if the output len = 1 Then Output = the Parameter szRule as it is
        ///Example : <v1>=10|<v1>=20|{<v4>.EndWith(.jpg)}|{<v1>.initialized}
        ///=> <v1>=10,|,<v1>=20,|,<v4>.EndWith(.jpg),|,<v1><v1>.initialized
        /// </summary>
        /// <param name="szIfConditions">Example : <v1>=10|<v1>=20|{<v4>.EndWith(.jpg)}|{<v1>.initialized}</param>
        /// <returns>'SortList' of string, See Example below</returns>
        static private ArrayList GetIfConditionArgs(string szIfConditionContent)
        {
            // If the text begins with '(', it collects each top-level parenthesised group and any
            // single '|' or '&' that directly follows a closing ')'. Otherwise the whole text is
            // one condition. For if(<a>.Equals(1)){...}, the condition text <a>.Equals(1) needs no
            // outer parentheses.
            ArrayList alArgs = new ArrayList();
            string subString;
            int strLen = szIfConditionContent.Length;
            char[] cInput = szIfConditionContent.ToCharArray();

            int first_paranthesisIdx = -1;
            int last_paranthesisIdx = -2; 

            // lastIdx is the last content index, so the closing ')' sits at lastIdx+1 and the next
            // character at lastIdx+2. Starting at -2 makes the first scan begin at 0.
            while (last_paranthesisIdx + 2 < strLen)
            {                
                // Only the first character of the whole text decides the mode, once for the entire
                // loop.
                if (szIfConditionContent[0] == '(')
                {
                     subString = FindFirstParenthesesContent(szIfConditionContent, last_paranthesisIdx + 2, '(', ')', ref first_paranthesisIdx, ref last_paranthesisIdx);

                }
                else
                {
                    subString = szIfConditionContent;
                    alArgs.Add(subString);
                    break;
                }

                // An unclosed '(' ends the scan; the rule is then ignored.
                if (subString == null)
                {
                    return null;
                }
                alArgs.Add(subString);
                if (last_paranthesisIdx + 2 < strLen)
                {
                    // In (<a>.StartWith(2))|(<b>.Equals(x)), the first group closes at index 17,
                    // so lastIdx is 16 and index 18 holds '|'. The increment makes the next scan
                    // begin at 19, the next '('.
                    if ((cInput[last_paranthesisIdx + 2] == '|') || (cInput[last_paranthesisIdx + 2] == '&'))
                    {
                        alArgs.Add(cInput[last_paranthesisIdx + 2].ToString());
                        // jump '(' and ')' and | or & char    
                        last_paranthesisIdx++;
                    }
                }
            }
            if (alArgs == null)
                return null;
            return alArgs;
        }
        // Zero based index : Find the string start and end with delimeter chars  
        // Input = string1<string2>string3 : start_Idx = 7   end_Idx = 11
        // Return the string after the start delimeter : string2         
        static private int evaluateBooleanExpression(string szBooleanExp, ref Dictionary<string, string> rexpInOutVarsList)
        {//  <variable>.operation(Operand)
            // Each of the three searches starts at index 0. <Phone>.StartWith(2) gives the name
            // Phone, the operation StartWith (text between the first '.' and the next '(') and the
            // operand 2. The result is 1 or 0 from the test, or -1 if any part is missing.
            int evalResult = -1;
            int first_paranthesisIdx = -1;
            int last_paranthesisIdx = -1;
            string variableName = FindFirstParenthesesContent(szBooleanExp, 0, '<', '>', ref first_paranthesisIdx, ref last_paranthesisIdx);
            string operationName = FindFirstParenthesesContent(szBooleanExp, 0, '.', '(', ref first_paranthesisIdx, ref last_paranthesisIdx);
            string operation_operand = FindFirstParenthesesContent(szBooleanExp, 0, '(', ')', ref first_paranthesisIdx, ref last_paranthesisIdx);

            if ((variableName != null) && (operationName != null) && (operation_operand != null))
            {
                if (ExecuteIsStringOperation(variableName, operationName, operation_operand, ref rexpInOutVarsList))
                {
                    evalResult = 1;
                }
                else
                {
                    evalResult = 0;
                }
            }
            else
                return -1; // variable not initialized

            return evalResult;
        }


        /// <summary>
        /// Only reads the dictionary. A missing key, an unrecognised operation name or a parse
        /// error gives false. Operation names are matched case-sensitively.
        /// </summary>
        static private bool ExecuteIsStringOperation(string szVariableName, string szOperation, string szOperand, ref Dictionary<string, string> rexpInOutVarsList)
        {// var4.Concat (var3)
            // Concat (var3);  Length;  StartWith;  Contain
            bool bretVal = false;
            string inputVar;
            try
            {
                if (rexpInOutVarsList.ContainsKey(szVariableName))
                {
                    inputVar = rexpInOutVarsList[szVariableName];

                    switch (szOperation)
                    {

                        // The operand must be an integer; "abc".Length(3) is true, while a
                        // non-numeric operand throws and is caught as false.
                        case "Length": bretVal = (inputVar.Length == int.Parse(szOperand));
                            break;
                        case "StartWith": bretVal = inputVar.StartsWith(szOperand);
                            break;
                        case "Contains": bretVal = inputVar.Contains(szOperand);
                            break;
                        case "EndWith": bretVal = inputVar.EndsWith(szOperand);
                            break;
                        case "Equals": bretVal = inputVar.Equals(szOperand);
                            break;
                        // Both sides are parsed as integers. The test is true when they share a
                        // set bit: 514 & 2 = 2 is true, but 512 & 2 = 0 is false.
                        case "BitWiseAnd": bretVal = ((int.Parse(inputVar) & int.Parse(szOperand)) > 0);
                            break;
                    }
                }
            }
            catch
            {
                bretVal = false;
            }

            return bretVal;
        }


        /// <summary>
        /// Applies a dot-separated chain in order, each operation working on the previous result.
        /// With value "  ABCDEF ", the chain .Trim.Substring(2,-1) trims to ABCDEF, then takes 4
        /// characters from index 2, giving CDEF.
        /// </summary>
        static private string ExecuteStringOperation(string szVar, string szOperations)
        {
            // Kept so that an exception discards every step of the chain, not just the failing
            // one.
            string szOrgVar = szVar;
            try
            {
                string[] szArgs0 = new string[] { "." };

                string[] operations = szOperations.Trim().Split(szArgs0, StringSplitOptions.RemoveEmptyEntries);
                foreach (string szOp in operations)
                {
                    string[] szArgs1 = new string[] { "(", ")", "," };

                    // Splits the name from its operands: Replace(-,/) becomes Replace, - and /.
                    // Empty pieces are dropped, so Replace(-,) yields two pieces and takes the
                    // error path. Numeric operands may carry spaces, since Convert.ToInt32 accepts
                    // surrounding whitespace.
                    string[] op_operand = szOp.Trim().Split(szArgs1, StringSplitOptions.RemoveEmptyEntries);
                    if (op_operand.Length >= 1)
                    {
                        switch (op_operand[0])
                        {
                            case "Range":
                            case "Substring":
                                // A wrong operand count logs and returns the value as transformed
                                // so far, skipping the rest of the chain. Unrecognised operation
                                // names fall through and are skipped without logging.
                                if (op_operand.Length == 3)
                                {// Substring(startIdx, length) : length = -1 means substring to end of the string
                                    int iStartIdx = Convert.ToInt32(op_operand[1]);
                                    int iLen = Convert.ToInt32(op_operand[2]);
                                    // Length -1 means to the end: for ABCDEF at index 2 it becomes
                                    // 6 - 2 = 4.
                                    if (iLen == -1)
                                        iLen = szVar.Length - iStartIdx;
                                    szVar = szVar.Substring(iStartIdx, iLen);
                                }
                                else
                                {
                                    AppLogger.LogMsgErr0("RegExpression.cs:ExecuteStringOperation: Sytax Err03: 'Substring(startIdx, length)' requires 2 parameters: " + szOp);
                                    return szVar;
                                }
                                break;

                            case "Replace":  // Replce (" - " , "");
                                if (op_operand.Length == 3)
                                    szVar = szVar.Replace(op_operand[1], op_operand[2]);
                                else
                                {
                                    AppLogger.LogMsgErr0("RegExpression.cs:ExecuteStringOperation: Sytax Err04: 'Replace(s1,s2)' requires 2 parameters: " + szOp);
                                    return szVar;
                                }
                                break;
                            case "Insert" : // Insert(startIdx, append)                               
                                if (op_operand.Length == 3)
                                {
                                    int iStartIdx = Convert.ToInt32(op_operand[1]);
                                    // Inserts the second operand before the given index; index 0
                                    // prefixes it.
                                    szVar = szVar.Insert(iStartIdx, op_operand[2]);
                                }
                                else
                                {
                                    AppLogger.LogMsgErr0("RegExpression.cs:ExecuteStringOperation: Sytax Err05: 'Insert(startIdx,s1)' requires 2 parameters: " + szOp);
                                    return szVar;
                                }
                                break;
                            case "Remove":
                                if (op_operand.Length == 3)
                                {// Remove(startIdx, count) count = -1 : remove to end of the string
                                    int iStartIdx = Convert.ToInt32(op_operand[1]);
                                    int iCount = Convert.ToInt32(op_operand[2]);
                                    // Count -1 removes to the end: ABCDEF with Remove(4,-1) uses
                                    // count 2 and gives ABCD.
                                    if (iCount == -1)
                                        iCount = szVar.Length - iStartIdx;
                                    szVar = szVar.Remove(iStartIdx, iCount);
                                }
                                else
                                {
                                    AppLogger.LogMsgErr0("RegExpression.cs:ExecuteStringOperation: Sytax Err06: 'Remove(startIdx,count)' requires 2 parameters: " + szOp);
                                    return szVar;
                                }
                                break;
                            case "Trim":
                                // Trim, TrimStart and TrimEnd take no operands. Given any, they
                                // return the current value without logging.
                                if (op_operand.Length == 1)
                                {
                                    szVar = szVar.Trim(); // no args
                                }
                                else
                                    return szVar;
                                break;
                            
                                case "TrimStart":
                                    if (op_operand.Length == 1)
                                    {
                                        szVar = szVar.TrimStart(); // no args
                                    }
                                    else
                                        return szVar;
                                    break;
                                case "TrimEnd":
                                    if (op_operand.Length == 1)
                                    {
                                        szVar = szVar.TrimEnd(); // no args
                                    }
                                    else
                                        return szVar;
                                    break;
                        }

                    }

                }


            }
            catch (Exception expn)
            {
                AppLogger.LogMsgErr3("RegularExp: ExecuteStringOperation() : "+szVar+szOperations+" Exception:"+expn.Message );
                // An out-of-range index or a non-numeric operand lands here. The original input is
                // returned unchanged.
                szVar = szOrgVar;
            }

            return szVar;
        }

        #region regex-subchars-function

        /// <summary>
        /// Returns the text between the first left delimiter found from startParseIdx and its
        /// balancing right delimiter, counting nested pairs. On success, startIdx and lastIdx are
        /// the inclusive bounds of that text; each is -1 if never reached. For
        /// (&lt;a&gt;.StartWith(2)) with '(' and ')', it returns &lt;a&gt;.StartWith(2) with bounds
        /// 1 and 16. Unbalanced input or any exception gives null.
        /// </summary>
        public static string FindFirstParenthesesContent(String szSubject, int startParseIdx, char leftDelimeterChar, char rightDelimeterChar, ref int startIdx, ref int lastIdx)
        {
            string subString = null;
            startIdx = -1;
            lastIdx = -1;
            try
            {
                Char[] cInput = szSubject.ToCharArray();
                string szOut = string.Empty;
                int parenthesesCount = 0;
                for (int i = startParseIdx; i < cInput.Length; i++)
                {
                    if (cInput[i] == leftDelimeterChar)
                    {
                        if (parenthesesCount == 0)
                        {
                            startIdx = i + 1; // first paranthesis
                        }
                        parenthesesCount++;
                    }
                    else if (cInput[i] == rightDelimeterChar)
                    {
                        parenthesesCount--;

                        // A right delimiter seen before any left one drives the count to -1 and
                        // stops the scan. The zero-count check then rejects it.
                        if (parenthesesCount <= 0)
                        {
                            lastIdx = i - 1;
                            break;
                        }
                    }
                }
                // Content is returned only if the depth came back to exactly zero after a left
                // delimiter. An unclosed pair leaves lastIdx at -1.
                if (parenthesesCount == 0 && startIdx != -1 && lastIdx != -1)
                {
                    subString = szSubject.Substring(startIdx, lastIdx - startIdx + 1);
                }
            }
            catch { }
            return subString;

        }


        /// <summary>
        /// TEST FUNCTION
        /// </summary>
        internal static void Test()
        {
            Dictionary < string ,string > hashData = null ;
            string ss = "if((C1)&(C2)&(C3)).{EXE_TRUE}.{EXE_FALSE}";
            ss = "if((<Phone>.StartWith(2))|(<Phone>.StartWith(5))&(C3)){EXE_TRUE}{EXE_FALSE}";
            eRegExpCommand regExpCmd = eRegExpCommand.CMD_NONE;
            bool bret = ApplyRule(ss,ref hashData, ref regExpCmd);

            return;

        }

        //if((<variable1>)|(<var2>.StartWith(VAL1))){EXE_TRUE}{EXE_FALSE}

        #endregion regex-subchars-func

        public static string IfMathcThenAppendString(String subject,string strToMatch,RegExp_IsMatch isMatchOption,string strToAppend, RegExp_AppendOptions appendOption)
        {

            string newStr = null;
            try
            {
                // The text is appended only when IsMatch returns an array, which depends on the
                // chosen match option.
                string[] mStr = IsMatch(subject, strToMatch, isMatchOption);
                if (mStr != null)
                {
                    switch (appendOption)
                    {
                        // The start option puts the added text before the subject and the end
                        // option after it. Middle gives null.
                        case RegExp_AppendOptions.start: newStr = strToAppend + subject; break;
                        case RegExp_AppendOptions.end: newStr = subject + strToAppend; break;
                    }
                }
            }
            catch
            {
            }
            // The result is null when there is no match, for the middle option, or when an
            // exception was swallowed.
            return newStr;
        }

        /// <summary>
        /// Returns null for no match, otherwise the parts of the subject left outside strToMatch.
        /// </summary>
        public static string[] IsMatch(String subject, string strToMatch, RegExp_IsMatch isMatchOption)
        {
            string[] mStr = null;
            string saveStr;
            switch (isMatchOption)
            {
                case RegExp_IsMatch.startWith:
                   if (subject.StartsWith(strToMatch))
                   {
                        saveStr = subject.Substring(strToMatch.Length);
                        // An exact match leaves an empty remainder, and startWith then reports no
                        // match.
                        if (saveStr.Length > 0)
                        {
                            mStr = new string[1];
                            mStr[0] = saveStr;
                        }
                    }
                    break;
                case RegExp_IsMatch.middle:
                    if (subject.Length >= strToMatch.Length)
                    {
                        string[] szArgs = new string[] { strToMatch };
                        // Splits the trimmed subject on strToMatch, even when it does not occur.
                        // For the subject a-b and "-" it gives a and b; for abc and x it gives
                        // just abc. The result is non-null whenever the subject is at least as
                        // long as strToMatch.
                        mStr = subject.Trim().Split(szArgs, StringSplitOptions.RemoveEmptyEntries);
                    }
                    break;
                case  RegExp_IsMatch.endWith:
                    if (subject.EndsWith(strToMatch))
                    {
                        // Unlike startWith, an exact match returns one empty string; report.jpg
                        // with .jpg gives report.
                        saveStr = subject.Substring(0, subject.Length - strToMatch.Length);
                        mStr = new string[1];
                        mStr[0] = saveStr;
                    }
                    break;
            }
            return mStr;
        }
    }
}
