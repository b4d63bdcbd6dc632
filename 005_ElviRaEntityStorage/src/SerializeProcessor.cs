using System;
using System.Collections;
using System.Reflection;
using ElviRa.EntityStorage.Conversion;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Entity processor for serialization an entity space
    /// </summary>
    public class SerializeProcessor : BaseProcessor, IEntitySerializer
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="typeMap">Entity-type to entity mapping of entities in the EntitySpace</param>
        /// <param name="typeConverter">Converter to use.  Converter should be invertable with
        /// respect to string &lt;=&gt; object conversions</param>
        public SerializeProcessor(IImplementationMap typeMap, ITypeConverter typeConverter)
            : base(typeMap, typeConverter)
        {
        }

        /// <summary>
        /// Called to store the published feed of an entity space onto the
        /// provided EntityWriter.
        /// </summary>
        /// <param name="entitySpace">EntitySpace whose contents will be serialized</param>
        /// <param name="entityWriter">EntityWriter into which the contents will be serialized</param>
        public void Serialize(IEntitySpace entitySpace, IEntityWriter entityWriter)
        {
            try
            {
                // Revision is compared before and after each entity, so a change made while
                // writing, including one made by the writer itself, aborts the output.
                int revision = entitySpace.Revision;
                foreach (IEntity entity in entitySpace.Entities)
                {
                    if (entitySpace.Revision != revision)
                        throw new SerializationFailureException(string.Format("Entity Space revision has changed.  Was {0}, is {1}", revision, entitySpace.Revision));

                    Serialize(entity, entityWriter);

                    if (entitySpace.Revision != revision)
                        throw new SerializationFailureException(string.Format("Entity Space revision has changed.  Was {0}, is {1}", revision, entitySpace.Revision));
                }                
            }
            catch (InvalidOperationException ex)
            {
                // A store change during enumeration makes the dictionary enumerator throw; that is
                // reported as a serialization failure as well.
                throw new SerializationFailureException(ex);
            }
        }

        /// <summary>
        /// Serialize a particular entity onto the EntityWriter
        /// </summary>
        /// <param name="entity">Entity to serialize</param>
        /// <param name="entityWriter">EntityWriter into which to serialize the contents</param>
        public virtual void Serialize(IEntity entity, IEntityWriter entityWriter)
        {
            entityWriter.StartEntity(entity.Type, entity.ID);
            // Every public property is visited, so read-only properties are skipped only by the
            // CanRead and CanWrite checks below.
            foreach (PropertyInfo property in entity.GetType().GetProperties())
                Serialize(property, entity, entityWriter);
            entityWriter.EndEntity();
        }

        private void Serialize(PropertyInfo property, IEntity entity, IEntityWriter serializer)
        {
            if (!property.CanRead) 
                return;

            Type propertyType = property.PropertyType;
            object value = property.GetValue(entity, null);

            if (IsVectorType(propertyType))
            {
                // Empty collections are left out entirely, so on reading back they keep whatever
                // initial contents the entity's constructor gives them.
                if (((Vector) value).Count > 0)
                {
                    Type listContentsType = VectorPropertyType(propertyType);

                    serializer.StartList(property.Name);
                    IEnumerable list = (IEnumerable) value;
                    if (IsEntityType(listContentsType))
                        foreach (IEntity vectorEntity in list)
                            serializer.WriteReference(vectorEntity.ID);
                    else
                        foreach (object vectorEntity in list)
                            serializer.WriteValue(CoerceToString(vectorEntity));
                    serializer.EndList();
                }
            }
            else if (IsIndexType(propertyType))
            {
                if (((Index) value).Count > 0)
                {
                    serializer.StartList(property.Name);
                    foreach (IEntity vectorEntity in (IEnumerable) value)
                        serializer.WriteReference(vectorEntity.ID);
                    serializer.EndList();
                }
            }
            else if (IsEntityType(propertyType))
            {
                IEntity propertyValue = (IEntity) value;
                // A null reference is omitted, so no property element is written for it.
                if (propertyValue != null)
                    serializer.WritePropertyReference(property.Name, propertyValue.ID);
            }
            else if (property.CanWrite && value != null)
            {
                serializer.WriteProperty(property.Name, CoerceToString(value));
            }
        }
    }
}
