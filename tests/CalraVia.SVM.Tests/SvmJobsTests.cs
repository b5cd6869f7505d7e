/*
 * Exercises SVM's validation jobs end to end, using rule and project XML files from the data
 * folder beside the test binary. Run subscribes to SVM's four events and starts a validation. It
 * then blocks until ValidationPerformed or ErrorCollected signals a shared ManualResetEventSlim,
 * and records each event as a text line so a test can assert the exact order. Describe flattens a
 * ProjectValidity into "severity leaf itemId" strings for comparison. Because SVM keeps its
 * strings in static state, the assembly attribute runs these tests one at a time.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterCommon;
using CalraVia.SVM.Model;
using Xunit;

// SVM keeps its strings in static state: its tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CalraVia.SVM.Tests
{
    public class SvmJobsTests
    {
        /// <summary>
        /// Resolved from the test assembly's base directory, so the rule and project files must be
        /// copied beside the built tests.
        /// </summary>
        private static readonly string _dataDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
        /// <summary>
        /// Fixed GUIDs whose first characters, 'a' and 'b', are what Run writes into its event
        /// lines, so the expected strings can tell the two projects apart.
        /// </summary>
        private static readonly Guid _guidA = new Guid("aaaaaaaa-0000-0000-0000-000000000001");
        private static readonly Guid _guidB = new Guid("bbbbbbbb-0000-0000-0000-000000000002");
        // the severities have aliases, so their ToString is not one name
        private static readonly string[] _severityNames = { "Generic", "Warning", "Error", "Blocking" };

        #region helpers

        /// <summary>
        /// Wraps literal text in a StringReader, so a test can give SVM its own inline string
        /// table, as ChangeLanguageRereadsMessages does with one Italian entry.
        /// </summary>
        private static TxtResourceManager Strings(string text)
        {
            return new TxtResourceManager(new StringReader(text));
        }

        /// <summary>
        /// Each call parses the file into a new XmlDocument, so one loaded project can be edited
        /// without affecting other loads of the same file.
        /// </summary>
        private static XmlDocument Load(string file)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(_dataDir, file));
            return doc;
        }

        /// <summary>
        /// Runs a validation as the director does: collects what SVM raises on its thread until ValidationPerformed.
        /// Each event is written as a line: "ready owner guid n", "reset owner", "performed".
        /// </summary>
        private static List<ProjectValidity> Run(SVM svm, Action validate, List<string> events)
        {
            // Filled in the order ValidatyItemReady fires, so callers can index results by event
            // position.
            List<ProjectValidity> results = new List<ProjectValidity>();
            Exception error = null;
            ManualResetEventSlim done = new ManualResetEventSlim();
            // A result with owner -100, GUID _guidB and one validity item is written as "ready
            // -100 b 1"; Guid.Empty is written as "-".
            ValidatyItemReadyEventHandler ready = pv =>
            {
                results.Add(pv);
                events.Add(string.Format("ready {0} {1} {2}", pv.OwnerId, pv.Guid == Guid.Empty ? "-" : pv.Guid.ToString().Substring(0, 1), ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { pv }).Count));
            };
            ResetValidityItemNeededEventHandler reset = (sender, ownerId) => events.Add("reset " + ownerId);
            // Either the end of the validation or a collected error releases the wait; the error
            // is kept so it can be rethrown on the test thread.
            ValidationResultReadyEventHandler performed = () => { events.Add("performed"); done.Set(); };
            ErrorCollectedEventHandler failed = (sender, ex) => { error = ex; done.Set(); };
            // Handlers are attached before validate runs, so events raised early on SVM's thread
            // are still recorded.
            svm.ValidatyItemReady += ready;
            svm.ResetValidityItemNeeded += reset;
            svm.ValidationPerformed += performed;
            svm.ErrorCollected += failed;
            try
            {
                validate();
                // Bounds the wait to 20 seconds, so a validation that never signals fails the test
                // instead of hanging it.
                Assert.True(done.Wait(20000), "validation did not end");
                // An exception passed through ErrorCollected is rethrown here, so the test fails
                // with SVM's own error rather than with missing results.
                if (error != null)
                    throw error;
                return results;
            }
            finally
            {
                // Unsubscribing matters because tests reuse one SVM for several runs; handlers
                // left attached would add the next run's events to an earlier list a second time.
                svm.ValidatyItemReady -= ready;
                svm.ResetValidityItemNeeded -= reset;
                svm.ValidationPerformed -= performed;
                svm.ErrorCollected -= failed;
            }
        }

        private static List<string> Describe(ProjectValidity pv)
        {
            // The severity's int value indexes _severityNames, so it must be 0 to 3; any other
            // value throws IndexOutOfRangeException.
            return ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { pv })
                .Select(i => string.Format("{0} {1} {2}", _severityNames[(int)i.Severity], i.Leaf, i.ItemId)).ToList();
        }

        #endregion

        /// <summary>Job 1: one device's project against the shipped sample rules, as SVMFactory creates SVM.</summary>
        [Fact]
        public void SingleDeviceValidationReportsBrokenRulesThenEnds()
        {
            SVM svm = new SVM(_dataDir, "SampleDeviceRules.xml", "en", Strings(""));
            List<string> events = new List<string>();

            // Single() also asserts that a single-project validation yields exactly one
            // ProjectValidity.
            ProjectValidity good = Run(svm, () => svm.Validate(Load("GoodProject.xml")), events).Single();
            ProjectValidity bad = Run(svm, () => svm.Validate(Load("BadProject.xml")), events).Single();

            // Both runs share one events list, so the expectation covers both in order: owner
            // -100, no GUID, and 0 items for the good project, then 6 items for the bad one.
            Assert.Equal(new[] { "ready -100 - 0", "performed", "ready -100 - 6", "performed" }, events);
            Assert.Empty(Describe(good));
            // General-section items have an empty ItemId, which leaves a trailing space; channel
            // items carry the channel id, so firstRegister appears once for channel 1 and once for
            // channel 2.
            Assert.Equal(new[]
            {
                "Error project/general/modbusAddress ",
                "Error project/general/ipAddress ",
                "Warning project/channels/name 1",
                "Error project/channels/setPoint 2",
                "Error project/channels/firstRegister 1",
                "Error project/channels/firstRegister 2"
            }, Describe(bad));
        }

        /// <summary>Job 2: a plant of two devices: per-device results, then plant (-101) and multi-project (-102) results.</summary>
        [Fact]
        public void PlantValidationReportsDevicesPlantAndOverlaps()
        {
            string rules = Path.Combine(_dataDir, "SampleDeviceRules.xml");
            // Plant form of the constructor: plant rules, multi-project rules, a map from device
            // type "1" to the device rules file, an empty Hashtable, the language and the string
            // table.
            SVM svm = new SVM(Path.Combine(_dataDir, "PlantRules.xml"), Path.Combine(_dataDir, "MultiProjectRules.xml"),
                new Dictionary<DeviceTypeIdentifier, string> { { new DeviceTypeIdentifier("1"), rules } }, new Hashtable(), "en", Strings(""));
            XmlDocument projectB = Load("GoodProject.xml");
            // Only channel 2's setPoint in project B is changed, to "95", so B carries one
            // device-level item while A has none.
            projectB.SelectSingleNode("project/channels/item[@id='2']/setPoint").InnerText = "95";
            List<ValidationItem> items = new List<ValidationItem>
            {
                new ValidationItem { DeviceType = new DeviceTypeIdentifier("1"), XmlToValidate = Load("GoodProject.xml"), Guid = _guidA },
                new ValidationItem { DeviceType = new DeviceTypeIdentifier("1"), XmlToValidate = projectB, Guid = _guidB }
            };
            List<string> events = new List<string>();

            // The plant document goes in with the per-device items; the results come back in event
            // order and are indexed positionally below.
            List<ProjectValidity> results = Run(svm, () => svm.Validate(Load("Plant.xml"), items), events);

            // Device results (-100) come first. The plant owner -101 then gets a reset followed by
            // its result, and the multi-project owner -102 gets a reset followed by one result per
            // project.
            Assert.Equal(new[] { "ready -100 a 0", "ready -100 b 1", "reset -101", "ready -101 b 1", "reset -102", "ready -102 a 1", "ready -102 b 1", "performed" }, events);
            // results[1] is project B's device result; its single item names only _guidB and stays
            // owned by -100.
            ValidityItem setPoint = ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { results[1] }).Single();
            Assert.Equal(new[] { _guidB }, setPoint.Guids);
            Assert.Equal(-100, setPoint.OwnerId);
            // results[2] is the plant (-101) result, which carries one item about the MAC address.
            ValidityItem mac = ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { results[2] }).Single();
            Assert.Equal("Project Tank: the MAC address \"00:11:22:33:44\" is not valid", mac.ItemValidityDescription);
            ValidityItem overlap = ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { results[3] }).Single();
            // Assert.Same shows that the two -102 results share one ValidityItem instance, which
            // lists both project GUIDs.
            Assert.Same(overlap, ProjectValidityUtility.GetValidityItems(new List<ProjectValidity> { results[4] }).Single());
            Assert.Equal("Projects share the addresses 1", overlap.ItemValidityDescription);
            Assert.Equal(new[] { _guidA, _guidB }, overlap.Guids);
        }

        /// <summary>Job 3: after a language change the messages come from the new language's strings.</summary>
        [Fact]
        public void ChangeLanguageRereadsMessages()
        {
            SVM svm = new SVM(_dataDir, "SampleDeviceRules.xml", "en", Strings(""));
            ProjectValidity before = Run(svm, () => svm.Validate(Load("BadProject.xml")), new List<string>()).Single();

            // The new table overrides only InRange. Its placeholders show the argument order: {1}
            // is the leaf, {0} the value, {2} and {3} the bounds.
            svm.ChangeLanguage("it", Strings("SVM.Rules.InRange={1} vale {0}, deve stare tra {2} e {3}"));
            ProjectValidity after = Run(svm, () => svm.Validate(Load("BadProject.xml")), new List<string>()).Single();

            Assert.Equal("project/general/modbusAddress is 0, it must be between 1 and 247", before.GetErrors().First().ItemValidityDescription);
            // Traced with leaf modbusAddress, value 0 and bounds 1 and 247, the Italian template
            // gives "vale 0, deve stare tra 1 e 247".
            Assert.Equal("project/general/modbusAddress vale 0, deve stare tra 1 e 247", after.GetErrors().First().ItemValidityDescription);
        }

        /// <summary>A rule without its mandatory element: SVM refuses the rules file and tells which rule.</summary>
        [Fact]
        public void RuleWithoutMandatoryElementIsRefused()
        {
            // A fresh GUID-named temp folder keeps this rules file from colliding with other runs.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            // The Maximum rule has only its leaf element, which is what makes the constructor
            // refuse the file.
            File.WriteAllText(Path.Combine(dir, "rules.xml"), "<rules><rule name=\"Maximum\" severity=\"error\" message=\"m\"><leaf leaf=\"a/b\"/></rule></rules>");

            BTException ex = Assert.Throws<BTException>(() => new SVM(dir, "rules.xml", "en", Strings("")));

            // The message begins with the rule's own XML, so the refused rule can be identified.
            Assert.StartsWith("Rule not valid: <rule name=\"Maximum\"", ex.Message);
            Directory.Delete(dir, true);
        }
    }
}
