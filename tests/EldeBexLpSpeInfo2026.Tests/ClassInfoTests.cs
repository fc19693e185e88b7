/*
 * Tests that ClassInfo shows FormBeforeVal with a title label and a numbered grid built from the
 * data array, by reading the open form from a timer.
 */
using System.Linq;
using System.Windows.Forms;
using EldeBex.LpSpeInfo2026;
using Xunit;

public class ClassInfoTests
{
	// Shows the form through ClassInfo; a timer reads the grid of the open form and closes it.
	static string[][] ShowAndRead(string[,] sData)
	{
		string[][] rows = null;
		Timer timer = new Timer { Interval = 200 };
		timer.Tick += (s, e) =>
		{
			FormBeforeVal frm = Application.OpenForms.OfType<FormBeforeVal>().FirstOrDefault();
			// Ticks before the form opens do nothing, so the timer keeps polling every 200 ms.
			if (frm == null) return;
			timer.Stop();
			rows = Enumerable.Range(0, frm.GridVal.Rows.Count).Select(r => Enumerable.Range(0, frm.GridVal.Cols.Count).Select(c => ModuleProc.ThatsNull(frm.GridVal[r, c])).ToArray()).ToArray();
			// Replacing cell [0][0] with the label text lets one array carry both.
			rows[0][0] = frm.LabelName.Text;
			frm.Close();
		};
		timer.Start();
		new ClassInfo().ShowFormBeforeVal("高木植栽", "H3.0m\r\n支柱あり", "10 本 当り", sData, null);
		timer.Dispose();
		return rows;
	}

	[Fact]
	public void ShowFormBeforeVal_ListsTheLinesUpToTheLastOne()
	{
		string[,] sData = new string[39, 4];
		sData[0, 0] = "造園工"; sData[0, 2] = "人"; sData[0, 3] = "0.5";
		sData[2, 0] = "支柱"; sData[2, 1] = "二脚鳥居"; sData[2, 3] = "1";
		string[][] rows = ShowAndRead(sData);
		Assert.Equal("高木植栽  H3.0m 支柱あり  10 本 当り", rows[0][0]);
		// One header row plus data rows 0 to 2; the unfilled rows after index 2 are not listed.
		Assert.Equal(4, rows.Length);
		Assert.Equal(new[] { "1", "造園工", "", "人", "0.5" }, rows[1]);
		// The empty data row between filled ones still gets a numbered line.
		Assert.Equal(new[] { "2", "", "", "", "" }, rows[2]);
		Assert.Equal(new[] { "3", "支柱", "二脚鳥居", "", "1" }, rows[3]);
	}
}
