/*
 * Appends meta events to one fixed stream in the Commits table, writing each event as a single
 * JSON commit. SaveEvent takes the next revision and sequence from a cached Mark, or from the
 * table's highest commit when nothing is cached. After a successful insert it raises
 * MetaEventCommitted. GetEventsAfter reads commits past a revision and restores each event's
 * StreamRevision from its commit.
 */
namespace ElviRa.EventStore.MetaStream {
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Data;
    using Extensions;
    using Relational;
    using Utility;
    using Utility.Extensions;

    public class MetaStreamService {
        public const string BucketId = "Meta";
        public const string StreamName = "MetaStream";
        public const string StreamId = "1EE3982777943C1BD64B154C4B5008DC0C3815A0";

        private static readonly Guid MetaStreamNamespace = new Guid("de7f7fda-8de7-4289-9f92-ee15739068d7");
        private readonly IDataStore _dataStore;
        /// <summary>
        /// Null until the first successful save, and cleared again after a uniqueness conflict.
        /// While it is null, the position is re-queried with GetMaxMark.
        /// </summary>
        private Mark _currentMark;

        public MetaStreamService(IDataStore dataStore) {
            _dataStore = dataStore;
        }

        public int GetCurrentRevision() {
            // A mark queried here is not cached, so repeated calls before any save query the table
            // each time.
            return (_currentMark ?? GetMaxMark()).StreamRevision;
        }

        public void SaveEvent(MetaEvent ev) {
            // All one event per commit
            var commitId = StableGuid.Create(MetaStreamNamespace, ev.Body.Asset);
            ev.AddHeader("GUID", commitId);
            ev.AddHeader("SourceStream", StreamName);

            var payload = PackEvents(ev);
            // Next advances both counters by one, so a stored maximum of (12, 12) makes this
            // commit (13, 13).
            var mark = (_currentMark ?? GetMaxMark()).Next();
            try {
                SaveCommit(commitId, payload, mark.StreamRevision, mark.CommitSequence);
                // The cache moves forward only after the insert succeeds. If a handler then
                // throws, the commit is already stored and the mark is already advanced.
                _currentMark = mark;
                OnMetaEventCommitted(ev);
            } catch (UniquenessException) {
                //We can only get this exception when multiple processes cause a StreamRevision/Ordinal mismatch
                _currentMark = null;
                throw;
            }
        }

        public class Mark {
            public Mark(int streamRevision, int commitSequence) {
                StreamRevision = streamRevision;
                CommitSequence = commitSequence;
            }

            public int StreamRevision { get; private set; }
            public int CommitSequence { get; private set; }

            public Mark Next() {
                return new Mark(StreamRevision + 1, CommitSequence + 1);
            }
        }

        /// <summary>
        /// Inserts one row with literal 1 for both Items and Dispatched. StreamIdOriginal stores
        /// the readable stream name next to the fixed StreamId.
        /// </summary>
        private void SaveCommit(Guid commitId, byte[] payload, int streamRevision, int commitSequence) {
            var statement = new InsertStatement("Commits");
            statement.Insert("BucketId", Expression.Ansi(BucketId));
            statement.Insert("StreamId", Expression.Ansi(StreamId));
            statement.Insert("StreamIdOriginal", StreamName);
            statement.Insert("StreamRevision", streamRevision);
            statement.Insert("Items", Expression.One());
            statement.Insert("CommitId", commitId);
            statement.Insert("CommitSequence", commitSequence);
            statement.Insert("CommitStamp", Expression.DateTime2(DateTime.UtcNow));
            statement.Insert("Dispatched", Expression.One());
            statement.Insert("Payload", payload);

            var batch = new Batch {Statements = {statement}};
            _dataStore.Execute(batch);
        }


        public IEnumerable<MetaEvent> GetEventsAfter(int revision, int count) {
            // Fetches at most count commits with StreamRevision above the given revision, in
            // ascending order.
            var statement = new PagedSelectStatement {PageSize = count};
            var from = statement.From("Commits");
            var ixRevision = statement.Select(from["StreamRevision"]);
            var ixPayload = statement.Select(from["Payload"]);

            from.OnFieldEqual("BucketId", Expression.Ansi(BucketId));
            from.OnFieldEqual("StreamId", Expression.Ansi(StreamId));

            statement.Where(from["StreamRevision"].IsGreaterThan(revision));
            statement.OrderBy(from["StreamRevision"], Sort.Ascending);

            var batch = new Batch {Statements = {statement}};
            _dataStore.Execute(batch);

            var ixStreamRevision = ixRevision.Index;
            var ixReadPayload = ixPayload.Index;
            // The rows are already loaded, but payload deserialization is deferred until the
            // result is enumerated. The event-level filter drops any unpacked event at or below
            // the requested revision.
            return from row in statement.Result.Rows.Cast<DataRow>()
                from ev in UnpackEvents((int)row[ixStreamRevision], (byte[]) row[ixReadPayload])
                where ev.StreamRevision > revision
                select ev;
        }

        private Mark GetMaxMark() {
            var batch = new Batch();
            var streamRevision = batch.OutputParameter("StreamRevision", DbType.Int32);
            var commitSequence = batch.OutputParameter("CommitSequence", DbType.Int32);

            // TopOne with a descending order selects the highest-revision commit and copies its
            // values into the output parameters.
            var statement = new SimpleSelectStatement {TopOne = true};
            var from = statement.From("Commits");
            statement.OrderBy(from["StreamRevision"], Sort.Descending);
            from.OnFieldEqual("BucketId", Expression.Ansi(BucketId));
            from.OnFieldEqual("StreamId", Expression.Ansi(StreamId));

            statement.Assign(streamRevision, from["StreamRevision"]);
            statement.Assign(commitSequence, from["CommitSequence"]);

            batch.Statements.Add(statement);
            _dataStore.Execute(batch);

            // An empty stream leaves both parameters as DBNull and gives Mark(0, 0), so the first
            // save writes revision 1 and sequence 1.
            if (streamRevision.Value == DBNull.Value || commitSequence.Value == DBNull.Value)
                return new Mark(0, 0);

            return new Mark((int) streamRevision.Value, (int) commitSequence.Value);
        }

        private static byte[] PackEvents(params MetaEvent[] events) {
            var bytes = events.ToJsonBytes();
            return bytes;
        }

        private static IEnumerable<MetaEvent> UnpackEvents(int streamRevision, byte[] payload) {
            var events = payload.FromJson<MetaEvent[]>();
            // The commit's StreamRevision belongs to its last event. For example, revision 10 with
            // 3 events gives start 8, and the events get 8, 9 and 10.
            var startRevision = streamRevision - events.Length + 1;
            return events.Do((@event, index) => {
                @event.StreamRevision = startRevision + index;
            });
        }


        public class MetaEventCommittedEventArgs : EventArgs {
            public MetaEventCommittedEventArgs(MetaEvent metaEvent) {
                MetaEvent = metaEvent;
            }

            public MetaEvent MetaEvent { get; private set; }
        }

        public event EventHandler<MetaEventCommittedEventArgs> MetaEventCommitted;

        /// <summary>
        /// Handler exceptions are collected rather than stopping the loop and are rethrown together
        /// as one MultiException. By this point the commit has already been written.
        /// </summary>
        private void OnMetaEventCommitted(MetaEvent metaEvent) {
            var exceptions = new List<Exception>();
            MetaEventCommitted.SafelyInvoke(null, new MetaEventCommittedEventArgs(metaEvent), exceptions);
            if (exceptions.Any())
                throw new MultiException(exceptions.ToArray());
        }
    }
}
