/*
 * Where extra information sits: Attribute (implicitly 0) or SubNode (1).
 */
using System;

namespace CalraVia.SVM.Utility
{
    enum AdditionalInfoType
    {
        Attribute,
        SubNode
    }
}
