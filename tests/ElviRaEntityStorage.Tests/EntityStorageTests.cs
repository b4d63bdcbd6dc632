/*
 * Exercises the entity-storage library with its own type-definition entities as the model. An
 * ImplementationMap resolves interface names to classes, an EntitySpace holds entities by id, the
 * parse processors turn ESON text into linked entities, SerializeProcessor writes them back, and
 * TypeConverter converts each scalar value. Builders read a type model from meta XML, from ESON or
 * from reflected interfaces. ImplementationGenerator then feeds a builder into writers that emit
 * ESON, interfaces, meta XML or C# source. Many tests compare the sorted property ids of two
 * builders as a round-trip check.
 */
using System;
using System.CodeDom.Compiler;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using ElviRa.EntityStorage;
using ElviRa.EntityStorage.Conversion;
using ElviRa.EntityStorage.Converters;
using ElviRa.EntityStorage.Eson;
using ElviRa.EntityStorage.Generator;
using ElviRa.EntityStorage.Generator.Entities;
using ElviRa.EntityStorage.Impl;
using Microsoft.CSharp;
using Xunit;

// The library's own type model (TypeDef, PropDef, ...) is the entity model under test: its
// hand-written implementation, and the one the library's generator writes for it.
public class EntityStorageTests
{
    /// <summary>
    /// Map and Conv are both built from the library assembly itself, so the entity interfaces
    /// resolved here are the library's own TypeDef, PropDef and related types.
    /// </summary>
    static readonly Assembly Lib = typeof(TypeDef).Assembly;
    static readonly ImplementationMap Map = new ImplementationMap(Lib);
    static readonly TypeConverter Conv = new TypeConverter(Lib);

    /// <summary>
    /// One TypeDef t named Task with a single SimplePropDef n titled Title; the block and line
    /// comments in it must be skipped by the parser.
    /// </summary>
    const string Model = "t = TypeDef { Name: Task /* type */ Properties: [ n = SimplePropDef { Name: Title ValueType: System.String } ] } // end";

    /// <summary>
    /// Meta XML with a Task type and a Note type. Task carries simple, multivalue and two relation
    /// properties (one to itself, one to Note) plus a short-hand list. Task's fullname M.Task is
    /// the id the builder gives it.
    /// </summary>
    const string MetaXml = "<meta><type name='Task' fullname='M.Task'><simple name='Title' fulltype='System.String'/>"
        + "<multivalue name='Tags' fulltype='System.String'/><relation name='Parent'><typeref typeref='Task' fulltyperef='M.Task'/></relation>"
        + "<relation name='Note'><typeref typeref='Note' fulltyperef='Note'/></relation>"
        + "<short><short value='Title'/></short></type><type name='Note' fullname='Note'><simple name='Text' fulltype='System.String'/></type></meta>";

    /// <summary>
    /// Lazy, so the read-generate-compile sequence runs once and only when a test asks for it.
    /// Interfaces in the Entities namespace are read by reflection, the generator writes C#
    /// implementations into a string, and CSharpCodeProvider compiles them in memory against
    /// ReferenceManager.References. Any compiler error fails the test, with all errors joined by
    /// newlines.
    /// </summary>
    static readonly Lazy<ImplementationMap> GeneratedMap = new Lazy<ImplementationMap>(() =>
    {
        var reader = new CSInterfaceReader();
        reader.AddNamespace(Lib, "ElviRa.EntityStorage.Generator.Entities");
        var code = new StringWriter();
        ImplementationGenerator.Execute(new BuilderFromReflection(reader), new WriterToCSImplementation("Generated", code));
        var parms = new CompilerParameters { GenerateInMemory = true };
        parms.ReferencedAssemblies.AddRange(ReferenceManager.References.ToArray());
        var results = new CSharpCodeProvider().CompileAssemblyFromSource(parms, code.ToString());
        Assert.False(results.Errors.HasErrors, string.Join("\n", results.Errors.Cast<CompilerError>()));
        return new ImplementationMap(results.CompiledAssembly);
    });

