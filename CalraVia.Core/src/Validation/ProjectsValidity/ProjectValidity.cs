using System;
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The validity items that an owner produced for a project.
    /// </summary>
    public class ProjectValidity
    {
        #region Fields

        private readonly List<ValidityItem> _items = new List<ValidityItem>();

        #endregion

        #region Properties

        public int OwnerId { get; set; }

        public Guid Guid { get; set; }

        internal List<ValidityItem> Items
        {
            get { return _items; }
        }

        #endregion

        #region Constructors

        public ProjectValidity()
            : this(0, Guid.Empty)
        {
        }

        public ProjectValidity(int ownerId)
            : this(ownerId, Guid.Empty)
        {
        }

        public ProjectValidity(int ownerId, Guid guid)
        {
            OwnerId = ownerId;
            Guid = guid;
        }

        #endregion

        #region Methods

        public void Add(ValidityItem item)
        {
            _items.Add(item);
        }

        /// <summary>
        /// Adds the items of another validity to this one; owner and guid stay.
        /// </summary>
        public void Merge(ProjectValidity other)
        {
            if (other != null)
                _items.AddRange(other._items);
        }

        public void SetItemsOwnerId()
        {
            _items.ForEach(item => item.OwnerId = OwnerId);
        }

        public void SetItemsGuids()
        {
            _items.ForEach(item => item.SetSingleGuid(Guid));
        }

        public IEnumerable<ValidityItem> GetWarnings()
        {
            return _items.Where(item => item.Severity == Severity.Warning);
        }

        public IEnumerable<ValidityItem> GetErrors()
        {
            return _items.Where(item => item.Severity == Severity.Error);
        }

        public IEnumerable<ValidityItem> GetBlocking()
        {
            return _items.Where(item => item.Severity == Severity.Blocking);
        }

        /// <summary>
        /// Splits the items into one validity per project guid, all with this owner.
        /// An item that refers to several projects goes into each of them; an item without guid into the empty guid's.
        /// </summary>
        public List<ProjectValidity> ToHomogeneousList()
        {
            List<ProjectValidity> ret = new List<ProjectValidity>();
            foreach (ValidityItem item in _items)
            {
                List<Guid> guids = item.Guids == null || item.Guids.Count == 0 ? new List<Guid> { Guid.Empty } : item.Guids;
                foreach (Guid guid in guids.Distinct())
                {
                    ProjectValidity pv = ret.FirstOrDefault(p => p.Guid == guid);
                    if (pv == null)
                    {
                        pv = new ProjectValidity(OwnerId, guid);
                        ret.Add(pv);
                    }
                    pv.Add(item);
                }
            }
            return ret;
        }

        #endregion
    }
}
