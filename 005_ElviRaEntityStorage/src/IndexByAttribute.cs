using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Attribute that identifies an entity property as being indexable and able to retrieve
    /// each entity based on a given property of those entities
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class IndexByAttribute : Attribute
    {
        /// <summary>
        /// The property of each entity in the list to use as a key
        /// </summary>
        public readonly string PropertyName;

        /// <summary>
        /// IndexByAttribute constructor
        /// </summary>
        /// <param name="propertyName">The property of each entity in the list to use as a key</param>
        public IndexByAttribute(string propertyName)
        {
            // Nothing is checked here; the name is only read later, through IndexKeyPropertyName.
            PropertyName = propertyName;
        }
    }
}
