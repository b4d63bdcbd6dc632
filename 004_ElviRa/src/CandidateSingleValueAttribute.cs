/*
 * A single-value attribute that coerces each assigned value to its definition's type before
 * storing it as the new value. SetValue also applies a licensing rule to one particular Scope
 * value, while ForceValue stores the coerced value without that check.
 */
using ElviRa.Core.Contract;
using ElviRa.Licensing;
using ElviRa.Licensing.Managers;

namespace ElviRa
{
    internal class CandidateSingleValueAttribute : SingleValueAttribute
    {
        internal CandidateSingleValueAttribute(IAttributeDefinition def, Asset asset)
            : base(def, asset)
        { }

        internal override void SetValue(object value)
        {
            // Coercion comes first, so the test sees the Oid form. If the attribute is Scope, the
            // named license is not held, and the value is the Oid with token Scope:0, the value is
            // cleared to Oid.Null; any other value is stored as given.
            value = Definition.Coerce(value);
            //If I have a custom "All Projects Scopes" node then it'll have Scope:0
            if (Definition.Name == "Scope" && !LicensingSettings.IsLicensed(new LicenseQuery(LicenseDimension.Named, "AllProjectsNavigatorNode")) &&
                value is Oid && ((Oid)value).Token == "Scope:0")
            {
                value = Oid.Null;
            }

            _newvalue = value;
        }

        internal override void ForceValue(object value)
        {
            value = Definition.Coerce(value);
            _newvalue = value;
        }

        public override Attribute Clone(Asset newAsset)
        {
            return new CandidateSingleValueAttribute(this, newAsset);
        }

        protected CandidateSingleValueAttribute(SingleValueAttribute other, Asset newAsset)
            : base(other, newAsset)
        { }
    }
}
