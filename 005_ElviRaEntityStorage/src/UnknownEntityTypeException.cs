/*
 * Entity exception for an unknown entity type; the message appends the given value, as in "Unknown
 * entity type Foo".
 */
using System;

namespace ElviRa.EntityStorage 
{
	public class UnknownEntityTypeException : EntityException
	{
		public UnknownEntityTypeException() : this(string.Empty, null) {}
		
		public UnknownEntityTypeException(String actualValue) : this(actualValue, null) {}
		
		public UnknownEntityTypeException(String actualValue, Exception innerException) : base("Unknown entity type " + actualValue, innerException) {}
	}
}
