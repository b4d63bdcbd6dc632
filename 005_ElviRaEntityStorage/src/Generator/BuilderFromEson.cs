/*
 * Builds type definitions by parsing ESON text into the inherited entity space; the processor
 * shares a static type converter and implementation map, each built once from its assembly, and is
 * closed once parsing ends.
 */
using ElviRa.EntityStorage.Conversion;
using ElviRa.EntityStorage.Eson;
using ElviRa.EntityStorage.Generator.Entities;

namespace ElviRa.EntityStorage.Generator
{
	public class BuilderFromEson : TypeDefBuilder
	{
		private static readonly ITypeConverter _typeConverter = new TypeConverter(typeof(TypeConverter).Assembly);
		private static readonly ImplementationMap _implMap = new ImplementationMap(typeof(TypeDef).Assembly);

		public BuilderFromEson(string eson)
		{
			IParseProcessor builder = new ParseProcessor(_implMap, EntitySpace, _typeConverter);
			Parser.Parse(eson, builder);
			builder.Close();
		}
	}
}
