using System.Collections.Generic;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// A step (a tab or a wizard page) of the panel: its layout and the controls in its columns
    /// </summary>
    internal class Step
    {
        internal Step(int id, int index, string name)
        {
            Id = id;
            Index = index;
            Name = name;
            Valid = true;
            Layout = new Layout();
            Controls = new List<SDCControlModel>();
        }

        internal int Id { get; private set; }
        internal int Index { get; set; }
        internal string Name { get; private set; }
        internal bool Valid { get; set; }
        internal Layout Layout { get; private set; }
        internal List<SDCControlModel> Controls { get; private set; }

        /// <summary>
        /// Id of the control shown in a column (the components take the ids of their controls)
        /// </summary>
        internal int GetSDCComponentIdFromColumnId(int columnId)
        {
            SDCControlModel ctrl = Controls.Find(c => c.ColumnId == columnId);
            return ctrl == null ? -1 : ctrl.Id;
        }
    }
}