    /// <summary>
    /// Parses ESON into a new space; lenient picks SafeParseProcessor, which skips what the strict
    /// ParseProcessor rejects, and map defaults to the hand-written Map. Close runs after the whole
    /// text is parsed and before the space is returned.
    /// </summary>
    static IEntitySpace Parse(string eson, bool lenient = false, ImplementationMap map = null)
    {
        map = map ?? Map;
        IEntitySpace space = new EntitySpace(map);
        IParseProcessor processor = lenient ? new SafeParseProcessor(map, space, Conv) : new ParseProcessor(map, space, Conv);
        Parser.Parse(eson, processor);
        processor.Close();
        return space;
    }

    static string Write(IEntitySpace space)
    {
        var text = new StringWriter();
        new SerializeProcessor(Map, Conv).Serialize(space, new Writer(text));
        return text.ToString();
    }

    /// <summary>
    /// Sorted, comma-joined ids of every PropDef a builder produced; comparing two such strings
    /// checks that two model sources yield the same properties, whatever their order.
    /// </summary>
    static string PropertyIds(TypeDefBuilder builder) =>
        string.Join(",", builder.EntitySpace.Get<PropDef>().Select(p => p.ID).OrderBy(id => id));

    [Fact]
    public void MapsInterfaceNamesToImplementations()
    {
        Assert.True(typeof(TypeDef).IsAssignableFrom(Map.GetImplementation("TypeDef")));
        Assert.Throws<UnknownEntityTypeException>(() => Map.GetImplementation("Nope"));
        Assert.Throws<UnknownEntityTypeException>(() => ((IEntitySpace)new EntitySpace(Map)).New("Nope", "x"));
    }

    [Fact]
    public void SpaceStoresQueriesAndTracksChanges()
    {
        IEntitySpace space = new EntitySpace(Map);
        var t = space.New<TypeDef>("t");
        var p = space.New<SimplePropDef>(null);
        // A null id makes the space generate an id of 32 characters.
        Assert.Equal(32, p.ID.Length);
        Assert.Same(t, space.Get<TypeDef>("t"));
        Assert.Same(p, space.Get<PropDef>().Single());
        // Exists is type-aware: p's id exists as a PropDef but not as a TypeDef.
        Assert.True(space.Exists<PropDef>(p.ID) && !space.Exists<TypeDef>(p.ID) && !space.Exists("none"));
        int revision = space.Revision;
        // Setting Name and then Owner files p under t.Properties by its name, and these changes
        // raise the space's Revision.
        p.Name = "A";
        p.Owner = t;
        Assert.Same(p, t.Properties["A"]);
        Assert.True(space.Revision > revision);
        // A duplicate id, an id of the wrong type and an unknown id each throw EntityException.
        Assert.Throws<EntityException>(() => space.New<TypeDef>("t"));
        Assert.Throws<EntityException>(() => space.Get<PropDef>("t"));
        Assert.Throws<EntityException>(() => space.Get<TypeDef>("none"));
        space.Delete("t");
        Assert.False(space.Exists<TypeDef>());
    }

    [Fact]
    public void ParsesEsonIntoLinkedEntities()
    {
        var t = Parse(Model).Get<TypeDef>("t");
        var title = (SimplePropDef)t.Properties["Title"];
        Assert.Equal("Task", t.Name);
        Assert.Same(t, title.Owner);
        Assert.Equal(typeof(string), title.ValueType);
    }

    [Fact]
    public void WritesEntitiesAsEsonThatReadsBack()
    {
        string text = Write(Parse(Model));
        // The writer drops the input's spaces and comments, so the round trip compares the
        // writer's output with its own second pass, which must be identical.
        Assert.StartsWith("t=TypeDef{Name:Task", text);
        Assert.Equal(text, Write(Parse(text)));
    }

    /// <summary>
    /// EnumAlternate gives Large the extra spelling L, which matches case-insensitively below;
    /// Medium is no member and fails to convert later.
    /// </summary>
    enum Size { Small, [EnumAlternate("L")] Large }

