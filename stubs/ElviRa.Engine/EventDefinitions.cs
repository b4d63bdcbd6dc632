// Stand-in for the core engine that ElviRa plugs into (not part of this product's code): the
// metamodel's event definitions, which name what an event entry reports.
namespace ElviRa
{
    public interface IEventDefinition
    {
        string Name { get; }
        string Token { get; }
        Meta.EventDefinitions.EventDefinitionType Type { get; }
    }
}

namespace ElviRa.Meta.EventDefinitions
{
    public enum EventDefinitionType
    {
        AssetChanged,
        AssetCreated,
        AttributeAdded,
        AttributeChanged
    }

    /// <summary>
    /// An asset of the type changed; the token is "Type.Name".
    /// </summary>
    public class AssetChangedEventDefinition : IEventDefinition
    {
        public AssetChangedEventDefinition(string name, IAssetType assettype)
        {
            Name = name;
            Token = assettype.Token + "." + name;
        }

        public string Name { get; }
        public string Token { get; }
        public EventDefinitionType Type => EventDefinitionType.AssetChanged;
    }

    /// <summary>
    /// A value was added to, or an attribute was changed on, an asset; the token is the
    /// attribute's token and the name.
    /// </summary>
    public class AttributeAddedEventDefinition : IEventDefinition
    {
        public AttributeAddedEventDefinition(string name, IAttributeDefinition relevantAttribute)
        {
            Name = name;
            RelevantAttribute = relevantAttribute;
        }

        public string Name { get; }
        public string Token => RelevantAttribute.Token + "." + Name;
        public IAttributeDefinition RelevantAttribute { get; }
        public virtual EventDefinitionType Type => EventDefinitionType.AttributeAdded;
    }

    public class AttributeChangedEventDefinition : AttributeAddedEventDefinition
    {
        public AttributeChangedEventDefinition(string name, IAttributeDefinition relevantAttribute) : base(name, relevantAttribute)
        {
        }

        public override EventDefinitionType Type => EventDefinitionType.AttributeChanged;
    }
}
