/*
 * Serializes an entity space to ESON text on the given writer. It uses an implementation map built
 * from the assembly holding TypeDef and a type converter built from its own assembly; both are
 * shared across all instances.
 */
using System.IO;
using ElviRa.EntityStorage.Conversion;
using ElviRa.EntityStorage.Generator.Entities;
using ElviRa.EntityStorage.Eson;

namespace ElviRa.EntityStorage.Generator {
	public class WriterToEson : IImplementationWriter {
		private static readonly ImplementationMap _implMap = new ImplementationMap(typeof(TypeDef).Assembly);
		private static readonly ITypeConverter _typeConverter = new TypeConverter(typeof(TypeConverter).Assembly);

		private readonly TextWriter _writer;

		public WriterToEson(TextWriter writer) {
			_writer = writer;
		}

		public void Write(IEntitySpace space) {
			IEntityWriter entityWriter = new Eson.Writer(_writer, true);

			var processor = new SerializeProcessor(_implMap, _typeConverter);
			processor.Serialize(space, entityWriter);
		}
	}
}
