using ElviRa.Meta;
using ElviRa.Relational;

namespace ElviRa.Calculations
{
    /// <summary>
    /// A computed attribute: set up from the names in its initializer, it gives the SQL expression
    /// of its value.
    /// </summary>
    public interface IAttributeCalculation
    {
        void Initialize(IMetaModel meta, IAssetType assetType, string initializer);
        AttributeType ResultType { get; }
        Expression GetExpression(ICalculationContext ctx);
    }

    /// <summary>
    /// The query a calculation is rendered into: gives the expression of another attribute there.
    /// </summary>
    public interface ICalculationContext
    {
        Expression GetExpression(IAttributeDefinition definition);
    }
}
