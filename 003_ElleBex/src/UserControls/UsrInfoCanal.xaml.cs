/*
 * Code-behind for UsrInfoCanal; it only loads its XAML-defined layout.
 */
using System.Windows.Controls;

namespace ElleBex.UserControls
{        
	public partial class UsrInfoCanal : UserControl
	{
		public UsrInfoCanal()
		{
			InitializeComponent();
		}
	}
}
