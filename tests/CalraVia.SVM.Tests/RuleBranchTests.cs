/*
 * Checks rule kinds one at a time, without the rest of the parser. Check wraps a rule body in a
 * single rule element, asks RuleFactory for the rule by name, validates a small document with it
 * and flattens the result into ValidityItems. Each theory then compares the number of items, or
 * their item ids, with the expected outcome for each case.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Factory;
using CalraVia.SVM.Model.RulesImplementation;
using Xunit;

namespace CalraVia.SVM.Tests
{
    /// <summary>
    /// The branches of the rule kinds that the validation jobs rest on, each rule made from its node as the parser does.
    /// </summary>
    public class RuleBranchTests
    {
        /// <summary>
        /// The name and body are inserted raw, so the body must be well-formed XML and the name
        /// must contain no quote characters.
        /// </summary>
        private static List<ValidityItem> Check(string name, string ruleBody, string documentXml)
        {
            XmlDocument rules = new XmlDocument();
            rules.LoadXml(string.Format("<rule name=\"{0}\" severity=\"error\" message=\"m\">{1}</rule>", name, ruleBody));
            Rule rule = new RuleFactory().GetRule(name, rules.DocumentElement);
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(documentXml);
            // A single ProjectValidity is wrapped in a list to reuse the flattening that turns it
            // into items.
            return ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { rule.Validate(doc, null) });
        }

        [Theory]
        [InlineData("Inclusion", "1", true)]
        [InlineData("Inclusion", "10", true)]
        [InlineData("Inclusion", "0", false)]
        [InlineData("Inclusion", "11", false)]
        [InlineData("Inclusion", "x", false)]
        [InlineData("Exclusion", "10", false)]
        [InlineData("Exclusion", "11", true)]
        public void FixedRangeBoundsAreInclusive(string rule, string value, bool valid)
        {
            // The bounds are 1 and 10: for Inclusion 1 and 10 pass while 0, 11 and the non-number
            // "x" are each reported, and for Exclusion 10 is reported while 11 passes.
            List<ValidityItem> items = Check(rule, "<leaf leaf=\"p/v\"/><lower>1</lower><upper>10</upper>", "<p><v>" + value + "</v></p>");

            Assert.Equal(valid ? 0 : 1, items.Count);
        }

        [Theory]
        [InlineData("InRange", "2,3")]
        [InlineData("OutOfRange", "1")]
        [InlineData("ComplexInRange", "3")]
        public void ItemBoundsAreReadPerItemWithTheirAddenda(string rule, string wrongIds)
        {
            // Each item carries its own bounds, lo 5 and hi 10, and an addendum that is read from
            // the same leaf for both bounds.
            const string body = "<slaveLeaf dataSource=\"p/items\" leaf=\"v\"/>"
                + "<masterLeafLowerBound dataSource=\"p/items\" leaf=\"lo\"/><masterLeafUpperBound dataSource=\"p/items\" leaf=\"hi\"/>"
                + "<masterLeafLowerBoundAddendum dataSource=\"p/items\" leaf=\"add\"/><masterLeafUpperBoundAddendum dataSource=\"p/items\" leaf=\"add\"/>";
            const string doc = "<p><items>"
                + "<item id=\"1\"><lo>5</lo><hi>10</hi><v>10</v><add>0</add></item>"
                + "<item id=\"2\"><lo>5</lo><hi>10</hi><v>12</v><add>2</add></item>"
                + "<item id=\"3\"><lo>5</lo><hi>10</hi><v>13</v><add>2</add></item>"
                + "</items></p>";

            // InRange reports 12 and 13 against 5..10, and OutOfRange reports only the 10, which
            // lies inside. ComplexInRange widens the upper bound by the addendum, so 12 is within
            // 10+2 and only 13 is reported.
            List<ValidityItem> items = Check(rule, body, doc);

            Assert.Equal(wrongIds, string.Join(",", items.Select(i => i.ItemId)));
        }

        [Theory]
        [InlineData("Minimum", 3, 0)]
        [InlineData("Minimum", 4, 1)]
        [InlineData("Maximum", 3, 0)]
        [InlineData("Maximum", 2, 1)]
        [InlineData("MinimumWithValue", 2, 0)]
        [InlineData("MaximumWithValue", 1, 1)]
        [InlineData("DynamicMinimumWithValue", 2, 1)]
        [InlineData("DynamicMaximumWithValue", 1, 1)]
        public void CountsCompareWithTheLimit(string rule, int count, int wrong)
        {
            // The document has three x nodes, two of them holding "a": Minimum passes at 3 and
            // fails at 4, Maximum passes at 3 and fails at 2, and the two "a" nodes meet a minimum
            // of 2 but exceed a maximum of 1.
            List<ValidityItem> items = Check(rule, "<leaf leaf=\"p/x\"/><count>" + count + "</count><value>a</value>", "<p><x>a</x><x>a</x><x>b</x></p>");

            Assert.Equal(wrong, items.Count);
        }

        [Theory]
        [InlineData("Dependency", true, false, false)]
        [InlineData("Dependency", false, false, true)]
        [InlineData("Conflict", true, true, false)]
        [InlineData("Conflict", true, false, true)]
        [InlineData("InverseDependency", false, true, false)]
        [InlineData("InverseDependency", true, true, true)]
        [InlineData("InverseConflict", false, false, false)]
        [InlineData("InverseConflict", false, true, true)]
        [InlineData("ExistOnValue", true, false, false)]
        [InlineData("ExistOnValue", false, false, true)]
        [InlineData("NotExistOnValue", true, true, false)]
        public void DependenciesFollowMasterAndSlave(string rule, bool master, bool slave, bool valid)
        {
            // The master leaf is present with the master value 1 only when master is true, and the
            // slave leaf only when slave is true.
            string doc = "<p>" + (master ? "<m>1</m>" : "") + (slave ? "<s/>" : "") + "</p>";

            // Dependency needs the slave when the master is present, and Conflict forbids the two
            // together. The inverse kinds check from the slave's side: a slave without its master,
            // or a slave standing alone, are both accepted as shown.
            List<ValidityItem> items = Check(rule, "<masterLeaf leaf=\"p/m\"/><slaveLeaf leaf=\"p/s\"/><masterLeafValue>1</masterLeafValue>", doc);

            Assert.Equal(valid ? 0 : 1, items.Count);
        }

        [Theory]
        [InlineData("ConditionedDynamicValueDependency", "1")]
        [InlineData("ConditionedDynamicValueConflict", "3")]
        public void ConditionedRulesCheckOnlyItemsPassingTheControl(string rule, string wrongIds)
        {
            // The control leaf selects only items whose on equals 1, so item 2 is never checked.
            const string body = "<masterLeaf dataSource=\"p/items\" leaf=\"src\"/><slaveLeaf dataSource=\"p/items\" leaf=\"dst\"/>"
                + "<controlLeaf dataSource=\"p/items\" leaf=\"on\"><compare>EQUALS</compare><value>1</value></controlLeaf>";
            const string doc = "<p><items>"
                + "<item id=\"1\"><on>1</on><src>a</src><dst>b</dst></item>"
                + "<item id=\"2\"><on>0</on><src>a</src><dst>c</dst></item>"
                + "<item id=\"3\"><on>1</on><src>d</src><dst>d</dst></item>"
                + "</items></p>";

            // Item 1 has differing src and dst, so Dependency reports it, and item 3 has equal
            // ones, so Conflict reports it. Item 2 differs too, yet is absent from both.
            List<ValidityItem> items = Check(rule, body, doc);

            Assert.Equal(wrongIds, string.Join(",", items.Select(i => i.ItemId)));
        }

        [Fact]
        public void ConditionedRulesPassOverAnItemWithoutTheSlaveLeaf()
        {
            const string body = "<masterLeaf dataSource=\"p/items\" leaf=\"src\"/><slaveLeaf dataSource=\"p/items\" leaf=\"dst\"/>"
                + "<controlLeaf dataSource=\"p/items\" leaf=\"on\"><compare>EQUALS</compare><value>1</value></controlLeaf>";
            // Item 2 passes the control but has no dst, and it is expected to be skipped rather
            // than reported.
            const string doc = "<p><items>"
                + "<item id=\"1\"><on>1</on><src>a</src><dst>b</dst></item>"
                + "<item id=\"2\"><on>1</on><src>a</src></item>"
                + "</items></p>";

            List<ValidityItem> items = Check("ConditionedDynamicValueDependency", body, doc);

            Assert.Equal("1", string.Join(",", items.Select(i => i.ItemId)));
        }

        [Fact]
        public void SameMacAddressOnTwoDevicesIsReportedForEach()
        {
            // Placeholder {0} takes the guid and {1} the id, and both devices share one MAC
            // address.
            const string device = "<device><guid>{0}</guid><id>{1}</id><deviceType>1</deviceType><projectName>P{1}</projectName><macAddress>00:11:22:33:44:55</macAddress><passwordOpen>x</passwordOpen></device>";
            Guid a = Guid.NewGuid();
            Guid b = Guid.NewGuid();

            List<ValidityItem> items = Check("MacAddress", "<leaf dataSource=\"plant\" itemLeaf=\"device\" leaf=\"macAddress\"/>",
                "<plant>" + string.Format(device, a, 1) + string.Format(device, b, 2) + "</plant>");

            // Each device's guid appears once, in document order.
            Assert.Equal(new[] { a, b }, items.SelectMany(i => i.Guids));
        }
    }
}
