using System;
using System.Collections;

namespace ADFinder.AppRegistry
{
    /// <summary>
    /// Customer rules for synced rows (see Features/RegExpression). Every value of the key whose
    /// name holds "RULE" is a rule, run in name order; REG_EXP_VARS_SOURCE picks the names the
    /// rules use: 0 local column names, otherwise directory attribute names. No rules by default.
    /// </summary>
    internal class Reg_RegExprRules : Reg_Base
    {
        private const string RULE_KEY = "RULE";

        public Reg_RegExprRules(bool bCurrentUser, string regPath, bool bWritable)
            : base(bCurrentUser, regPath, bWritable)
        {
        }

        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            AddHashTable(htCustomerParams, hTableInt, "REG_EXP_VARS_SOURCE", 0);
            AddHashTableWildCard(htCustomerParams, hTableStr, RULE_KEY);
        }

        public override void LoadValuesFromRegistry()
        {
            base.LoadValuesFromRegistry(RULE_KEY);
        }

        public int RegExpVarsSource
        {
            get { return Convert.ToInt32(hTableInt["REG_EXP_VARS_SOURCE"]); }
            set { SetKeyValue("REG_EXP_VARS_SOURCE", value); }
        }

        /// <summary>
        /// A new list on each read, sorted by rule name.
        /// </summary>
        public SortedList RegExpressionRulesList
        {
            get { return new SortedList(hTableStr); }
        }
    }
}
