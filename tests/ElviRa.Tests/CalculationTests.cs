/*
 * Checks attribute calculations by turning their expressions into SQL and running them on the
 * PostgreSQL fixture. Each calculation is initialized for the Member type with a comma-separated
 * list of attribute names. The Context stub maps each attribute definition to whatever expression
 * a test chooses, either a column or a constant. Evaluate selects the expression on its own and
 * reads back the single value, so boolean results arrive as 0 or 1. The licensing test installs
 * global settings and clears them in finally, so other tests run unlicensed.
 */
using System.Collections.Generic;
using System.Linq;
using ElviRa;
using ElviRa.Calculations;
using ElviRa.Licensing;
using ElviRa.Licensing.Managers;
using ElviRa.Meta;
using ElviRa.Relational;
using Xunit;

[Collection("PostgreSQL")]
public class CalculationTests
{
    private readonly PostgreSqlSchema _db;
    private readonly IMetaModel _meta = new MetaModel();

    public CalculationTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    private class Context : ICalculationContext
    {
        public readonly Dictionary<IAttributeDefinition, Expression> Values = new Dictionary<IAttributeDefinition, Expression>();

        /// <summary>
        /// The dictionary indexer throws for any attribute the test did not map, so a calculation
        /// that reads an unexpected attribute fails loudly.
        /// </summary>
        public Expression GetExpression(IAttributeDefinition definition) { return Values[definition]; }
    }

    /// <summary>
    /// Gives true once licensed and its false default otherwise, so the two outcomes can be told
    /// apart.
    /// </summary>
    private class Licensed : LicensedCalculation
    {
        public override AttributeType ResultType { get { return AttributeType.Boolean; } }
        protected override Expression DefaultResult { get { return false; } }
        protected override Expression InternalGetExpression(ICalculationContext ctx) { return true; }
    }

    private IAttributeCalculation Calculation(IAttributeCalculation calculation, string initializer)
    {
        calculation.Initialize(_meta, _meta.GetAssetType("Member"), initializer);
        return calculation;
    }

    private IAttributeDefinition Attribute(string name)
    {
        return _meta.GetAssetType("Member").GetAttributeDefinition(name);
    }

    private object Evaluate(IAttributeCalculation calculation, ICalculationContext ctx)
    {
        var select = new SimpleSelectStatement();
        var value = select.Select(calculation.GetExpression(ctx), "Value");
        _db.Store.Execute(new Batch { Statements = { select } });
        // Rows[0] relies on a select with no FROM returning exactly one row; value.Index locates
        // the selected column.
        return select.Result.Rows[0][value.Index];
    }

    [Fact]
    public void AndOverAttributesFiltersTheRowsWhereAllHold()
    {
        var and = Calculation(new And(), "IsLoginDisabled,IsCollaborator");
        var select = new SimpleSelectStatement();
        var login = select.From("Login");
        var username = select.Select(login["Username"]);
        var ctx = new Context();
        ctx.Values[Attribute("IsLoginDisabled")] = login["IsLoginDisabled"];
        // With IsCollaborator fixed at true, the And depends only on the IsLoginDisabled column,
        // which among the fixture's logins must hold only for bob.
        ctx.Values[Attribute("IsCollaborator")] = true;
        select.Where(Predicate.OfExpression(and.GetExpression(ctx)));
        _db.Store.Execute(new Batch { Statements = { select } });

        Assert.Equal(AttributeType.Boolean, and.ResultType);
        Assert.Equal(new[] { "bob" }, select.Result.Rows.Cast<System.Data.DataRow>().Select(r => (string)r[username.Index]));
    }

    [Fact]
    public void NAndAndTheConstantsGiveTheirTruthValues()
    {
        var ctx = new Context();
        ctx.Values[Attribute("IsLoginDisabled")] = true;
        ctx.Values[Attribute("IsCollaborator")] = false;

        // With true and false, And gives 0 and NAnd gives 1; NAnd over the single true attribute
        // gives 0.
        Assert.Equal(0, Evaluate(Calculation(new And(), "IsLoginDisabled,IsCollaborator"), ctx));
        Assert.Equal(1, Evaluate(Calculation(new NAnd(), "IsLoginDisabled,IsCollaborator"), ctx));
        Assert.Equal(0, Evaluate(Calculation(new NAnd(), "IsLoginDisabled"), ctx));
        // The constant calculations take a null initializer.
        Assert.Equal(1, Evaluate(Calculation(new AlwaysTrue(), null), ctx));
        Assert.Equal(0, Evaluate(Calculation(new AlwaysFalse(), null), ctx));
    }

    [Fact]
    public void LicensedCalculationGivesItsDefaultUntilLicensed()
    {
        var ctx = new Context();
        Assert.Equal(0, Evaluate(Calculation(new Licensed(), null), ctx));
        // A license query for the calculation dimension naming Licensed makes a fresh instance
        // give its internal expression instead of the default.
        LicensingSettings.Install(new LicensingSettings("Test", false, 10, new LicenseQuery(LicenseDimension.Calculation, "Licensed")));
        try
        {
            Assert.Equal(1, Evaluate(Calculation(new Licensed(), null), ctx));
        }
        finally
        {
            // Installing null clears the global settings so that later tests see no license.
            LicensingSettings.Install(null);
        }
    }
}
