using System;
using System.Windows.Controls;
using Autodesk.AutoCAD.ApplicationServices.Core;
using GARTATRO.Common;
using GARTATRO.Module.Ks.UI;
using GARTATRO.Module.Ks.Models;
using WinForms = System.Windows.Forms; // 引入 Forms 用于 ElementHost
using Integration = System.Windows.Forms.Integration; // 引入 Integration 用于 ElementHost

namespace GARTATRO.Module.Ks
{
    /// <summary>
    /// Plugin entry for the stretch tool; Initialize loads the shared parameter singletons, Execute
    /// starts the KS command and GetCustomControl builds the panel.
    /// </summary>
    public class KsPlugin : ILannofenPlugin
    {
        public string PluginName => "智能拉伸";
        public string Category => "全屋定制";
        public string Description => "基于门板均分逻辑的智能拉伸工具";
        public string IconName => "";
        public string CommandName => "KS";

        public bool AutoLoad => true;

        /// <summary>
        /// Loads the singletons from the values saved in an earlier session; their defaults stand
        /// where none were saved.
        /// </summary>
        public void Initialize()
        {
            // 初始化默认参数
            var ks = KsParams.Instance;

            // 初始化图形夹点参数
            var gg = GARTATRO.Module.Ks.Models.GraphicGripsParams.Instance;
        }

        public void Execute()
        {
            // 使用 AutoCAD API 发送命令源执行 KS 命令
            var doc = Application.DocumentManager.MdiActiveDocument;
            // The two leading \x03 characters act as cancels, ending any running command before KS
            // is typed; if there is no active document nothing is sent.
            doc?.SendStringToExecute("\x03\x03" + CommandName + "\n", true, false, false);
        }

        public WinForms.UserControl GetCustomControl()
        {
            var container = new WinForms.UserControl { Dock = WinForms.DockStyle.Fill };
            // A failure while building the WPF view still returns a usable container, showing the
            // error text in place of the panel.
            try
            {
                // 实例化 WPF 的主 UI
                var mainView = new MainView();

                // 将 WPF 控件装载到 WinForms 的 ElementHost 中
                var host = new Integration.ElementHost
                {
                    Dock = WinForms.DockStyle.Fill,
                    Child = mainView
                };
                container.Controls.Add(host);
            }
            catch (Exception ex)
            {
                var lbl = new WinForms.Label
                {
                    Text = "加载 UI 失败: " + ex.Message,
                    Dock = WinForms.DockStyle.Fill
                };
                container.Controls.Add(lbl);
            }
            return container;
        }
    }
}
