/*
 * Entry point that hands startup to the framework's main routine on an STA thread.
 */
namespace ExpSuite
{
	static class Program
	{
		[System.STAThread]
		static void Main() => FWintern.Main();
	}
}
