/*
 * Builds the test list of a Modbus device from its XML description. Each test element becomes a
 * ModbusTest, and each of its parameter elements becomes a TestParameter with its admitted values,
 * all in document order.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace CalraVia.Protocol.ProtocolManager.Model.Tests
{
    /// <summary>
    /// The tests a Modbus device offers, as its device description lists them (deviceDescription/tests/test).
    /// </summary>
    public class Tests : List<Test>
    {
        /// <summary>Reads the tests of the device description file.</summary>
        public static Tests Load(string deviceDescriptionFile)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(deviceDescriptionFile);
            Tests tests = new Tests();
            foreach (XmlElement xnTest in doc.SelectNodes("deviceDescription/tests/test"))
            {
                // The id must parse as an unsigned 16-bit number; a missing or non-numeric id
                // throws and stops the whole load, while a missing name or description becomes an
                // empty string.
                ModbusTest test = new ModbusTest(ushort.Parse(xnTest.GetAttribute("id")), xnTest.GetAttribute("name"), xnTest.GetAttribute("description"));
                foreach (XmlElement xnParameter in xnTest.SelectNodes("parameter"))
                {
                    // The type attribute must match an enum name exactly, NumericRange or
                    // StringCollection; anything else throws.
                    ParameterType type = (ParameterType)Enum.Parse(typeof(ParameterType), xnParameter.GetAttribute("type"));
                    TestParameter parameter = new TestParameter(xnParameter.GetAttribute("id"), xnParameter.GetAttribute("description"), type, xnParameter.GetAttribute("value"));
                    if (type == ParameterType.NumericRange)
                    {
                        // Min and max are read only for NumericRange and must be integers, or the
                        // load throws.
                        parameter.AdmittedVal.Min_Range = int.Parse(xnParameter.GetAttribute("min"));
                        parameter.AdmittedVal.Max_Range = int.Parse(xnParameter.GetAttribute("max"));
                    }
                    // Item children are collected for either type, so a NumericRange parameter
                    // that lists items gets them too.
                    foreach (XmlNode xnItem in xnParameter.SelectNodes("item"))
                    {
                        parameter.AdmittedVal.CollectionValue.Add(xnItem.InnerText);
                    }
                    test.ParameterList.Add(parameter);
                }
                tests.Add(test);
            }
            return tests;
        }
    }
}
