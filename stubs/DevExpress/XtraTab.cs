// Stands in for DevExpress (DevExpress.XtraTab): XtraTabControl is a TabControl, XtraTabPage a TabPage.
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraTab
{
    public class XtraTabControl : TabControl, ISupportInitialize
    {
        XtraTabPage selected;

        /// <summary>The designer sets it before it adds the pages, so EndInit selects it again.</summary>
        public XtraTabPage SelectedTabPage
        {
            get { return SelectedTab as XtraTabPage; }
            set
            {
                selected = value;
                if (TabPages.Contains(value)) SelectedTab = value;
            }
        }

        public void BeginInit() { }

        public void EndInit()
        {
            if (selected != null && TabPages.Contains(selected)) SelectedTab = selected;
        }
    }

    public class XtraTabPage : TabPage { }
}
