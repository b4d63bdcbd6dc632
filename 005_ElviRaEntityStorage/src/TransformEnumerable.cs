/*
 * Presents a sequence of S as a sequence of D by passing each element through an
 * IVectorTransformer at the moment it is read. Nothing is copied: EntitySpace pairs it with
 * CastTransformer to expose its per-type entity lists as IEnumerable<T>, and each enumeration
 * reads the live list.
 */
using System.Collections;
using System.Collections.Generic;

namespace ElviRa.EntityStorage
{
    internal class TransformEnumerable<S, D> : IEnumerable<D>
    {
        private readonly IEnumerable<S> _wrapped;
        private readonly IVectorTransformer<S, D> _xform;

        protected IEnumerable<S> Wrapped
        {
            get { return _wrapped; }
        }

        protected IVectorTransformer<S, D> XForm
        {
            get { return _xform; }
        }

        public TransformEnumerable(IEnumerable<S> wrapped, IVectorTransformer<S, D> xform)
        {
            _wrapped = wrapped;
            _xform = xform;
        }

        /// <summary>
        /// Enumerates through this, so the array holds transformed elements, evaluated when ToArray
        /// is called.
        /// </summary>
        public D[] ToArray()
        {
            List<D> result = new List<D>();
            foreach (D d in this)
                result.Add( d );
            return result.ToArray();
        }

        public IEnumerator GetEnumerator()
        {
            // The non-generic enumerator routes to the generic one, so both paths yield
            // transformed values.
            return ((IEnumerable<D>) this).GetEnumerator();
        }

        IEnumerator<D> IEnumerable<D>.GetEnumerator()
        {
            return new TransformEnumerator(Wrapped.GetEnumerator(), _xform);
        }

        private class TransformEnumerator : IEnumerator<D>
        {
            private readonly IEnumerator<S> _wrapped;
            private readonly IVectorTransformer<S, D> _xform;

            public TransformEnumerator(IEnumerator<S> wrapped, IVectorTransformer<S, D> xform)
            {
                _wrapped = wrapped;
                _xform = xform;
            }

            public bool MoveNext()
            {
                return _wrapped.MoveNext();
            }

            public void Reset()
            {
                _wrapped.Reset();
            }

            object IEnumerator.Current
            {
                get { return ((IEnumerator<D>) this).Current; }
            }

            D IEnumerator<D>.Current
            {
                // The transform runs on every read of Current, so reading it twice for one element
                // transforms twice.
                get { return _xform.Transform(_wrapped.Current); }
            }

            public void Dispose()
            {
            }
        }
    }

    internal class CastTransformer<S,T> : IVectorTransformer<S, T> where T : S
    {
        public T Transform(S s)
        {
            // The T : S constraint lets this cast compile; at run time it throws
            // InvalidCastException for an element that is not a T.
            return (T) s;
        }
    }
}
