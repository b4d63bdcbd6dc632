// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the asset
// metamodel, read from AssetTypes.xml beside this file, and the in-memory store of the assets its
// services keep.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;

namespace ElviRa.Meta
{
    public class MetaModel : IMetaModel
    {
        private const string DefinitionResource = "ElviRa.Engine.AssetTypes.xml";

        private readonly Dictionary<string, AssetType> _assettypes = new Dictionary<string, AssetType>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Reads the asset-type definition file shipped with the engine.
        /// </summary>
        public MetaModel() : this(typeof(MetaModel).Assembly.GetManifestResourceStream(DefinitionResource))
        {
        }

        public MetaModel(Stream definition)
        {
            var document = new XmlDocument();
            document.Load(definition);
            var elements = document.DocumentElement.SelectNodes("AssetType").Cast<XmlElement>().ToList();
            foreach (var element in elements)
                _assettypes.Add(element.GetAttribute("name"), new AssetType(this, element.GetAttribute("name"), element.GetAttribute("abstract") == "true"));
            foreach (var element in elements)
                _assettypes[element.GetAttribute("name")].Define(element, Find);
            // Inherited members are copied down once every type has its own.
            foreach (var assettype in _assettypes.Values.Where(type => type.Base == null))
                assettype.Complete();
            foreach (var assettype in _assettypes.Values)
                assettype.AddReciprocals();
            Store = new AssetStore(this);
        }

        internal AssetStore Store { get; }

        private AssetType Find(string token)
        {
            return _assettypes.TryGetValue(token, out var assettype) ? assettype : throw new MetaException("Unknown asset type", token);
        }

        public IAssetType GetAssetType(string token) => Find(token);

        /// <summary>
        /// A token is "Type.Name", where Name may be a path through relations such as
        /// "Member.DefaultRole.Name".
        /// </summary>
        public IAttributeDefinition GetAttributeDefinition(string token)
        {
            SplitToken(token, out var type, out var name);
            return Find(type).GetAttributeDefinition(name);
        }

        public IOperation GetOperation(string token)
        {
            SplitToken(token, out var type, out var name);
            return Find(type).TryGetOperation(name, out var operation) ? operation : throw new MetaException("Unknown operation", token);
        }

        public ISelectStatement GetSelectStatement(IAssetType assettype, bool considerDeleted, object momentslice, Oid instigator, bool considerActivityStream)
        {
            return new AssetSelectStatement(this, assettype, considerDeleted, momentslice);
        }

        /// <summary>
        /// One bit for each privilege and each right, in the order Privileges and Rights name them.
        /// </summary>
        public NamedBitCollection AllPrivileges { get; } = Bits(typeof(Privileges));
        public NamedBitCollection AllRights { get; } = Bits(typeof(Rights));

        private static NamedBitCollection Bits(Type names)
        {
            var bits = new NamedBitCollection();
            var mask = 1L;
            foreach (var field in names.GetFields().Where(field => field.IsLiteral))
            {
                bits.Add(new NamedBit((string)field.GetValue(null), mask));
                mask <<= 1;
            }
            return bits;
        }

        /// <summary>
        /// Asset types first, then attribute definitions, then operations.
        /// </summary>
        public object ResolveName(string name)
        {
            if (_assettypes.TryGetValue(name, out var assettype))
                return assettype;
            int dot = name.IndexOf('.');
            if (dot > 0 && _assettypes.TryGetValue(name.Substring(0, dot), out assettype))
            {
                var rest = name.Substring(dot + 1);
                if (assettype.TryGetAttributeDefinition(rest, out var definition))
                    return definition;
                if (assettype.TryGetOperation(rest, out var operation))
                    return operation;
            }
            throw new MetaException("Unknown name", name);
        }

        private static void SplitToken(string token, out string type, out string name)
        {
            int dot = token.IndexOf('.');
            if (dot <= 0)
                throw new MetaException("Not a qualified token", token);
            type = token.Substring(0, dot);
            name = token.Substring(dot + 1);
        }
    }
}
