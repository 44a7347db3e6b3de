// Stand-in for the AutoCAD .NET API (the host application), not AutoCAD: forwards to ApplicationServices.Core.Application,
// so both classes share one document manager, one system-variable store and one Idle event.
using System;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => Core.Application.DocumentManager;

        public static Autodesk.AutoCAD.Windows.Window MainWindow => Core.Application.MainWindow;

        public static object AcadApplication => Core.Application.AcadApplication;

        public static object GetSystemVariable(string name) => Core.Application.GetSystemVariable(name);

        public static void SetSystemVariable(string name, object value) => Core.Application.SetSystemVariable(name, value);

        public static void ShowModelessWindow(System.Windows.Window window) => Core.Application.ShowModelessWindow(window);

        public static void ShowAlertDialog(string message) => Core.Application.ShowAlertDialog(message);

        public static event EventHandler Idle
        {
            add { Core.Application.Idle += value; }
            remove { Core.Application.Idle -= value; }
        }

        public static event PreTranslateMessageEventHandler PreTranslateMessage
        {
            add { Core.Application.PreTranslateMessage += value; }
            remove { Core.Application.PreTranslateMessage -= value; }
        }
    }
}
