/*
 * A window whose designer part holds one FamilySymbolManagementControl at 12,12.
 */
using System.Windows.Forms;

namespace ZenneNia.Extentions.InsertElements.ByCategory
{
	public partial class Form1 : Form
	{
		public Form1()
		{
			InitializeComponent();
		}
	}
}
