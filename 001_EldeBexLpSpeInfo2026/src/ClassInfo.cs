using System.Windows.Forms;

namespace EldeBex.LpSpeInfo2026
{
	/// <summary>
	/// Shows the breakdown of a previous composite unit price, for ModuleSpe.ShowBeforeVal of
	/// EldeBex.LpSpe2026b.
	/// </summary>
	public class ClassInfo
	{
		/// <summary>
		/// Shows the value's name, specification and unit, and its breakdown lines (sData rows of
		/// name, specification, unit and quantity), modal on owner.
		/// </summary>
		public void ShowFormBeforeVal(string sName, string sStand, string sUnit, string[,] sData, Form owner)
		{
			using (FormBeforeVal frm = new FormBeforeVal(sName, sStand, sUnit, sData))
			{
				frm.ShowDialog(owner);
			}
		}
	}
}
