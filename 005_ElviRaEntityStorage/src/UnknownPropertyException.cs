/*
 * Entity exception for a missing property; the message quotes the given name, as in "Property
 * 'Age' not found".
 */
using System;

namespace ElviRa.EntityStorage 
{
	public class UnknownPropertyException : EntityException
	{
		public UnknownPropertyException() : this(string.Empty, null) {}

		public UnknownPropertyException(String propertyName) : this(propertyName, null) {}
		
		public UnknownPropertyException(String propertyName, Exception innerException) : base("Property '" + propertyName + "' not found", innerException) {}
	}
}
