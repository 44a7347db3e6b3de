using System.Windows.Controls;

namespace GARTATRO.Module.Block.UI
{
    public partial class MainView : UserControl
    {
        /// <summary>
        /// Its XAML holds only an empty Grid, so it shows nothing.
        /// </summary>
        public MainView()
        {
            InitializeComponent();
        }
    }
}
