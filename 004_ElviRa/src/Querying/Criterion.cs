namespace ElviRa.Querying {
    /// <summary>
    /// One condition of a QueryRunner query, written into the query's filter.
    /// </summary>
    public interface Criterion {
        void Apply(IQuery2 query);
    }

    /// <summary>
    /// Matches assets whose attribute holds the value, or one of the values when given a list.
    /// </summary>
    public class IncludeCriterion : Criterion {
        private readonly IAttributeDefinition _definition;
        private readonly object _value;

        public IncludeCriterion(IAttributeDefinition definition, object value) {
            _definition = definition;
            _value = value;
        }

        public void Apply(IQuery2 query) {
            query.Filter.Include(_definition, _value);
        }
    }

    /// <summary>
    /// Matches assets whose attribute holds none of the values.
    /// </summary>
    public class ExcludeCriterion : Criterion {
        private readonly IAttributeDefinition _definition;
        private readonly object _value;

        public ExcludeCriterion(IAttributeDefinition definition, object value) {
            _definition = definition;
            _value = value;
        }

        public void Apply(IQuery2 query) {
            query.Filter.Exclude(_definition, _value);
        }
    }

    /// <summary>
    /// Written as not-greater, the form the filter token uses for "&lt;=".
    /// </summary>
    public class LessThanOrEqualTo : Criterion {
        private readonly IAttributeDefinition _definition;
        private readonly object _value;

        public LessThanOrEqualTo(IAttributeDefinition definition, object value) {
            _definition = definition;
            _value = value;
        }

        public void Apply(IQuery2 query) {
            query.Filter2.AddOperatorTerm(OpType.Greater, false, _definition, _value);
        }
    }

    /// <summary>
    /// Written as not-less, the form the filter token uses for "&gt;=".
    /// </summary>
    public class GreaterThanOrEqualTo : Criterion {
        private readonly IAttributeDefinition _definition;
        private readonly object _value;

        public GreaterThanOrEqualTo(IAttributeDefinition definition, object value) {
            _definition = definition;
            _value = value;
        }

        public void Apply(IQuery2 query) {
            query.Filter2.AddOperatorTerm(OpType.Less, false, _definition, _value);
        }
    }
}
