/*
 * Base for licensed attribute calculations: Initialize records whether the runtime class name, or
 * an overridden Name, is licensed, and GetExpression picks InternalGetExpression or DefaultResult
 * from that.
 */
using ElviRa.Meta;
using ElviRa.Licensing;
using ElviRa.Licensing.Managers;
using ElviRa.Relational;
using DB = ElviRa.Data;

namespace ElviRa.Calculations
{
    public abstract class LicensedCalculation : IAttributeCalculation
    {
        bool _amLicensed;
        public abstract AttributeType ResultType { get; }

        protected abstract Expression DefaultResult{ get; }
        protected virtual string Name { get { return GetType().Name; } }

        /// <summary>
        /// Overrides must call this base, or _amLicensed stays false and GetExpression only returns
        /// DefaultResult.
        /// </summary>
        public virtual void Initialize(IMetaModel meta, IAssetType assetType, string initializer)
        {
            _amLicensed = LicensingSettings.IsLicensed(new LicenseQuery(LicenseDimension.Calculation, Name));
        }

        public Expression GetExpression(ICalculationContext ctx)
        {
            return _amLicensed ? InternalGetExpression(ctx) : DefaultResult;
        }

        protected abstract Expression InternalGetExpression(ICalculationContext ctx);


    }
}
