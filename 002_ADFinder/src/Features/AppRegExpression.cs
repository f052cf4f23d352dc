/*
 * Runs the application's configured rule list against one row. IsRegExpProcessRequired tells
 * callers whether any rules exist. ApplyCustomerRulesOnRow passes each rule, in list order,
 * through RegExpression.ApplyRule on one shared dictionary.
 */
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.IO.Pipes;
using System.Windows.Forms;
using ADFinder.CustomControls;

namespace ADFinder.Features
{
    public class AppRegExpression : RegExpression
    {
        public AppRegExpression()
        {
        }

        static public bool IsRegExpProcessRequired
        {
            get
            {
                return (AppReg.Instance.RegExpressionRulesList.Count > 0);
            }
        }

        static public bool ApplyCustomerRulesOnRow(ref Dictionary<string, string> regExpInOutVarslist, ref RegExpression.eRegExpCommand regExpResponse)
        {
            SortedList slRegExpressionList = AppReg.Instance.RegExpressionRulesList;
            bool bAnyRuleApplied = false;
            // All rules work on the same dictionary, so a rule sees the values that earlier rules
            // wrote. The SortedList yields its values in key order.
            foreach (string szRegExp in slRegExpressionList.Values)
            {
                regExpResponse = RegExpression.eRegExpCommand.CMD_NONE;
                bool bRuleApplied = RegExpression.ApplyRule(szRegExp, ref regExpInOutVarslist, ref regExpResponse);
                // A reject stops the loop at once and returns that rule's result, which is false
                // on the reject path. Callers must therefore read regExpResponse, not just the
                // return value.
                if (regExpResponse == RegExpression.eRegExpCommand.CMD_REJECT_RECORD)
                {
                    return bRuleApplied;
                }
                if (bRuleApplied)
                {
                    bAnyRuleApplied = true;
                }
            }
            return bAnyRuleApplied;
        }
    }
}
