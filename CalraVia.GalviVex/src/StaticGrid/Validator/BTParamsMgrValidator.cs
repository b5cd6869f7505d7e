/*
 * Checks a value typed into one parameter's grid row against that parameter's rules before the
 * value is accepted.
 */
using System;
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.StaticGrid.Converter;

namespace CalraVia.GalviVex.StaticGrid.Validator
{
    class BTParamsMgrValidator : PropertyValidatorBase
    {
        /// <summary>
        /// Kept from construction; only par is read by Check.
        /// </summary>
        PGParametersManager pg;
        PropertyEnumerator pEnum;
        Parameter par;

        public BTParamsMgrValidator(PGParametersManager pg, PropertyEnumerator pEnum, Parameter par)
        {
            this.pg = pg;
            this.pEnum = pEnum;
            this.par = par;
        }

        public override bool Check(object value, bool modify)
        {
            string message = "";
            if (value == null)
            {
                // A null value is always rejected, without setting a message.
                System.Console.WriteLine("[TextValidator][Check] value=null!");
                return false;
            }
            
            // Blank or whitespace-only text passes without type or regex checks when the parameter
            // is not mandatory; for a mandatory parameter it goes on to the checks.
            if (value.ToString().Trim().Equals("") && !this.par.Mandatory)
            {
                return true;
            }

            // The type check runs before the regular expression check. The first failure's message
            // goes into the static PropertyValidatorBase.Message and false is returned.
            if (!ValidatorManager.CheckType(this.par, value, out message))
            {
                PropertyValidatorBase.Message = message;
                return false;
            }

            if (!ValidatorManager.CheckRegExp(this.par, value, out message))
            {
                PropertyValidatorBase.Message = message;
                return false;
            }

            return true;
        }
    }
}
