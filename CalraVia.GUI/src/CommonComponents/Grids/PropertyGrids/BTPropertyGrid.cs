using System.Collections.Generic;
using CalraVia.Core.Validation.NodeListValidation;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GUI.CommonComponents.Grids.PropertyGrids
{
    /// <summary>
    /// The application's property grid: numbers its properties, keeps the list of appended ones and
    /// marks their validity through BTPropertyTag.
    /// </summary>
    public class BTPropertyGrid : PropertyGrid
    {
        #region Fields

        private int _lastId;
        private readonly List<PropertyEnumerator> _propList = new List<PropertyEnumerator>();

        #endregion

        #region Properties

        /// <summary>
        /// The properties appended to the grid
        /// </summary>
        public List<PropertyEnumerator> PropList
        {
            get { return _propList; }
        }

        /// <summary>
        /// Id of the last property numbered (the counter of NewId)
        /// </summary>
        public int Id
        {
            get { return _lastId; }
            set { _lastId = value; }
        }

        /// <summary>
        /// The root category of the grid
        /// </summary>
        public PropertyEnumerator RootEnum { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// A new property id
        /// </summary>
        public int NewId()
        {
            return ++_lastId;
        }

        /// <summary>
        /// Resets the validity tag of every appended property
        /// </summary>
        public void ResetTag()
        {
            foreach (PropertyEnumerator pEnum in _propList)
            {
                pEnum.Property.Tag = new BTPropertyTag(PropertyStatusTags.status_null);
            }
        }

        public virtual void SetImages()
        {
        }

        public virtual void SetData(object data)
        {
        }

        public virtual bool CheckValidity()
        {
            return true;
        }

        public virtual bool CheckValidity(ValidityCheckModes validityCheckMode, out NodeStatus nodeStatus)
        {
            nodeStatus = default(NodeStatus);
            return true;
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Rounds the value of a trackbar property to its step
        /// </summary>
        protected void OnPropertyChangedForTrackbar(PropertyChangedEventArgs e, int step, string value)
        {
            int v;
            if (step <= 1 || !int.TryParse(value, out v))
            {
                return;
            }
            int rounded = (int)System.Math.Round((double)v / step) * step;
            if (rounded != v)
            {
                e.PropertyEnum.Property.Value.SetValue(rounded.ToString());
            }
        }

        #endregion
    }
}