    [Fact]
    public void ConvertsValuesBothWays()
    {
        Assert.Equal(42, Conv.FromString("42", typeof(int)));
        // An empty string converts to null for a nullable type.
        Assert.Null(Conv.FromString("", typeof(int?)));
        Assert.Equal(true, Conv.FromString("True", typeof(bool)));
        Assert.Equal(1.5m, Conv.FromString("1.5", typeof(decimal)));
        Assert.Equal(new DateTime(2020, 1, 2), Conv.FromString("2020-01-02", typeof(DateTime)));
        // A three-digit colour expands each digit and gets full alpha; writing uses eight digits
        // with alpha first, so alpha 128 with RGB 255, 136, 0 gives #80FF8800.
        Assert.Equal(Color.FromArgb(255, 255, 136, 0), Conv.FromString("#F80", typeof(Color)));
        Assert.Equal("#80FF8800", Conv.ToString(Color.FromArgb(128, 255, 136, 0)));
        Assert.Equal(Size.Large, Conv.FromString("l", typeof(Size)));
        Assert.Equal(typeof(Uri), Conv.FromString(Conv.ToString(typeof(Uri)), typeof(Type)));
    }

    [Fact]
    public void BuildsTypeModelFromMetaXmlEsonAndInterfaces()
    {
        // Relations resolve to TypeDef entities, so Parent points back at Task itself, and the
        // multivalue Tags becomes a ValueVectorPropDef of string.
        var fromXml = new BuilderFromMetaXml(MetaXml, false);
        var task = fromXml.EntitySpace.Get<TypeDef>("M.Task");
        Assert.Same(task, ((EntityPropDef)task.Properties["Parent"]).RelatedType);
        Assert.Equal(typeof(string), ((ValueVectorPropDef)task.Properties["Tags"]).ContainedType);
        Assert.Equal("Title", task.ShortHand[0].Name);

        var eson = new StringWriter();
        // Writes the XML-built model as ESON, then rebuilds it from that text, and the property
        // ids must survive.
        ImplementationGenerator.Execute(fromXml, new WriterToEson(eson));
        Assert.Equal(PropertyIds(fromXml), PropertyIds(new BuilderFromEson(eson.ToString())));

        var reader = new CSInterfaceReader();
        reader.AddNamespace(Lib, "ElviRa.EntityStorage.Generator.Entities");
        var typeDef = new BuilderFromReflection(reader).EntitySpace.Get<TypeDef>(typeof(TypeDef).FullName);
        // Read by reflection, TypeDef's Properties collection is found to reciprocate with Owner.
        Assert.Equal("Owner", ((ReciprocatingPropDef)typeDef.Properties["Properties"]).Reciprocal.Name);
    }

    [Fact]
    public void GeneratesImplementationInterfacesAndMetaXmlFromAModel()
    {
        // Parsing with the compiled map yields generated classes outside the library's namespace,
        // and these still keep the Owner link.
        var t = Parse(Model, map: GeneratedMap.Value).Get<TypeDef>("t");
        Assert.Same(t, t.Properties["Title"].Owner);
        Assert.DoesNotContain(typeof(TypeDef).Namespace, t.GetType().FullName);

        var fromXml = new BuilderFromMetaXml(MetaXml, false);
        var interfaces = new StringWriter();
        // The output of each writer is read back by the matching builder and must give the same
        // property ids as the source model.
        ImplementationGenerator.Execute(fromXml, new WriterToReflection(interfaces));
        var reader = new CSInterfaceReader();
        reader.AddCode(interfaces.ToString());
        Assert.Equal(PropertyIds(fromXml), PropertyIds(new BuilderFromReflection(reader)));

        var xml = new StringWriter();
        ImplementationGenerator.Execute(fromXml, new WriterToMetaXml(xml));
        Assert.Equal(PropertyIds(fromXml), PropertyIds(new BuilderFromMetaXml(xml.ToString(), false)));
    }

