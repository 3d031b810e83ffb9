/*
 * Settings-form callbacks that the experiment's OnLoad registers. OnLoad hides the THR, MCL,
 * PhDur, bandwidth, center-frequency and SPL-offset controls and relabels the PhDur caption, and
 * OnSet copies INISettings.glExpType into mlExpType.
 */
using System.Windows.Forms;
using ExpSuite.My;

namespace ExpSuite
{
	static class EventsSettings
	{
		public static void OnLoad()
		{
			frmSettings oForm = MyProject.Forms.frmSettings;
			oForm.lblTHR.Visible = false;
			oForm.lblMCL.Visible = false;
			oForm.txtPhDurL.Visible = false;
			oForm.txtPhDurR.Visible = false;
			oForm.lblPhDur.Text = "PhDur not used";
			oForm.lblPhDurQuantized.Visible = false;
			oForm.lblSignal.Visible = false;
			oForm.lblPhDurL.Visible = false;
			oForm.lblPhDurR.Visible = false;
			oForm.txtTHRL.Visible = false;
			oForm.txtTHRR.Visible = false;
			oForm.txtMCLL.Visible = false;
			oForm.txtMCLR.Visible = false;

			oForm.lblBandwidth.Visible = false;
			oForm.txtBandwidthL.Visible = false;
			oForm.txtBandwidthR.Visible = false;
			oForm.lblCenterFreq.Visible = false;
			oForm.txtCenterFreqL.Visible = false;
			oForm.txtCenterFreqR.Visible = false;
			oForm.lblSPLOffset.Visible = false;
			oForm.txtSPLOffsetL.Visible = false;
			oForm.txtSPLOffsetR.Visible = false;
		}

		/// <summary>
		/// Set only by OnSet; starts at 0.
		/// </summary>
		private static int mlExpType = 0;
		public static void OnChange()
		{

		}

		public static void OnExpTypeChange(int lOld, int lNew)
		{

			// Returns early when the type is unchanged; nothing else follows.
			if (lOld == lNew) return;

		}

		public static void OnSet()
		{
			mlExpType = INISettings.glExpType;
		}
	}
}
