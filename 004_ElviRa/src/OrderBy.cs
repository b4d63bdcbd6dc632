using System.Collections;

namespace ElviRa
{
    /// <summary>
    /// Sort specification built from ordered terms. Instances are treated as immutable: each
    /// MajorSort call returns a new OrderBy and leaves the receiver unchanged.
    /// </summary>
    public class OrderBy : OrderBase
    {
        #region Static

        /// <summary>
        /// Shared sentinel with no terms. MajorSort detects it by reference, so code should reuse
        /// this instance instead of building other zero-term OrderBy objects.
        /// </summary>
        public static readonly OrderBy Empty = new OrderBy();

        #endregion

        #region Constructors

        private OrderBy()
            : base(0)
        {
        }

        /// <summary>
        /// Constructs a new OrderBy instance from the given <see cref="OrderBase.OrderTerm"/>.
        /// </summary>
        /// <param name="term">The <see cref="OrderBase.OrderTerm"/> to use.</param>
        public OrderBy(OrderBase.OrderTerm term) : base(term)
        {
        }

        /// <summary>
        /// Constructs a new OrderBy instance.
        /// </summary>
        /// <param name="attribdef"> The <see cref="IAttributeDefinition"/> to order on.</param>
        /// <param name="direction"> The direction (ascending/descending) to order.</param>
        public OrderBy(IAttributeDefinition attribdef, Order direction) : base(attribdef, direction)
        {
        }

        /// <summary>
        /// The list is handed to OrderBase as given, so its element rules are the ones OrderBase
        /// enforces.
        /// </summary>
        public OrderBy(IList terms) : base(terms)
        {
        }

        private OrderBy(OrderBase.OrderTerm term, OrderBase.OrderTerm[] terms, int skip, int maxkeep)
            : base(term, terms, skip, maxkeep)
        {
        }

        private OrderBy(string token, INameResolver svc) : base(token, svc)
        {
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// A null or empty token yields the shared Empty instance, not a new object, so reference
        /// checks against Empty still hold after a round trip.
        /// </summary>
        public static OrderBy FromToken(string token, INameResolver svc)
        {
            if (token == null || token.Length == 0)
            {
                return OrderBy.Empty;
            }
            else
            {
                return new OrderBy(token, svc);
            }
        }

        #endregion

        /// <summary>
        /// Adds a sorting term to the sequence of terms used to create the OrderBy instance. 
        /// </summary>
        /// <param name="attribdef">
        /// The <see cref="IAttributeDefinition"/> to order on.
        /// </param>
        /// <param name="direction">
        /// The direction (ascending/descending) to order.
        /// </param>
        /// <returns>
        /// A new OrderBy instance with the same ordering criteria plus the new term.
        /// </returns>
        public OrderBy MajorSort(IAttributeDefinition attribdef, Order direction)
        {
            return MajorSort(attribdef, direction, int.MaxValue);
        }

        /// <summary>
        /// Adds a sorting term to the sequence of terms used to create the OrderBy instance. 
        /// </summary>
        /// <param name="attribdef">
        /// The <see cref="IAttributeDefinition"/> to order on.
        /// </param>
        /// <param name="direction">
        /// The direction (ascending/descending) to order.
        /// </param>
        /// <param name="maxkeep">
        /// The maximum number of terms to keep.
        /// </param>
        /// <returns>
        /// A new OrderBy instance with the same ordering criteria plus the new term.
        /// </returns>
        public OrderBy MajorSort(IAttributeDefinition attribdef, Order direction, int maxkeep)
        {
            return MajorSort(new OrderBase.OrderTerm(attribdef, direction), maxkeep);
        }

        /// <summary>
        /// Adds a sorting term to the sequence of terms used to create the OrderBy instance. 
        /// </summary>
        /// <returns>
        /// A new <see cref="OrderBy"/> instance with the same ordering criteria plus the new term.
        /// </returns>
        public OrderBy MajorSort(OrderBase.OrderTerm term)
        {
            return MajorSort(term, int.MaxValue);
        }

        /// <summary>
        /// Rebuilds the sequence with the new term in front. The position of any existing term on
        /// the same attribute is passed as skip, so OrderBase can drop that term. maxkeep caps how
        /// many terms are kept; the public overloads pass int.MaxValue, which means no cap.
        /// </summary>
        private OrderBy MajorSort(OrderBase.OrderTerm term, int maxkeep)
        {
            // Empty has no terms to merge, so the new term alone forms the result.
            if (ReferenceEquals(this, Empty))
            {
                return new OrderBy(term);
            }

            int skip = this.IndexOf(term.AttributeDefinition);
            return new OrderBy(term, this._terms, skip, maxkeep);
        }
    }
}
