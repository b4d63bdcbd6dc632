using System.Collections;

namespace System
{
    /// <summary>
    /// Exception that gathers a number of other exceptions into one
    /// </summary>
    public class MultiException : Exception, ICollection
    {
        /// <summary>
        /// Kept as an untyped list so the contents of another MultiException can be copied in with
        /// a single AddRange.
        /// </summary>
        private ArrayList _exceptions = new ArrayList();

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="exceptions">Exceptions to gather</param>
        public MultiException(params Exception[] exceptions)
            : base(null)
        {
            // Null entries are dropped by Add, so Count can be smaller than the number of
            // arguments passed.
            foreach (Exception ex in exceptions)
                Add(ex);
        }

        /// <summary>
        /// Number of exceptions gathered
        /// </summary>
        public virtual int Count
        {
            get { return _exceptions.Count; }
        }

        /// <summary>
        /// Whether access to the gathered exceptions is synchronized
        /// </summary>
        public virtual bool IsSynchronized
        {
            get { return _exceptions.IsSynchronized; }
        }

        /// <summary>
        /// Object to synchronize access to the gathered exceptions
        /// </summary>
        public virtual object SyncRoot
        {
            get { return _exceptions.SyncRoot; }
        }

        /// <summary>
        /// Copy the gathered exceptions into an array
        /// </summary>
        /// <param name="a">Target array</param>
        /// <param name="i">Index in the target array at which copying starts</param>
        public virtual void CopyTo(Array a, int i)
        {
            _exceptions.CopyTo(a, i);
        }

        /// <summary>
        /// Enumerate the gathered exceptions
        /// </summary>
        public virtual IEnumerator GetEnumerator()
        {
            return _exceptions.GetEnumerator();
        }

        /// <summary>
        /// Retrieve a gathered exception by position
        /// </summary>
        /// <param name="index">Position of the exception</param>
        public Exception this[int index]
        {
            get { return (Exception)_exceptions[index]; }
        }

        /// <summary>
        /// Add an exception.  The contents of another MultiException are added individually.
        /// </summary>
        /// <param name="ex">Exception to add</param>
        public void Add(Exception ex)
        {
            if (ex == null)
                return;

            // A nested MultiException is flattened one level into its members, so the gathered
            // list holds no MultiException wrappers.
            MultiException multi = ex as MultiException;
            if (multi != null)
            {
                _exceptions.AddRange(multi._exceptions);
                return;
            }

            _exceptions.Add(ex);
        }

        /// <summary>
        /// Messages of all gathered exceptions, one per line
        /// </summary>
        public override string Message
        {
            get
            {
                ArrayList messages = new ArrayList();
                foreach (Exception ex in _exceptions)
                {
                    // Empty or null messages are skipped, so no blank lines appear; with nothing
                    // gathered the message is an empty string.
                    if (ex.Message != null && ex.Message != string.Empty)
                        messages.Add(ex.Message);
                }

                // For example, messages "a" and "b" become "a\nb".
                return string.Join("\n", (string[])messages.ToArray(typeof(string)));
            }
        }
    }
}
