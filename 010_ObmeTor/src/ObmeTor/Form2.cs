/*
 * An empty form whose constructor adds no controls or handlers.
 */
using System.Windows.Forms;

namespace ObmeTor
{
    public class Form2 : Form
    {
        public Form2()
        {
        }
    }
}
