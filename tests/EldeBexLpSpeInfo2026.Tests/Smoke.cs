using Xunit;
public class Smoke { [Fact] public void Runs() { Assert.Equal("", EldeBex.LpSpeInfo2026.ModuleProc.ThatsNull(null)); System.Windows.Forms.Form f = new System.Windows.Forms.Form(); f.Dispose(); } }
