// Stand-in for the host program's API: the drawing held in memory, reached by ObjectId.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead, ForWrite }

    public struct ObjectId : IEquatable<ObjectId>
    {
        internal readonly Database Database;
        internal readonly long Handle;
        internal ObjectId(Database database, long handle) { Database = database; Handle = handle; }
        public static readonly ObjectId Null = default;
        public bool IsNull => Database == null;
        /// <summary>
        /// AutoCAD throws here for a null id or when no transaction is open. This stub returns null
        /// for a null id and needs no transaction at all.
        /// </summary>
        public DBObject GetObject(OpenMode mode)
        {
            if (IsNull) return null;
            var obj = Database.Objects[Handle];
            if (mode == OpenMode.ForWrite) obj.IsWriteEnabled = true;
            return obj;
        }
        public bool Equals(ObjectId other) => Database == other.Database && Handle == other.Handle;
        public override bool Equals(object obj) => obj is ObjectId other && Equals(other);
        public override int GetHashCode() => Handle.GetHashCode();
        public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
        public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);
    }

    public class DBObject
    {
        public ObjectId ObjectId { get; internal set; }
        /// <summary>Set once the object is opened for write; it stays so while the drawing is in memory.</summary>
        internal bool IsWriteEnabled { get; set; }
    }

    public class Database
    {
        internal readonly Dictionary<long, DBObject> Objects = new Dictionary<long, DBObject>();
        public TransactionManager TransactionManager { get; }
        public Database() { TransactionManager = new TransactionManager(this); }

        public ObjectId Add(DBObject obj)
        {
            obj.ObjectId = new ObjectId(this, Objects.Count + 1);
            Objects.Add(obj.ObjectId.Handle, obj);
            return obj.ObjectId;
        }
    }

    public class TransactionManager
    {
        private readonly Database database;
        internal readonly Stack<Transaction> Open = new Stack<Transaction>();
        internal TransactionManager(Database database) { this.database = database; }

        public Transaction StartTransaction()
        {
            var transaction = new Transaction(this);
            Open.Push(transaction);
            return transaction;
        }

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased = false)
        {
            if (Open.Count == 0) throw new InvalidOperationException("No transaction is open.");
            if (id.Database != database) throw new ArgumentException("The id is not of this database.");
            return id.GetObject(mode);
        }
    }

    public class Transaction : IDisposable
    {
        private readonly TransactionManager manager;
        internal Transaction(TransactionManager manager) { this.manager = manager; }
        public void Commit() => End();
        /// <summary>
        /// Changes made in the transaction stay. In AutoCAD, Abort, or Dispose without Commit,
        /// rolls them back.
        /// </summary>
        public void Abort() => End();
        public void Dispose() => End();
        private void End()
        {
            if (manager.Open.Count > 0 && manager.Open.Peek() == this) manager.Open.Pop();
        }
    }

    public static class HostApplicationServices
    {
        public static Database WorkingDatabase { get; set; } = new Database();
    }
}
