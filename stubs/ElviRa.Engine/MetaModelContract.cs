// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the
// contract of its asset metamodel, as far as ElviRa's own files call it.
using System.Collections;
using System.Collections.Generic;

namespace ElviRa
{
    public interface INameResolver
    {
        /// <summary>
        /// Gives the asset type, attribute definition or operation a name or token stands for.
        /// </summary>
        object ResolveName(string name);
    }

    public interface IMetaModel : INameResolver
    {
        IAssetType GetAssetType(string token);
        IAttributeDefinition GetAttributeDefinition(string token);
        IOperation GetOperation(string token);
        Meta.ISelectStatement GetSelectStatement(IAssetType assettype, bool considerDeleted, object momentslice, Oid instigator, bool considerActivityStream);
        NamedBitCollection AllPrivileges { get; }
        NamedBitCollection AllRights { get; }
    }

    public interface IAssetType : INameResolver
    {
        string Token { get; }
        IAssetType Root { get; }
        IEnumerable<IAssetType> ConcreteAssetTypes { get; }
        IAttributeDefinition IDAttribute { get; }
        IAttributeDefinition DefaultOrderByAttribute { get; }

        /// <summary>
        /// What names an asset of the type: its Name, or else its ID.
        /// </summary>
        IAttributeDefinition DefaultDisplayByAttribute { get; }

        /// <summary>
        /// The right a member needs to see assets of the type.
        /// </summary>
        NamedBit ViewRights { get; }
        IAttributeDefinition GetAttributeDefinition(string name);
        bool TryGetAttributeDefinition(string name, out IAttributeDefinition definition);
        IEnumerable<IAttributeDefinition> GetAllAttributeDefinitions();
        IEnumerable<IAttributeDefinition> GetBasicAttributeDefinitions();
        bool TryGetOperation(string name, out IOperation operation);

        /// <summary>
        /// The relation of this type that points at assets of the context type.
        /// </summary>
        IAttributeDefinition PrimaryRelation(IAssetType contextType);

        bool Is(IAssetType other);

        /// <summary>
        /// For a type reached by name: false unless it is an asset type this type is or derives from.
        /// </summary>
        bool Is(object other);
    }

    public interface IAttributeDefinition
    {
        string Name { get; }
        string Token { get; }
        AttributeType AttributeType { get; }
        IAssetType AssetType { get; }
        IAssetType RelatedAssetType { get; }
        bool IsMultivalue { get; }
        bool IsReadOnly { get; }
        bool IsCustom { get; }
        bool IsSearchable { get; }
        IAttributeDefinition Base { get; }
        IAttributeDefinition ReciprocalRelation { get; }
        IAttributeDefinition DisplayByAttribute { get; }

        /// <summary>
        /// Converts a value, such as text from a token, to the attribute's own type.
        /// </summary>
        object Coerce(object value);
    }

    public interface IOperation
    {
        string Token { get; }
        IAttributeDefinition ValidatorAttribute { get; }
        void Execute(Oid oid, IServices services, IDictionary args, string comment);
    }

    public enum AttributeType
    {
        Boolean,
        Relation,
        State,
        Text,
        LongText,
        Numeric,
        Date,
        Rank,
        Blob,
        LongInt,
        Opaque,
        LocalizerTag,
        AssetType
    }

    public enum OpType
    {
        Equal,
        NotEqual,
        Greater,
        GreaterThan,
        GreaterThanOrEqual,
        Less,
        LessThan,
        LessThanOrEqual,
        LIKE,
        Like,
        In,
        Exists,
        Contains
    }

    public enum AssetState : byte
    {
        Future = 0,
        Active = 64,
        Closed = 128,
        Dead = 200,
        Deprecated = 208,
        Deleted = 255
    }
}
