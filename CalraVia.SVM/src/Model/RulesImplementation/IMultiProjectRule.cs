/*
 * Contract for rules that validate several project documents together, keyed by Guid, producing
 * one ProjectValidity.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation
{
    interface IMultiProjectRule
    {
        ProjectValidity Validate(Dictionary<Guid, XmlDocument> documents, Hashtable htLeafDescription);
    }
}
