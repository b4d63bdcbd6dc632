/*
 * Passes the entity space a TypeDefBuilder has filled to an IImplementationWriter.
 */
namespace ElviRa.EntityStorage.Generator
{
    public sealed class ImplementationGenerator
    {
        public static void Execute(TypeDefBuilder builder, IImplementationWriter writer)
        {
            writer.Write(builder.EntitySpace);
        }
    }
}
