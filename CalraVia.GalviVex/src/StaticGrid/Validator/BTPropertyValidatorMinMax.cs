using System;
using System.Windows.Forms;
using System.ComponentModel;

using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.StaticGrid.Validator
{
    class BTPropertyValidatorMinMax : PropertyValidatorMinMax
    {
        private TypeConverter _typeConverter;
        private Parameter _par;
        private Property _property;



        public BTPropertyValidatorMinMax(IComparable min, IComparable max, TypeConverter typeConverter, Parameter par, Property ownerProperty): base(min, max)
        {
            _typeConverter = typeConverter;
            _par = par;
            _property = ownerProperty;

        }


        public override bool Check(object value, bool modify)
        {
            if (value == null) return true;

            if (Enumerator ==null)
                throw new System.NullReferenceException("The constructor of the validator should have been passed an enumerator on the corresponding property.");

            var propertyNewValue = (IComparable)value;
            Console.WriteLine("[BTPropertyValidatorMinMax][Check] valueToCheck = {0}", propertyNewValue);
			// USO int.Parse perche in BP e SP il valore dei parametri numerici veniva salvato con decimali!
			// e quando il valore veniva impostato da GrpTool come 24000 a 24000.0000 e se si modificava anche 
			// con lo stesso valore, NON andava a modificare il nodo nell'xml del progetto!
			propertyNewValue = System.Int32.Parse(propertyNewValue.ToString());
			
            bool valid = true;

            if (propertyNewValue.CompareTo(Min) < 0)
            {
                if(modify)
                    Enumerator.Property.Value.SetValue( Min);
                valid = false;
            }
            else if (propertyNewValue.CompareTo(Max) > 0)
            {
                if(modify)
                    Enumerator.Property.Value.SetValue( Max);
                valid = false;
            }
            if (!valid)
                PropertyValidatorBase.Message = propertyNewValue + " is not contained between " + Min + " and " + Max + ".";
            else
                PropertyValidatorBase.Message = "";

            return valid;

        }

    }
}
