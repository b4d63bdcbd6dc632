/*
 * Builds a lookup from an entity interface's name to the class that implements it, by scanning the
 * types of every module in an assembly once, during construction. A class is registered only if it
 * carries ImplementsEntityAttribute, and an optional namespace string narrows which classes are
 * scanned. After construction the map is read through GetImplementation, which reports a missing
 * name as UnknownEntityTypeException.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Storage of implemenation classes, using the interface as
    /// the key to reference it
    /// </summary>
    public class ImplementationMap : Dictionary<string,Type>, IImplementationMap
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="assembly">Assembly to parse for implementations</param>
        public ImplementationMap(Assembly assembly) : this(assembly, null)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="assembly">Assembly to parse for implementations</param>
        /// <param name="ns">Namespace to filter on</param>
        public ImplementationMap(Assembly assembly, string ns)
        {
            LoadTypeMap(assembly, ns);
        }

        private void LoadTypeMap(Assembly assembly, string ns)
        {
            foreach (Module mod in assembly.GetModules())
            {
                foreach (Type type in mod.GetTypes())
                {
                    // A null ns means no filtering; otherwise Namespace must match exactly, so
                    // classes in nested namespaces are skipped too.
                    if (ns != null && type.Namespace != ns)
                        continue;

                    object[] attrs = null;
                    try
                    {
                        // Passing false means the attribute must be declared on the class itself;
                        // a subclass of a marked class is not registered on its own.
                        attrs = type.GetCustomAttributes(typeof(ImplementsEntityAttribute), false);
                    }
                    catch (ArgumentNullException e)
                    {
                        throw new InvalidOperationException(type.FullName + " failed to resolve ImplementsEntityAttribute", e);
                    }
                    catch (System.ArgumentException e)
                    {
                        throw new InvalidOperationException(type.FullName + " failed to resolve ImplementsEntityAttribute", e);
                    }

                    if (attrs == null || attrs.Length == 0)
                        continue;

                    // The key is the interface's simple Name, not its full name, so two entity
                    // interfaces with the same name in different namespaces map to one key.
                    string entityType = ((ImplementsEntityAttribute)attrs[0]).ImplementedType.Name;
                    try
                    {
                        Add(entityType, type);
                    }
                    catch (ArgumentException ex)
                    {
                        // A second class for the same interface name makes Dictionary.Add throw,
                        // and construction stops at that point with the name in the message.
                        throw new ArgumentException("entityType '" + entityType + "' already has an implementation", ex);
                    }
                }
            }            
        }

        /// <summary>
        /// Retrieve the implemenation type of a given interface
        /// </summary>
        /// <param name="interfaceName">Marked interface</param>
        /// <returns>Implementation type</returns>
        public Type GetImplementation(string interfaceName)
        {
            try
            {
                return this[interfaceName];
            }
            catch (KeyNotFoundException ex)
            {
                // Rewrapping the missing key as UnknownEntityTypeException lets SafeParseProcessor
                // catch it and skip entities of unknown type.
                throw new UnknownEntityTypeException(interfaceName, ex);
            }
        }
    }
}