    [Fact]
    public void ViewsAListOfIdsAsEntities()
    {
        // u is parsed ahead of the model, so both t and u exist.
        var space = Parse("u = TypeDef { Name: U } " + Model);
        // ids holds entity ids and view maps them to TypeDefs through the space; adding through
        // view appends u's id to ids. An id that names a non-TypeDef, such as the property n,
        // throws only when it is read through view.
        var ids = new ValueVector<string>((IEntityRepository)space);
        var view = new TransformVector<string, TypeDef>(ids, new EntityIDTypeTransformer<TypeDef>(space));
        ids.Add("t");
        view.Add(space.Get<TypeDef>("u"));
        Assert.Equal("Task", view[0].Name);
        Assert.Equal(new[] { "t", "u" }, ids);
        ids.Add("n");
        Assert.Throws<EntityException>(() => view[2]);
    }

    [Fact]
    public void StrictParseRejectsWhatLenientParseSkips()
    {
        // Each string has exactly one fault: strict parsing throws a specific exception, while
        // lenient parsing skips the bad part and still builds t with Name T.
        const string unknownType = "x = Nope { Name: a } t = TypeDef { Name: T }";
        const string unknownProperty = "t = TypeDef { Colour: red Name: T }";
        const string missingReference = "t = TypeDef { Name: T Bases: [ missing ] }";
        Assert.Throws<UnknownEntityTypeException>(() => Parse(unknownType));
        Assert.Throws<UnknownPropertyException>(() => Parse(unknownProperty));
        Assert.Throws<EntityException>(() => Parse(missingReference));
        foreach (var eson in new[] { unknownType, unknownProperty, missingReference })
            Assert.Equal("T", Parse(eson, true).Get<TypeDef>("t").Name);
    }

    [Fact]
    public void LenientParseSkipsUnknownTypeInsideAListOrValue()
    {
        // An unknown-type entity nested in a list is dropped, leaving b; one given as a property
        // value leaves Owner null.
        var space = Parse("t = TypeDef { Bases: [ z = Nope {} b ] } b = TypeDef {} p = PropDef { Name: P Owner: y = Nope {} }", true);
        Assert.Same(space.Get<TypeDef>("b"), space.Get<TypeDef>("t").Bases.Single());
        Assert.Null(space.Get<PropDef>("p").Owner);
    }

    /// <summary>
    /// Malformed cases: an unclosed string, a raw newline inside a string, a backslash before a
    /// space, an unclosed comment, a lone slash and a trailing backslash.
    /// </summary>
    [Theory]
    [InlineData("t = TypeDef { Name: \"open }")]
    [InlineData("t = TypeDef { Name: \"line\nbreak\" }")]
    [InlineData("t = TypeDef { Name: a\\ b }")]
    [InlineData("/* open")]
    [InlineData("/x")]
    [InlineData("t = TypeDef { Name: a\\")]
    public void TokenizerRejectsMalformedInput(string eson)
    {
        Assert.Throws<TokenizerException>(() => Parse(eson));
    }

    [Fact]
    public void UnexpectedTokensAreReportedWithTheirPropertyPath()
    {
        Assert.Throws<UnexpectedTokenException>(() => Parse("t = TypeDef { Name T }"));
        // An error inside a nested entity is wrapped with the entity id and property name, so the
        // message carries the path.
        var e = Assert.Throws<PropertyParseException>(() => Parse("t = TypeDef { Properties: [ n = SimplePropDef { Name = x } ] }"));
        Assert.Contains("entity t; property Properties: Unexpected Token: =; Expected: Colon", e.Message);
    }

    [Fact]
    public void ConversionFailuresRaiseConversionException()
    {
        Assert.Throws<ConversionException>(() => Conv.FromString("x", typeof(int)));
        Assert.Throws<ConversionException>(() => Conv.FromString("1", typeof(long)));
        Assert.Throws<ConversionException>(() => Conv.FromString("#12", typeof(Color)));
        Assert.Throws<ConversionException>(() => Conv.FromString("Medium", typeof(Size)));
        Assert.Throws<ConversionException>(() => Conv.FromString("No.Such", typeof(Type)));
        Assert.Throws<ConversionException>(() => Conv.ToString(new object()));
        // A bad type name inside ESON surfaces as ConversionException itself, since Assert.Throws
        // needs the exact type.
        Assert.Throws<ConversionException>(() => Parse("n = SimplePropDef { ValueType: No.Such }"));
    }

