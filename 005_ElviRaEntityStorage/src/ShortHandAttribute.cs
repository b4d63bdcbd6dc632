using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Attribute that identifies particular properties on an interface as being
    /// 'shorthand' attributes for fetching data for particular entity.  This happens
    /// in backpointers, where the backpointer reference is looking into a collection
    /// and the desired reference to the original entity is identified by a shorthand
    /// attribute.
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface)]
    public class ShortHandAttribute : Attribute
    {
        /// <summary>
        /// List of the properties to use as short hand
        /// </summary>
        public readonly string[] Properties;

        /// <summary>
        /// ShortHandAttribute constructor
        /// </summary>
        /// <param name="properties">List of the properties to use as short hand</param>
        public ShortHandAttribute( params string[] properties )
        {
            // Positions in this array are the indexes that GetShortHandProperty accepts, starting
            // at 0.
            Properties = properties;
        }
    }
}
