/*
 * Entry point: runs the Database window's message loop until it closes.
 */
using System.Windows.Forms;

namespace DatabaseTool
{
    static class Program
    {
        static void Main()
        {
            Application.Run(new DB_frm());
        }
    }
}
