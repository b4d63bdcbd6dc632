using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Relational;

namespace ElviRa.Meta {

	#region Parameterized Attribute Filter Term
	// this is a filter would reference a context object to resolve the final query
	internal class ParamAttributeFilterTerm : AttributeFilterTerm {

		// param objects that need to get resolved before the filter is applied
		private readonly IList Parameters;

		// this is just an internal equivalent of the _value holder that is designed to hold
		// values that may be mixed resolved objects and parameter objects
		private IList Values {
			get { return (IList) _value; }
		}

		// specific constructor for a parameterized operation
		public ParamAttributeFilterTerm(OpType op, bool polarity, AttributeDefinition attribdef, IList values, IList parameters)
			: base(op, polarity, attribdef, values) {
			Parameters = parameters;
		}

		protected ParamAttributeFilterTerm(ParamAttributeFilterTerm original) : base(original) {
			Parameters = original.Parameters;
		}

		public override FilterTerm Clone() {
			return new ParamAttributeFilterTerm(this);
		}

		public override bool UsesAssetIdentity {
			get { return FilterContextResolver.UsesAssetIdentity(Values, Parameters); }
		}

		protected override object GetValue(IDictionary context, Expression assetIdentity) {
			// A lone "$Search" parameter with no literal values bypasses coercion and prefix
			// stripping, so the raw context entry is returned as the filter value.
			if(Values.Count == 0 && Parameters.Count == 1 && "$Search" == (Parameters[0] as string))
				return context["$Search"];

			// do all the fancy resolving of other values and parameter values to final objects
			object value = FilterContextResolver.ResolveValues(Values, Parameters, Definition, context);

			// if we evaluated and got a null then we need to run a count query; substitute in the asset identity sql instead
			if(null == value) value = assetIdentity;
			
			return value;
		}

		public override bool ReversesPolarity(IDictionary context) {
			return FilterContextResolver.ReversesPolarity(Parameters, context);
		}

		/// <summary>
		/// An empty collection means every referenced parameter was missing or null in the context,
		/// so the filter is dropped rather than matching nothing.
		/// </summary>
		protected override bool ShouldApplyFilter(object value) {
			// it's in the param version but not the base - mainly to suppress adding filters based on parameter values that aren't there
			return !((value is ICollection) && 0 == ((ICollection) value).Count);
		}
	}
	#endregion

	#region Filter Context Resolution
	/// <summary>
	/// Utility class to use with context parameterized filter terms for resolving parameterized
	/// values against a context dictionary.
	/// </summary>
	public static class FilterContextResolver {
		public static readonly char ReversePolarityPrefix = '!';

		// attribute types whose values may carry the reverse polarity prefix
		public static readonly AttributeType[] PolarityReversableAttributeTypes =
				new AttributeType[] {AttributeType.Relation, AttributeType.AssetType, AttributeType.State};

		// normally strips out the not prefix ('!') and returns the same value back
		// '!Scope:123' becomes 'Scope:123', but this also handles other cases
		// like '!Scope:Scope with ~ tilde symbol' becomes 'Scope:Scope with ~ tilde symbol'
		private static object StripNotPrefix(object v, IAttributeDefinition definition) {
			// Only relation, asset type and state attributes may carry the prefix; for other types
			// a leading '!' stays part of the value.
			if(PolarityReversableAttributeTypes.Contains(definition.AttributeType)) {
				string stringVal = v as string;
				if(!String.IsNullOrEmpty(stringVal) && stringVal[0] == ReversePolarityPrefix) {
					stringVal = stringVal.Substring(1);
					return stringVal;
				}
			}

			return v;
		}

