// Stand-in for the AutoCAD .NET API (document and command events), not AutoCAD: the argument and handler types the host raises.
using System;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public delegate void CommandEventHandler(object sender, CommandEventArgs e);
    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);
    public delegate void DocumentLockModeChangedEventHandler(object sender, DocumentLockModeChangedEventArgs e);
    public delegate void PreTranslateMessageEventHandler(object sender, PreTranslateMessageEventArgs e);

    public class CommandEventArgs : EventArgs
    {
        public CommandEventArgs(string globalCommandName) { GlobalCommandName = globalCommandName; }
        public string GlobalCommandName { get; }
    }

    public class DocumentCollectionEventArgs : EventArgs
    {
        public DocumentCollectionEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }

    public enum DocumentLockMode
    {
        NotLocked = 0,
        Read = 1,
        ProtectedAutoWrite = 2,
        AutoWrite = 4,
        Write = 8,
        ExclusiveWrite = 16,
    }

    public class DocumentLockModeChangedEventArgs : EventArgs
    {
        public DocumentLockModeChangedEventArgs(Document document, DocumentLockMode myPreviousMode, DocumentLockMode myCurrentMode, string globalCommandName)
        {
            Document = document;
            MyPreviousMode = myPreviousMode;
            MyCurrentMode = myCurrentMode;
            CurrentMode = myCurrentMode;
            GlobalCommandName = globalCommandName;
        }

        public Document Document { get; }
        public DocumentLockMode MyPreviousMode { get; }
        public DocumentLockMode MyCurrentMode { get; }
        public DocumentLockMode CurrentMode { get; }
        public string GlobalCommandName { get; }
        /// <summary>Set by <see cref="Veto"/>: the host does not run the command.</summary>
        public bool IsVetoed { get; private set; }

        public void Veto() { IsVetoed = true; }
    }

    public class PreTranslateMessageEventArgs : EventArgs
    {
        public PreTranslateMessageEventArgs(System.Windows.Interop.MSG message) { Message = message; }
        public System.Windows.Interop.MSG Message { get; }
        public bool Handled { get; set; }
    }
}
