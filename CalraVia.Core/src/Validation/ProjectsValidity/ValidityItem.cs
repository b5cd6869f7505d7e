using System;
using System.Collections.Generic;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// A single validation result: what is wrong, where, and for which projects.
    /// </summary>
    public class ValidityItem
    {
        #region Properties

        public Severity Severity { get; set; }

        /// <summary>
        /// Localized description of the problem.
        /// </summary>
        public string ItemValidityDescription { get; set; }

        /// <summary>
        /// XPath of the items container, when the leaf is item-relative.
        /// </summary>
        public string DataSource { get; set; }

        /// <summary>
        /// Leaf relative to the item of the data source.
        /// </summary>
        public string RelativeLeaf { get; set; }

        /// <summary>
        /// Identifier of the wrong item, when the leaf is item-relative.
        /// </summary>
        public string ItemId { get; set; }

        /// <summary>
        /// Leaf (XPath) that is not valid.
        /// </summary>
        public string Leaf { get; set; }

        /// <summary>
        /// Projects the item refers to.
        /// </summary>
        public List<Guid> Guids { get; set; }

        /// <summary>
        /// Owner of the item (the validating module).
        /// </summary>
        public int OwnerId { get; set; }

        /// <summary>
        /// False when a double click on the item must not be notified.
        /// </summary>
        public bool RaiseDoubleClick { get; set; }

        #endregion

        #region Constructor

        public ValidityItem()
        {
            Severity = Severity.Generic;
            Guids = new List<Guid>();
            RaiseDoubleClick = true;
        }

        #endregion

        #region Methods

        /// <summary>
        /// The item refers to the single project with the given guid.
        /// </summary>
        public void SetSingleGuid(Guid guid)
        {
            Guids = new List<Guid> { guid };
        }

        #endregion
    }
}
