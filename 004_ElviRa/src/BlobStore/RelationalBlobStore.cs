using System;
using System.IO;
using System.Security.Cryptography;
using V1Sys = ElviRa.Utility;
using ElviRa.Data;
using ElviRa.Meta;
using ElviRa.Relational;
using DB = ElviRa.Data;

namespace ElviRa.BlobStore {
    public class RelationalBlobStore : IBlobStore {
        private readonly V1Sys.ILocatorFor<IDataStore> _dataStoreLocator;
        private readonly BlobStoreModel _storeModel;

        public RelationalBlobStore(V1Sys.ILocatorFor<IDataStore> dataStoreLocator) {
            _dataStoreLocator = dataStoreLocator;
            _storeModel = new BlobStoreModel();
        }

        public BlobIdentity Save(Stream stream, int size, string contentType) {
            // A handle is a pointer to the blob field in the database.  The
            // data behind the handle is then written to the database directly.

            // The row gets its ID from the database before the blob is written.
            Batch preBatch = new Batch();
            AliasGenerator g = AliasGenerator.Create();
            Variable blobId = preBatch.OutputParameter(g.Alias("id"), System.Data.DbType.Int32);
            Variable blobHandle = preBatch.OutputParameter(g.Alias("ptr"), System.Data.DbType.Binary);
            preBatch.Statements.Add(_storeModel.StringToKey(preBatch, g, blobId, string.Empty));
            preBatch.Statements.Add(_storeModel.GetBlobHandleStatement(blobId, blobHandle));
            IDataStore dataStore = _dataStoreLocator.Resolve();
            dataStore.Execute(preBatch);

            BlobIdentity identity;

            // Instead of directly writing the stream to the data store, we wrap the stream
            // to compute its SHA1 hash as well.  This is done on the client because
            // blobs can be very large.
            using (SHA1CryptoServiceProvider cryptoService = new SHA1CryptoServiceProvider()) {
                using (CryptoStream md5Stream = new CryptoStream(stream, cryptoService, CryptoStreamMode.Read)) {
                    BlobInfo info = new BlobInfo(_storeModel.Table, StringStoreModel.ValueColumn, (int)blobId.Value,
                        blobHandle.Value, size);
                    if (size > 0)
                    {
                        dataStore.WriteBlob(info, md5Stream);
                    }
                }
                identity = new BlobIdentity {
                    ID = (int)blobId.Value,
                    Hash = cryptoService.Hash
                };
            }

            // The blob is stored and its hash is known.  Now the row with the ID generated
            // ahead of time is keyed by the hash and given the content type.
            Batch postBatch = new Batch();
            postBatch.Statements.Add(_storeModel.StringToKey(postBatch, g, identity.ID, identity.Hash, contentType));
            dataStore.Execute(postBatch);
            return identity;
        }

        public Blob Retrieve(string key) {
            return Retrieve(System.Text.Hex.Decode(key));
        }

        public Blob Retrieve(byte[] key) {
            Batch batch = new Batch();
            Variable blobHandle = batch.OutputParameter("ptr", System.Data.DbType.Binary);
            Variable size = batch.OutputParameter("size", System.Data.DbType.Int32);
            Variable id = batch.OutputParameter("id", System.Data.DbType.Int32);
            Variable contentType = batch.OutputParameter("contentType", System.Data.DbType.String);
            SimpleSelectStatement fetch = new SimpleSelectStatement();
            FromClause sql = fetch.From(_storeModel.Table);
            sql.OnFieldEqual(BlobStoreModel.HashColumn, key);
            JoinClause stringStore = sql.Join("String");
            stringStore.OnFieldEqual("ID", sql["ContentType"]);
            FromClause.Field valueHandle = sql[StringStoreModel.ValueColumn];
            fetch.Assign(blobHandle, Expression.BlobHandle(valueHandle));
            fetch.Assign(size, Expression.DataLength(valueHandle));
            fetch.Assign(id, sql["ID"]);
            fetch.Assign(contentType, stringStore["Value"]);
            batch.Statements.Add(fetch);
            IfStatement notFound = new IfStatement(Expression.RowCount().EqualTo(0), new ThrowStatement("Violation'Blob'NotFound"));
            batch.Statements.Add(notFound);
            IDataStore ds = _dataStoreLocator.Resolve();
            ds.Execute(batch);
            DataStoreBlob blob = new DataStoreBlob(ds, new BlobInfo(_storeModel.Table, StringStoreModel.ValueColumn, (int) id.Value, blobHandle.Value, (int) size.Value)) {
                ContentType = contentType.Value.ToString()
            };

            return blob;
        }
    }
}