		// resolve an array of values and parameter keys against a context dictionary
		public static IEnumerable ResolveValues(IList values, IList parameters, IAttributeDefinition definition, IDictionary filterContext) {
			// A parameter list of exactly { "$" } with no literal values means no resolved values
			// at all; null tells the caller to substitute the asset identity expression.
			if(UsesAssetIdentity(values, parameters)) return null;
			
			if(null == filterContext) throw new ArgumentNullException("filterContext");
			
			ArrayList keys = new ArrayList(values.Count + parameters.Count);

			foreach(object value in values)
				keys.Add(value);

			// Literal values are added first and kept as given; only parameter values get the '!'
			// stripped and are coerced by the attribute definition.
			foreach(string paramKey in parameters) {
				object paramVal = filterContext[paramKey];

				// A missing or null parameter contributes nothing, so the result can be an empty
				// list.
				if (null == paramVal) continue;
				
				if (paramVal is ICollection) {
					foreach (object v in ((ICollection) paramVal)) {
						object temp = StripNotPrefix(v, definition);
						keys.Add(definition.Coerce(temp));
					}
				} else {
					object temp = StripNotPrefix(paramVal, definition);
					keys.Add(definition.Coerce(temp));
				}
			}

			return keys;
		}

		// special condition for the asset set is always { '$' } and nothing else
		// indicates that asset identity should be used instead of a resolved value
		public static bool UsesAssetIdentity(IList values, IList parameters) {
			return values.Count == 0 && parameters.Count == 1 && "$" == parameters[0] as string;
		}

		/// <summary>
		/// Only the first parameter decides polarity, and only its first element when the value is
		/// a string array, e.g. { "!Scope:1", "Scope:2" } reverses the whole term.
		/// </summary>
		public static bool ReversesPolarity(IList parameters, IDictionary filterContext) {
			if (parameters.Count > 0) {
				var key = parameters[0] as string;
				if (null != filterContext && filterContext.Contains(key)) {
					object val = filterContext[key];
					string value = string.Empty;
					// Any other value type, or a null first array element, leaves the empty string
					// and so never reverses polarity.
					if (val is string) value = filterContext[key] as string;
					if (val is string[]) {
						string[] temp = filterContext[key] as string[];
						if (temp.Length > 0 && null != temp[0]) value = temp[0];
					}
					return value.Length > 0 && value[0] == ReversePolarityPrefix;
				}
			}
			return false;
		}
	}
	#endregion

	#region And/Or Logic
	internal abstract class FilterTermGroup : FilterTerm, IFilter {

		protected abstract LogicPredicate MyPredicate { get; }
		public abstract IFilter And { get; }
		public abstract IFilter Or { get; }
		protected abstract FilterTermGroup MakeOther { get; }

		public readonly FilterTermCollection Terms = new FilterTermCollection();
		protected FilterTermGroup() { }

		/// <summary>
		/// Terms are cloned one by one so that changing the copy never touches the original's term
		/// list.
		/// </summary>
		protected FilterTermGroup(FilterTermGroup original) {
			foreach(FilterTerm term in original.Terms) {
				FilterTerm clone = term.Clone();
				Terms.Add(clone);
			}
		}

		/// <summary>
		/// Terms that yield no predicate are skipped; a group with no remaining terms returns null
		/// so the caller can leave it out instead of emitting an empty and/or.
		/// </summary>
		public override Predicate BuildPredicate(SelectBuilder builder) {
			LogicPredicate p = MyPredicate;
			foreach(FilterTerm term in Terms) {
				Predicate b = term.BuildPredicate(builder);
				if(null != b)
					p.Terms.Add(b);
			}

			return 0 == p.Terms.Count ? null : p;
		}

		public override bool UsesAssetIdentity {
			get { return Terms.Any(term => term.UsesAssetIdentity); }
		}

		public override bool ReversesPolarity(IDictionary context) {
			return Terms.Any(term => term.ReversesPolarity(context));
		}

		public void Attribute(OpType op, bool polarity, IAttributeDefinition attribdef, object value) {
			Terms.Add(new AttributeFilterTerm(op, polarity, (AttributeDefinition) attribdef, value));
		}

		/// <summary>
		/// The parameterized term is used only when at least one parameter name is given; otherwise
		/// the values are used as plain literals.
		/// </summary>
		public void Attribute(OpType op, bool polarity, IAttributeDefinition attribdef, IList values, IList parameters) {
			Terms.Add((parameters != null && parameters.Count > 0)
					? (AttributeFilterTerm) new ParamAttributeFilterTerm(op, polarity, (AttributeDefinition) attribdef, values, parameters)
					: new AttributeFilterTerm(op, polarity, (AttributeDefinition) attribdef, values));
		}

