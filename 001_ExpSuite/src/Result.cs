using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;

namespace ExpSuite
{
	/// <summary>
	/// Results of the Tonelag experiment: the entries of its result list.
	/// </summary>
	static class Result
	{
		/// <summary>
		/// "Plot Results": the share of each response per tone onset, over the answered items.
		/// Returns "" or an error text.
		/// </summary>
		public static string PlotResults()
		{
			clsItemList oItems = FWintern.ItemList;
			string[] sNames = Strings.Split(FWintern.gszExpResponseNames[0], ";");
			// onset -> number of answers per response
			var oCounts = new SortedDictionary<double, int[]>();
			for (int i = 0; i < oItems.ItemCount; i++)
			{
				string sResponse = Strings.Trim(oItems.get_Item(i, "Response"));
				if (sResponse.Length == 0) continue;
				int lResponse = (int)Conversion.Val(sResponse);
				if (lResponse < 0 || lResponse >= sNames.Length) continue;
				double dOnset = Conversion.Val(oItems.get_Item(i, "ToneOnset"));
				if (!oCounts.ContainsKey(dOnset)) oCounts[dOnset] = new int[sNames.Length];
				oCounts[dOnset][lResponse]++;
			}
			if (oCounts.Count == 0) return "Plot Results: no answered items in the item list.";

			frmPlot oPlot = frmPlot.NewPlot("Tonelag: responses per tone onset", "ToneOnset", "Share of responses (%)");
			double[] dX = oCounts.Keys.ToArray();
			for (int r = 0; r < sNames.Length; r++)
			{
				double[] dY = oCounts.Values.Select(c => 100.0 * c[r] / c.Sum()).ToArray();
				oPlot.AddSeries(sNames[r], dX, dY);
			}
			oPlot.Show();
			return "";
		}
	}
}
