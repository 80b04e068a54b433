/*
 * Shows a borderless, centred window that reads "Please Wait...".
 */
using System.Windows.Forms;

namespace TracesConsoReport
{
    public partial class MessageForm : Form
    {
        public MessageForm()
        {
            InitializeComponent();
        }
    }
}
