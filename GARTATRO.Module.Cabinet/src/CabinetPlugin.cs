using System;
using Autodesk.AutoCAD.ApplicationServices.Core;
using GARTATRO.Common;
using GARTATRO.Module.Cabinet.UI;
using WinForms = System.Windows.Forms;
using Integration = System.Windows.Forms.Integration;

namespace GARTATRO.Module.Cabinet
{
    /// <summary>
    /// Plugin entry of the cabinet module: the palette button "柜体" hosts the cabinet panel;
    /// Execute starts the unit cabinet command DG.
    /// </summary>
    public class CabinetPlugin : ILannofenPlugin
    {
        public string PluginName => "柜体";
        public string CommandName => "DG";
        public string Category => "全屋定制";
        public string Description => "单元柜、转角柜、书桌柜、抽屉盒、框架柜、切角柜与吊柜绘制";
        public string IconName => "CabinetIcon";
        public bool AutoLoad => true;

        public void Initialize()
        {
            // Labels follow STRETCH, SCALE and text edits of the cabinets.
            Drawings.AutoRefreshManager.StartListening();
        }

        public void Execute()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc?.SendStringToExecute("\x03\x03" + CommandName + " ", true, false, false);
        }

        public WinForms.UserControl GetCustomControl()
        {
            var container = new WinForms.UserControl { Dock = WinForms.DockStyle.Fill };
            // A failure while building the WPF view still returns the container, with the error
            // text in place of the panel.
            try
            {
                var host = new Integration.ElementHost { Dock = WinForms.DockStyle.Fill, Child = new MainView() };
                container.Controls.Add(host);
            }
            catch (Exception ex)
            {
                container.Controls.Add(new WinForms.Label { Text = "加载 UI 失败: " + ex.Message, Dock = WinForms.DockStyle.Fill });
            }
            return container;
        }
    }
}
