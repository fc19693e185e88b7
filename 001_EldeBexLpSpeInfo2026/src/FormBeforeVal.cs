using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;

namespace EldeBex.LpSpeInfo2026
{
	/// <summary>
	/// The previous breakdown of a composite unit price: its header and its lines in a grid.
	/// </summary>
	internal class FormBeforeVal : Form
	{
		internal Label LabelName = new Label();
		internal C1FlexGrid GridVal = new C1FlexGrid();

		internal FormBeforeVal(string sName, string sStand, string sUnit, string[,] sData)
		{
			Text = "前回の内訳";
			ClientSize = new Size(640, 420);
			StartPosition = FormStartPosition.CenterParent;
			LabelName.SetBounds(8, 8, 624, 48);
			LabelName.Text = ModuleProc.ThatsNull(sName) + "  " + ModuleProc.ThatsNull(sStand).Replace("\r\n", " ") + "  " + ModuleProc.ThatsNull(sUnit);
			GridVal.SetBounds(8, 60, 624, 316);
			GridVal.AllowEditing = false;
			Button buttonClose = new Button { Text = "閉じる", DialogResult = DialogResult.Cancel };
			buttonClose.SetBounds(552, 384, 80, 28);
			CancelButton = buttonClose;
			Controls.AddRange(new Control[] { LabelName, GridVal, buttonClose });

			// The lines keep their positions up to the last one that holds anything, so a value
			// with no saved lines gives an empty list.
			int nLast = -1;
			for (int r = 0; r <= sData.GetUpperBound(0); r++)
				for (int c = 0; c <= sData.GetUpperBound(1); c++)
					if (ModuleProc.ThatsNull(sData[r, c]) != "") nLast = r;
			string[] sHead = { "", "名称", "規格", "単位", "数量" };
			GridVal.Cols.Count = sHead.Length;
			GridVal.Rows.Count = GridVal.Rows.Fixed + nLast + 1;
			for (int c = 0; c < sHead.Length; c++) GridVal[0, c] = sHead[c];
			for (int r = 0; r <= nLast; r++)
			{
				GridVal[GridVal.Rows.Fixed + r, 0] = (r + 1).ToString();
				for (int c = 0; c <= sData.GetUpperBound(1); c++)
					GridVal[GridVal.Rows.Fixed + r, c + 1] = ModuleProc.ThatsNull(sData[r, c]).Replace("\r\n", " ");
			}
		}
	}
}
