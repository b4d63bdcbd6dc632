/*
 * Loads profile stores from the database and queues every later value change in a lock-free linked
 * stack, to be written back in batches. Flush and Delete swap the whole stack out atomically and
 * call OnClean. They then pass the newest change per root and path to a RelationalProfileUpdater,
 * in blocks from ChunksOf(1000). The auto-flush subclass arms a one-shot 11 second timer on the
 * first change after a grab, and also flushes on Dispose or domain unload; the manual subclass
 * makes Flush public.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using ElviRa.Data;
using ElviRa.Relational;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

namespace ElviRa.Profile.Relational {
    public abstract class RelationalProfileRepository {
        private readonly ILocatorFor<IDataStore> _dataStoreLocator;
        /// <summary>
        /// Head of the pending stack, newest change first; null when nothing is queued.
        /// </summary>
        private ChangeNode _changes;

        protected RelationalProfileRepository(ILocatorFor<IDataStore> dataStoreLocator) {
            _dataStoreLocator = dataStoreLocator;
        }

        public void LoadAndTrack(LoadableProfileStore profile, string root) {
            profile.Load(new RelationalProfileLoader(_dataStoreLocator.Resolve(), root));
            profile.ValueChanged += (sender, e) => TrackChange(root, e.Path, e.Value);
        }

        private void TrackChange(string root, ProfilePath path, string value) {
            var node = new ChangeNode(root, path, value);
            ChangeNode original;
            // Compare-and-swap loop: the push retries until the head was unchanged between read
            // and swap, so concurrent changes are not lost.
            do {
                original = _changes;
                node.Next = original;
            } while (original != Interlocked.CompareExchange(ref _changes, node, original));
            OnDirty();
        }

        /// <summary>
        /// Queued changes are written before the delete runs.
        /// </summary>
        public void Delete(string fullPath) {
            FlushThenDelete(_dataStoreLocator.Resolve(), fullPath);
        }

        protected void Flush() {
            FlushThenDelete(_dataStoreLocator.Resolve(), null);
        }

        private void FlushThenDelete(IDataStore dataStore, string fullPathToDelete) {
            var requests = GrabChanges();
            var sql = new RelationalProfileUpdater(dataStore);
            foreach (var block in requests.ChunksOf(1000))
                sql.Update(block);
            if (fullPathToDelete != null)
                sql.Delete(fullPathToDelete);
        }


        protected virtual void OnDirty() {}
        protected virtual void OnClean() {}

        private IEnumerable<RelationalProfileChange> GrabChanges() {
            OnClean();
            // OnClean runs before the exchange, so a change pushed right after it re-arms the
            // timer in the auto-flush subclass.
            var snapshot = Interlocked.Exchange(ref _changes, null);
            return EnumerateFrom(snapshot);
        }

        /// <summary>
        /// Walks newest to oldest and yields a node only if no equal node came before, so for the
        /// same root and path objects only the latest value is sent: x=2 pushed after x=1 leaves
        /// just x=2.
        /// </summary>
        private IEnumerable<RelationalProfileChange> EnumerateFrom(ChangeNode node) {
            var uniquePaths = new HashSet<ChangeNode>();
            while (node != null) {
                if (uniquePaths.Add(node))
                    yield return node;
                node = node.Next;
            }
        }

        private sealed class ChangeNode : RelationalProfileChange {
            private readonly string _root;
            private readonly ProfilePath _path;

            public ChangeNode Next;

            public ChangeNode(string root, ProfilePath path, string value) {
                _root = root;
                _path = path;
                Value = value;
            }

            /// <summary>
            /// Equality is by reference of the root string and path object, matching the identity
            /// hash below; equal paths held in different objects count as distinct.
            /// </summary>
            private bool Equals(ChangeNode other) {
                return ReferenceEquals(other._root, _root) && ReferenceEquals(other._path, _path);
            }

            public override bool Equals(object other) {
                return Equals((ChangeNode) other);
            }

            public override int GetHashCode() {
                unchecked {
                    return (RuntimeHelpers.GetHashCode(_root)*397) ^ RuntimeHelpers.GetHashCode(_path);
                }
            }

            public override string ToString() {
                return _root + (_path.IsRoot ? string.Empty : _path.ToString()) + " = " + Value;
            }


            public IEnumerable<string> FullPath {
                // Root segments come first, then the path walked leaf to root and reversed: root
                // '/a/b' with path c/d gives a, b, c, d.
                get { return RootNames.Concat(PathNames.Reverse()); }
            }

            public string Value { get; private set; }

            private IEnumerable<string> RootNames {
                get { return _root.Split('/').Skip(1); }
            }

            private IEnumerable<string> PathNames {
                get {
                    var current = _path;
                    while (!current.IsRoot) {
                        yield return current.Name;
                        current = current.Parent;
                    }
                }
            }
        }
    }


    public sealed class AutoFlushRelationalProfileRepository : RelationalProfileRepository, IDisposable {
        private readonly IExceptionLogger _logger;
        private readonly Timer _timer;
        /// <summary>
        /// Set when the timer is armed, and cleared by OnClean at the start of each grab.
        /// </summary>
        private volatile bool _isScheduled;

        public AutoFlushRelationalProfileRepository(ILocatorFor<IDataStore> dataStoreLocator, IExceptionLogger logger) : base(dataStoreLocator) {
            _logger = logger;
            // The timer starts disarmed; OnDirty arms it.
            _timer = new Timer(FlushingCallback, null, Timeout.Infinite, Timeout.Infinite);
            AppDomain.CurrentDomain.DomainUnload += OnDomainUnload;
        }

        /// <summary>
        /// Flush errors are logged rather than left to escape the timer callback.
        /// </summary>
        private void FlushingCallback(object state) {
            try {
                Flush();
            }
            catch (Exception ex) {
                _logger.Log(ex);
            }
        }

        /// <summary>
        /// The timer is disposed and the unload hook removed before the final flush.
        /// </summary>
        public void Dispose() {
            _timer.Dispose();
            AppDomain.CurrentDomain.DomainUnload -= OnDomainUnload;
            Flush();
        }

        private void OnDomainUnload(object sender, EventArgs e) {
            Dispose();
        }

        protected override void OnDirty() {
            if (!_isScheduled) {
                _isScheduled = true;
                _timer.Change(11000, Timeout.Infinite);
            }
        }

        protected override void OnClean() {
            _isScheduled = false;
        }
    }


    public sealed class ManualFlushRelationalProfileRepository : RelationalProfileRepository {
        public ManualFlushRelationalProfileRepository(ILocatorFor<IDataStore> dataStoreLocator) : base(dataStoreLocator) {}

        /// <summary>
        /// Hides the protected Flush with a public one, so callers decide when to write.
        /// </summary>
        new public void Flush() {
            base.Flush();
        }
    }
}
