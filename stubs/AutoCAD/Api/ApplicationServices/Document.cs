// Stand-in for the AutoCAD .NET API (documents), not AutoCAD: a drawing open in the console host, with its editor and database.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class Document
    {
        internal Document(Database database, string name)
        {
            Database = database;
            Name = name;
            Editor = new Editor(this);
        }

        public Database Database { get; }
        public Editor Editor { get; }
        public string Name { get; internal set; }
        public Autodesk.AutoCAD.DatabaseServices.TransactionManager TransactionManager => Database.TransactionManager;
        public bool IsActive => Core.Application.DocumentManager.MdiActiveDocument == this;
        public Hashtable UserData { get; } = new Hashtable();

        public DocumentLock LockDocument() => new DocumentLock(this);

        public DocumentLock LockDocument(DocumentLockMode lockMode, string globalCommandName, string localCommandName, bool promptIfFails)
            => new DocumentLock(this);

        /// <summary>Queues the string as typed input: it runs at the next command prompt, after the current command.</summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand)
        {
            AcStandIn.AcadHost.SendString(command);
        }

        public event CommandEventHandler CommandWillStart;
        public event CommandEventHandler CommandEnded;
        public event CommandEventHandler CommandCancelled;
        public event CommandEventHandler CommandFailed;

        internal void RaiseCommandWillStart(string name) => CommandWillStart?.Invoke(this, new CommandEventArgs(name));
        internal void RaiseCommandEnded(string name) => CommandEnded?.Invoke(this, new CommandEventArgs(name));
        internal void RaiseCommandCancelled(string name) => CommandCancelled?.Invoke(this, new CommandEventArgs(name));
        internal void RaiseCommandFailed(string name) => CommandFailed?.Invoke(this, new CommandEventArgs(name));
    }

    public sealed class DocumentLock : IDisposable
    {
        internal DocumentLock(Document document) { Document = document; }
        internal Document Document { get; }
        public void Dispose() { }
    }

    public class DocumentCollection : IEnumerable
    {
        private readonly List<Document> _documents = new List<Document>();
        private Document _active;

        internal DocumentCollection() { }

        public int Count => _documents.Count;

        public Document MdiActiveDocument
        {
            get => _active;
            set
            {
                if (value == _active) return;
                _active = value;
                if (value != null) DocumentActivated?.Invoke(this, new DocumentCollectionEventArgs(value));
            }
        }

        public IEnumerator GetEnumerator() => _documents.ToArray().GetEnumerator();

        public event DocumentCollectionEventHandler DocumentActivated;
        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
        public event DocumentLockModeChangedEventHandler DocumentLockModeChanged;

        /// <summary>Opens a document on the database, raises DocumentCreated and makes it active.</summary>
        internal Document Add(Database database, string name)
        {
            var doc = new Document(database, name);
            _documents.Add(doc);
            DocumentCreated?.Invoke(this, new DocumentCollectionEventArgs(doc));
            MdiActiveDocument = doc;
            return doc;
        }

        internal void Close(Document doc)
        {
            if (!_documents.Contains(doc)) return;
            DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(doc));
            _documents.Remove(doc);
            if (_active == doc) _active = null;
        }

        /// <summary>Raises DocumentLockModeChanged; true when a handler vetoed it.</summary>
        internal bool RaiseLockModeChanged(Document doc, DocumentLockMode previous, DocumentLockMode current, string globalCommandName)
        {
            var args = new DocumentLockModeChangedEventArgs(doc, previous, current, globalCommandName);
            DocumentLockModeChanged?.Invoke(this, args);
            return args.IsVetoed;
        }
    }
}
