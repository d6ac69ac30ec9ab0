using System;

namespace TelveTor.Global
{
    /// <summary>
    /// The field groups a saved browser configuration uses, combined as flags. Some groups are
    /// known under two names.
    /// </summary>
    [Flags]
    public enum ElementFieldGroups
    {
        ZALTEZAParameter = 1,
        Common = 2,
        Architectural = 4,
        Arhitectural = Architectural,
        Host = 8,
        Datum = Host,
        MEP = 16,
        Mechanical = MEP,
        Costs = 32,
        Assembly = 64
    }
}
