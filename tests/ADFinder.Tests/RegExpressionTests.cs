/*
 * Checks RegExpression.ApplyRule on a fixed three-value row. Apply runs one rule with a CMD_NONE
 * command and returns the variable "r" the rule set, or null when the rule set nothing. The theory
 * cases pick the then or the else block of if(...){...}{...}.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ADFinder.Features;
using Xunit;

namespace ADFinder.Tests
{
    public class RegExpressionTests
    {
        private static string Apply(string rule, Dictionary<string, string> vars)
        {
            RegExpression.eRegExpCommand cmd = RegExpression.eRegExpCommand.CMD_NONE;
            RegExpression.ApplyRule(rule, ref vars, ref cmd);
            string result;
            // Null tells an ignored rule apart from one that set r to an empty string.
            return vars.TryGetValue("r", out result) ? result : null;
        }

        private static Dictionary<string, string> Row()
        {
            return new Dictionary<string, string> { { "Phone", "555-0101" }, { "Flags", "514" }, { "Name", "Ann" } };
        }

        [Theory]
        [InlineData("(<Phone>.StartWith(555))", "yes")]
        [InlineData("(<Phone>.EndWith(0101))", "yes")]
        [InlineData("(<Phone>.Contains(-))", "yes")]
        [InlineData("(<Name>.Equals(Ann))", "yes")]
        [InlineData("(<Name>.Length(4))", "no")]
        [InlineData("(<Flags>.BitWiseAnd(2))", "yes")]
        [InlineData("(<Name>.Equals(Bob))&(<Phone>.StartWith(555))", "no")]
        [InlineData("(<Name>.Equals(Bob))|(<Phone>.StartWith(555))", "yes")]
        [InlineData("(<Name>.Equals(Ann))|(<Name>.Equals(Bob))&(<Phone>.StartWith(9))", "no")]
        public void ConditionsChooseTheBranch(string condition, string expected)
        {
            Assert.Equal(expected, Apply("if(" + condition + "){<r>=yes}{<r>=no}", Row()));
        }

        [Fact]
        public void StringOperationsChainOnAVariable()
        {
            // "555-0101" becomes "555/0101" after Replace, and Substring(4,-1) takes it from index
            // 4 to the end, giving "0101".
            Assert.Equal("0101", Apply("{<r>=<Phone>.Replace(-,/).Substring(4,-1)}", Row()));
            // Range(0,3) gives "555", which follows the literal "tel ".
            Assert.Equal("tel 555", Apply("{<r>=tel +<Phone>.Range(0,3)}", Row()));
        }

        [Fact]
        public void AnUnclosedParenthesisIgnoresTheRule()
        {
            // Runs on a task with a 5 s limit, so a hang on the malformed rule fails the test
            // instead of blocking the run. The condition is one closing parenthesis short.
            Task<string> run = Task.Run(() => Apply("if((<Name>.Equals(Ann)){<r>=yes}{<r>=no}", Row()));

            Assert.True(run.Wait(5000));
            Assert.Null(run.Result);
        }
    }
}
