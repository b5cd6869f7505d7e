/*
 * Shows the parameters of one test in a property grid, as one read-only row per parameter under a
 * root category named after the test and commented with its description. Populate gives the root
 * and rows consecutive ids and keeps each parameter in a table by its id. The grid callbacks use
 * that table to turn a row id back into its parameter, either to build its list of allowed values
 * or to pass an edited value into it. Populate must run before those callbacks, because the table
 * only exists after it. Setting data and the validity checks of the base grid throw
 * NotSupportedException.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using VisualHint.SmartPropertyGrid;

namespace calravia.GUIMaster.GUIControls {
    internal class PrpModbusTest : BTPropertyGrid {
        /// <summary>
        /// Maps each row id to its TestParameter; it is rebuilt by every Populate call.
        /// </summary>
        private Hashtable idParamAssociation;

        internal PrpModbusTest() {
            Tag = "propertyGrid";
        }

        internal void Populate(Test test) {
            try {
                // Resetting Id means the root gets 1 and the parameters 2, 3, …; for example,
                // three parameters get ids 2, 3 and 4.
                Id = 0;
                BeginUpdate();
                Clear();

                // A new table stops ids from a previously shown test from resolving to stale
                // parameters.
                idParamAssociation = new Hashtable();
                RootEnum = AppendRootCategory(++Id, test.Name);
                RootEnum.Property.ImageIndex = 0;
                RootEnum.Property.Comment = test.Description;

                PropertyEnumerator internalTestEnum = null;
                foreach (TestParameter param in test.ParameterList) {
                    idParamAssociation.Add(++Id, param);
                    internalTestEnum = AppendManagedProperty(RootEnum, Id, param.Description, typeof(string),
                        param.GetValueToDisplay(), param.Description, ReadOnlyAttribute.Yes);
                    internalTestEnum.Property.Tag = "RO";
                    internalTestEnum.Property.Feel = GetRegisteredFeel("edit");
                }

                EndUpdate();
            }
            catch (Exception ex) {
                // A BTException passes through as it is, while any other exception is replaced by
                // a plain BTException that does not carry the original exception.
                if (ex is BTException) {
                    throw ex;
                }
                else {
                    throw new BTException();
                }
            }
        }

        /// <summary>
        /// Returns null for ids with no entry, such as the root category's id 1.
        /// </summary>
        private TestParameter GetParameterFromId(int id) {
            if (idParamAssociation.ContainsKey(id)) {
                return idParamAssociation[id] as TestParameter;
            }
            return null;
        }

        protected override void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e) {
            try {
                base.OnDisplayedValuesNeeded(e);

                // The root and any row without a parameter get no value list.
                TestParameter param = GetParameterFromId(e.PropertyEnum.Property.Id);
                if (param == null) {
                    return;
                }

                string[] displayValues = null;
                switch (param.ParameterType) {
                    case ParameterType.NumericRange:
                        // The length Max_Range - Min_Range + 1 covers both bounds; for example,
                        // Min 2 and Max 5 give four entries "2" to "5" at indexes 0 to 3.
                        displayValues =
                            new string[param.AdmittedVal.Max_Range - param.AdmittedVal.Min_Range + 1];
                        for (int i = param.AdmittedVal.Min_Range; i <= param.AdmittedVal.Max_Range; i++) {
                            displayValues[i - param.AdmittedVal.Min_Range] = i.ToString();
                        }
                        break;
                    case ParameterType.StringCollection:
                        displayValues = new string[param.AdmittedVal.CollectionValue.Count];
                        int idx = 0;
                        // Each admitted value is listed as its ToString text, in enumeration
                        // order.
                        foreach (object value in param.AdmittedVal.CollectionValue) {
                            displayValues[idx++] = value.ToString();
                        }
                        break;
                }
                // Other parameter types leave displayValues null.
                e.DisplayedValues = displayValues;
            }
            catch (Exception) {
                CalraVia.GUIMasterCommon.LogManager.Log("[prpModbusTest][OnDisplayedValuesNeeded]OnDisplayValuesNeeded");
                // The exception is logged and then rethrown unchanged.
                throw;
            }
        }

        protected override void OnPropertyChanged(VisualHint.SmartPropertyGrid.PropertyChangedEventArgs e) {
            try {
                base.OnPropertyChanged(e);

                PropertyEnumerator property = e.PropertyEnum;
                TestParameter param = GetParameterFromId(property.Property.Id);
                // The value is taken as plain display text, and converting it is left to SetValue.
                string value = property.Property.Value.DisplayStringWithoutLook;
                param.SetValue(value);
            }
            catch (Exception) {
                CalraVia.GUIMasterCommon.LogManager.Log("[prpModbusTest][OnPropertyChanged]");
                throw;
            }
        }

        public override void SetData(object data) {
            throw new NotSupportedException();
        }

        public override bool CheckValidity() {
            throw new NotSupportedException();
        }

        public override bool CheckValidity(CalraVia.GUI.CommonComponents.Grids.ValidityCheckModes validityCheckMode,
            out CalraVia.Core.Validation.NodeListValidation.NodeStatus nodeStatus) {
            throw new NotSupportedException();
        }
    }
}
