using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Attribute that identifies a particular interface as being an entity interface
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface)]
    public class EntityAttribute : Attribute
    { 
    }
}