    /// <summary>
    /// Writer that runs Change at each StartEntity, so a test can modify the space while
    /// serialization is under way.
    /// </summary>
    class ChangingWriter : IEntityWriter
    {
        public Action Change;
        public void StartEntity(string entityType, string entityId) => Change();
        public void WriteProperty(string propertyName, string propertyValue) { }
        public void WritePropertyReference(string propertyName, string entityId) { }
        public void StartList(string propertyName) { }
        public void WriteReference(string entityId) { }
        public void WriteValue(string value) { }
        public void EndList() { }
        public void EndEntity() { }
    }

    [Fact]
    public void SerializationFailsWhenTheSpaceChangesMeanwhile()
    {
        var space = Parse(Model);
        var writer = new ChangingWriter { Change = () => space.Get<TypeDef>("t").Description += "x" };
        // Serialize notices that t was changed during writing and throws
        // SerializationFailureException.
        Assert.Throws<SerializationFailureException>(() => new SerializeProcessor(Map, Conv).Serialize(space, writer));
    }

    [Fact]
    public void SpecialCharactersSurviveWriteAndRead()
    {
        var space = Parse(Model);
        var t = space.Get<TypeDef>("t");
        // Vertical tab, backslash, tab, quotes, CR LF, form feed, equals and braces must all be
        // escaped by Write and restored by Parse.
        t.Name = "a\vb\\c\td";
        t.Description = "say \"hi\"\r\n\f= {x} \v";
        var back = Parse(Write(space)).Get<TypeDef>("t");
        Assert.Equal(t.Name, back.Name);
        Assert.Equal(t.Description, back.Description);
    }

    [Fact]
    public void RemovingFromAVectorClearsTheOtherSide()
    {
        IEntitySpace space = new EntitySpace(Map);
        var key = space.New<SimplePropDef>("k");
        var index = space.New<EntityIndexPropDef>("i");
        // Adding to key.Indexes sets index.Key on the other side, and Remove clears it again.
        key.Indexes.Add(index);
        Assert.Same(key, index.Key);
        Assert.True(key.Indexes.Remove(index));
        Assert.Empty(key.Indexes);
        Assert.Null(index.Key);
    }

    [Fact]
    public void InsertingAnItemBeforeItsLeftNeighbourMovesIt()
    {
        IEntitySpace space = new EntitySpace(Map);
        var key = space.New<SimplePropDef>("k");
        var indexes = new[] { "a", "b", "c" }.Select(id => space.New<EntityIndexPropDef>(id)).ToArray();
        foreach (var index in indexes)
            key.Indexes.Add(index);
        // Inserting c, now at index 2, at position 1 moves it rather than duplicating it, giving
        // a, c, b.
        key.Indexes.Insert(1, indexes[2]);
        Assert.Equal(new[] { "a", "c", "b" }, key.Indexes.Select(index => index.ID));
    }

    [Theory, InlineData(false), InlineData(true)]
    public void RenamedPropertyIsRekeyedInItsOwnersIndex(bool generated)
    {
        // Runs against both the hand-written and the generated implementations, which must re-key
        // alike.
        IEntitySpace space = new EntitySpace(generated ? GeneratedMap.Value : Map);
        var t = space.New<TypeDef>("t");
        var u = space.New<TypeDef>("u");
        var p = space.New<PropDef>("p");
        p.Name = "A";
        p.Owner = t;
        // Renaming after Owner is set moves p from key A to key B; moving p to u removes it from
        // t, and a later rename touches only u's index.
        p.Name = "B";
        Assert.Same(p, t.Properties["B"]);
        Assert.Null(t.Properties["A"]);
        p.Owner = u;
        p.Name = "C";
        Assert.Equal(0, t.Properties.Count);
        Assert.Same(p, u.Properties["C"]);
    }
}
