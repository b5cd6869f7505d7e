/*
 * Checks that PrjValidityManager lists a validity group's items, narrows them to the active owners
 * and device once a configuration is set, and hides errors or warnings through its two checkbox
 * handlers. The test is one sequence: Update, SetActiveConfiguration, the handlers, then
 * ResetProjectValidity. Each expected list depends on the state the previous step left.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalraVia.BTValidityManagerWpf;
using CalraVia.BTValidityManagerWpf.Utility;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using Xunit;

namespace CalraVia.BTValidityManagerWpf.Tests
{
    /// <summary>
    /// The validity panel's list (job 4), computed by PrjValidityManager without the WPF BTValidity
    /// (WPF does not run under Mono).
    /// </summary>
    public class PrjValidityManagerTests
    {
        /// <summary>
        /// Sets only severity and description, because the test tells rows apart by description
        /// alone.
        /// </summary>
        private static ValidityItem Item(Severity severity, string description)
        {
            return new ValidityItem { Severity = severity, ItemValidityDescription = description };
        }

        /// <summary>
        /// Maps each row to its item's description, so a whole list, header rows included, is
        /// compared in order.
        /// </summary>
        private static List<string> Shown(PrjValidityManager mgr)
        {
            return mgr.Rows.Select(r => r.Item.ItemValidityDescription).ToList();
        }

        [Fact]
        public void ListsTheGroupsItemsOfTheActiveOwnersAndFiltersErrorsAndWarnings()
        {
            // The manager reads its texts, such as the "Project … is not valid" header, from this
            // static resource manager, so it is set before any row is built. The English strings
            // are read from a resource embedded in the manager's own assembly.
            BTValidatorUtility.BTValidityManagerResourceManager = new TxtResourceManager(new StreamReader(typeof(PrjValidityManager).Assembly
                .GetManifestResourceStream("BTValidityManagerWpf.Resources.BTValidityManagerWpf.strings.en.txt")));
            Guid device = Guid.NewGuid();
            // Two groups share owner id -100 on different devices; after the device is made
            // active, only this one's items remain.
            ProjectValidity svm = new ProjectValidity(-100, device);
            svm.Add(Item(Severity.Error, "address out of range"));
            svm.Add(Item(Severity.Warning, "name too long"));
            ProjectValidity other = new ProjectValidity(-100, Guid.NewGuid());
            other.Add(Item(Severity.Error, "other device"));
            // No device Guid here; this group is kept by its owner id 7 alone.
            ProjectValidity component = new ProjectValidity(7);
            component.Add(Item(Severity.Blocking, "missing scenario"));
            // Owner -101 is not in the active list, so its warning drops out later.
            ProjectValidity plant = new ProjectValidity(-101);
            plant.Add(Item(Severity.Warning, "plant warning"));
            ProjectValidityGroup group = new ProjectValidityGroup { svm, other, component, plant };

            PrjValidityManager mgr = new PrjValidityManager(null);
            // With no configuration set, every item of every group is listed in insertion order,
            // with no header.
            mgr.Update(group);
            Assert.Equal(new[] { "address out of range", "name too long", "other device", "missing scenario", "plant warning" }, Shown(mgr));

            // Adds the header row for the named project, followed by the items of the active
            // owners on the active device.
            mgr.SetActiveConfiguration(new List<int> { -100, 7 }, device, new List<string> { "Kitchen" });
            Assert.Equal(new[] { "Project Kitchen is not valid", "address out of range", "name too long", "missing scenario" }, Shown(mgr));
            // Of the four rows, one is the warning; the error count of 3 matches the other three
            // rows.
            Assert.Equal(3, mgr.ErrorsCount);
            Assert.Equal(1, mgr.WarningsCount);
            // Rows[3] is "missing scenario", which carries its group's owner id.
            Assert.Equal(7, mgr.Rows[3].OwnerId);

            // The first toggle hides errors, the header with them, and leaves the warning.
            mgr.uiCheckBoxErrors_CheckedChanged(null, EventArgs.Empty);
            Assert.Equal(new[] { "name too long" }, Shown(mgr));
            mgr.uiCheckBoxWarnings_CheckedChanged(null, EventArgs.Empty);
            Assert.Empty(mgr.Rows);
            // Turning errors back on restores them while warnings stay hidden. The warning count
            // still reads 1, so counts do not follow the filter.
            mgr.uiCheckBoxErrors_CheckedChanged(null, EventArgs.Empty);
            Assert.Equal(new[] { "Project Kitchen is not valid", "address out of range", "missing scenario" }, Shown(mgr));
            Assert.Equal(1, mgr.WarningsCount);

            // Reset removes the items but keeps the active project's header.
            mgr.ResetProjectValidity();
            Assert.Equal(new[] { "Project Kitchen is not valid" }, Shown(mgr));
        }
    }
}
