/*
 * Describes how a computed value is formed from other parameters: an operator, a prefix, a suffix,
 * a separator and the ids of the source parameters. GetListOfOperators resolves those ids to their
 * current values, and ConvertOperatorType maps operator text to the enum.
 */
using System;
using System.Collections.Generic;
using CalraVia.GalviVex.Model;

using CalraVia.Core;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Plugins.Common.Reflection;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Utility;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Managers;


namespace CalraVia.GalviVex.Model
{
	#region ComputedInfo

	internal class ComputedInfo
	{
		internal ComputedOperatorType ComputedOperator { get; set; }
		internal string Prefix { get; set; }
		internal string Suffix { get; set; }
		internal string ConcatenationString { get; set; }
		internal string[] Parameters { get; set; }

		/// <summary>
		/// Values come back in the order of Parameters. Parameters is null after the constructor,
		/// so it must be assigned before this is called.
		/// </summary>
		internal List<string> GetListOfOperators(Entities model)
		{
			List<string> parameters = new List<string>();
			foreach (string param in Parameters)
			{
				parameters.Add(model.GetParameter(param).Value);
			}

			return parameters;
		}

		internal ComputedInfo()
		{
			ComputedOperator = ComputedOperatorType.unknown;
			Prefix = string.Empty;
			Suffix = string.Empty;
			ConcatenationString = string.Empty;
			Parameters = null;
		}

		/// <summary>
		/// Matching ignores case and surrounding spaces; for example, " Concat " gives concat and
		/// "+" gives sum. Any other text gives unknown, and so does a null input, whose ToLower
		/// throws into the catch.
		/// </summary>
		internal static ComputedOperatorType ConvertOperatorType(string type)
		{
			ComputedOperatorType operatorConverted;

			try
			{
				switch (type.ToLower().Trim())
				{
					case "concat":
						operatorConverted = ComputedOperatorType.concat;
						break;

					case "+":
						operatorConverted = ComputedOperatorType.sum;
						break;

					case "-":
						operatorConverted = ComputedOperatorType.diff;
						break;

					default:
						operatorConverted = ComputedOperatorType.unknown;
						break;
				}
			}
			catch (Exception)
			{
				operatorConverted = ComputedOperatorType.unknown;
			}


			return operatorConverted;
		}
	}

	#endregion ComputedInfo
}