		/// <summary>
		/// Each access appends a new opposite-kind group to this group's terms and returns it, so
		/// switching between and/or nests one level deeper every time.
		/// </summary>
		protected FilterTermGroup OtherGroup {
			get {
				FilterTermGroup inverse = MakeOther;
				Terms.Add(inverse);
				return inverse;
			}
		}

		public override Predicate BuildPredicate(
				SelectStatement select,
				FromClauseWrapper relatedtable,
				IDictionary map,
				AliasGenerator generate,
				Expression instigator,
				Expression momentslice,
				Expression assetIdentity) {
			LogicPredicate p = MyPredicate;
			foreach(FilterTerm term in Terms) {
				Predicate b = term.BuildPredicate(select, relatedtable, map, generate, instigator, momentslice, assetIdentity);
				if(null != b)
					p.Terms.Add(b);
			}

			return 0 == p.Terms.Count ? null : p;
		}
	}

	internal class AndFilterTermGroup : FilterTermGroup {

		public AndFilterTermGroup() { }
		protected AndFilterTermGroup(AndFilterTermGroup original) : base(original) { }

		public override FilterTerm Clone() {
			return new AndFilterTermGroup(this);
		}

		protected override LogicPredicate MyPredicate {
			get { return ElviRa.Relational.Predicate.And(); }
		}

		public override IFilter And {
			get { return this; }
		}

		public override IFilter Or {
			get { return OtherGroup; }
		}

		protected override FilterTermGroup MakeOther {
			get { return new OrFilterTermGroup(); }
		}
	}

	internal class OrFilterTermGroup : FilterTermGroup {

		public OrFilterTermGroup() { }
		protected OrFilterTermGroup(OrFilterTermGroup original) : base(original) { }

		public override FilterTerm Clone() {
			return new OrFilterTermGroup(this);
		}

		protected override LogicPredicate MyPredicate {
			get { return ElviRa.Relational.Predicate.Or(); }
		}

		public override IFilter Or {
			get { return this; }
		}

		public override IFilter And {
			get { return OtherGroup; }
		}

		protected override FilterTermGroup MakeOther {
			get { return new AndFilterTermGroup(); }
		}
	}

	/// <summary>
	/// The root group writes straight into the statement's where clause, so its terms are added to
	/// the existing clause instead of a new and-predicate.
	/// </summary>
	internal class WhereFilterTermGroup : AndFilterTermGroup {
		public readonly SelectStatement SelectStatement;

		/// <summary>
		/// Cloning would share the same select statement and its where clause, so it is refused.
		/// </summary>
		public override FilterTerm Clone() {
			throw new NotSupportedException();
		}

		public WhereFilterTermGroup(SelectStatement select) {
			SelectStatement = select;
		}

		protected override LogicPredicate MyPredicate {
			get { return SelectStatement.WhereClause; }
		}
	}

	#endregion

	#region Lineage
	/// <summary>
	/// Data class holding the hierarchy and lineage specific column and table names
	/// used when building queries.
	/// </summary>
	internal class LineageHandler {
		private string _assetIdCol;
		private string _assetParentKeyCol;
		private string _lineageTable;
		private string _ancestorCol;
		private string _descendantCol;
		private string _distanceCol;

		public LineageHandler(string assetIdCol, string assetParentKeyCol, string lineageTable) {
			_assetIdCol = assetIdCol;
			_assetParentKeyCol = assetParentKeyCol;
			_lineageTable = lineageTable;
			// These lineage column names are fixed; only the asset id column, parent key column
			// and table name vary per handler.
			_ancestorCol = "AncestorID";
			_descendantCol = "DescendantID";
			_distanceCol = "Distance";
		}

		public string IDColumn {
			get { return _assetIdCol; }
		}

		public string KeyColumn {
			get { return _assetParentKeyCol; }
		}

		public string Table {
			get { return _lineageTable; }
		}

		public string AncestorColumn {
			get { return _ancestorCol; }
		}

		public string DescendantColumn {
			get { return _descendantCol; }
		}

		public string DistanceColumn {
			get { return _distanceCol; }
		}

	}

	#endregion

}
