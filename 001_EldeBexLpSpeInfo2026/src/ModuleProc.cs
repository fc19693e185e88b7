/*
 * Converts any value to text, giving an empty string for null, database null, or a throwing
 * ToString.
 */
using System;
using Microsoft.VisualBasic;

namespace EldeBex.LpSpeInfo2026
{
	internal static class ModuleProc
	{
		internal static string ThatsNull(object vValue)
		{
			string result;
			try
			{
				result = ((vValue == null || Information.IsDBNull(vValue)) ? "" : vValue.ToString());
			}
			catch (Exception)
			{
				result = "";
				// Clears the Visual Basic error state so the swallowed exception leaves nothing
				// behind.
				Information.Err().Clear();
			}
			return result;
		}
	}
}
