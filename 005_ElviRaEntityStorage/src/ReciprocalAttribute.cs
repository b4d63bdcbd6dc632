using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Attribute that identifies a property on an entity to see whether
    /// a reciprocal property should sync with it.
    /// <para></para>
    /// ie, object.Tasks[n].Parent == object
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class ReciprocalAttribute : Attribute
    {
        /// <summary>
        /// Name of the property that is the 'reciprocal' to the property
        /// </summary>
        public readonly string PropertyName;

        /// <summary>
        /// ReciprocalAttribute constructor
        /// </summary>
        /// <param name="propertyName">Name of the property that is the 'reciprocal' to the property</param>
        public ReciprocalAttribute(string propertyName)
        {
            // Nothing is checked here; the name is only read later, through
            // ReciprocalPropertyName.
            PropertyName = propertyName;
        }
    }
}
