using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Attribute that identifies an entity property as being indexable
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class IndexableAttribute : Attribute
    {
    }
}
