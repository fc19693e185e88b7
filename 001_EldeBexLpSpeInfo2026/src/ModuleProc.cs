using System;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using C1.Win.C1FlexGrid;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace EldeBex.LpSpeInfo2026
{
	[StandardModule]
	internal sealed class ModuleProc
	{
		internal static string ThatsNull(object vValue)
		{
			string result;
			try
			{
				// Null and DBNull both map to an empty string.
				result = ((vValue == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(vValue))) ? "" : vValue.ToString());
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				result = "";
				// Err is cleared so a failed conversion leaves no pending error behind for the
				// caller.
				Information.Err().Clear();
				ProjectData.ClearProjectError();
			}
			return result;
		}
	}
}
