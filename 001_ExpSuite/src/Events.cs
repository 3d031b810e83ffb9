/*
 * Experiment event handlers for a two-choice tone-in-noise task. OnLoad registers experiment type
 * 0, its item-list columns, placeholder constants and variables, signal defaults and settings-form
 * callbacks, and the other handlers read that shared state from FWintern and INISettings.
 * OnExpShow sets up the response window from the per-type arrays. OnStartExperiment then walks the
 * item list from a given row, playing each stimulus file, optionally sending a trigger byte over a
 * serial port, and writing the response and its time back into the item. OnStimulateSelected plays
 * one item without collecting a response, and OnStimulateAll repeats it for every row.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using System.IO.Ports;
using ExpSuite.My;

namespace ExpSuite
{
	static class Events
	{
		/// <summary>
		/// Fills slot 0 of the per-type arrays that OnExpShow and OnStartExperiment later read by
		/// experiment type.
		/// </summary>
		public static void OnLoad()
		{
			int lExp_type = 0;

			FWintern.gszExpTypeNames[lExp_type] = "Tonelag Effect";
			// Two response alternatives: OnExpShow sizes its button and key arrays from this
			// value, so each of the two response names below gets one slot.
			FWintern.glExpAFC[lExp_type] = 2;
			FWintern.glExpIFC[lExp_type] = 1;
			FWintern.glExpMode[lExp_type] = 0;
			FWintern.gszExpRequestText[lExp_type] = "Ist der Ton im Rauschen oder außerhalb?";
			FWintern.gszExpResponseNames[lExp_type] = "innerhalb;außerhalb";

			// Path 0 of the data directory is the root that every stimulus path built in this
			// class starts from.
			FWintern.DataDirectory.AddDir("WAV Files", "P:\\Temp\\Tonelag");

			clsItemList oItems = FWintern.ItemList;
			// Reset runs before the columns are added. The run methods later read Directory,
			// Stimulus and Trigger by name and write Duration, Response and ResponseTime.
			oItems.Reset();
			oItems.AddCol("Index", clsItemList.ItemListFlags.ifInteger);
			oItems.AddCol("Stimulus", clsItemList.ItemListFlags.ifFileName);
			oItems.AddCol("Directory", clsItemList.ItemListFlags.ifDirectory);
			oItems.AddCol("Order", clsItemList.ItemListFlags.ifNumeric);
			oItems.AddCol("ToneOnset", clsItemList.ItemListFlags.ifNumeric);
			oItems.AddCol("NoiseDuration", clsItemList.ItemListFlags.ifNumeric);
			oItems.AddCol("Response", clsItemList.ItemListFlags.ifInteger);
			oItems.AddCol("ResponseTime", clsItemList.ItemListFlags.ifInteger);
			oItems.AddCol("Duration", clsItemList.ItemListFlags.ifInteger);
			oItems.AddCol("Trigger", clsItemList.ItemListFlags.ifInteger);
			oItems.AddCol("Description", clsItemList.ItemListFlags.ifString);

			//Defines Experiment Constants (can be changed by Exp Editor etc.)

			INISettings.gconstExp = new FWintern.ExpConstant[1];
			// A single hidden placeholder, so the constant list holds exactly one entry.
			INISettings.gconstExp[0].szName = "not used";
			INISettings.gconstExp[0].szDescription = "not used";
			INISettings.gconstExp[0].Flags = FWintern.VariableFlags.vfHidden;

			//Defines Experiment Variables (can be changed at experiment runtime i.e.)
			INISettings.gvarExp = new FWintern.ExpVariable[1];
			INISettings.gvarExp[0].szName = "not used";
			INISettings.gvarExp[0].szDescription = "not used";
			INISettings.gvarExp[0].Flags = FWintern.VariableFlags.vfDisabled;
            

			//Set defaults for signal processing parameters
			INISettings.SignalDefault(0, -18, 30, 25, 125);
			// The same defaults are applied to both channels, indices 0 and 1.
			INISettings.SignalDefault(1, -18, 30, 25, 125);

			MyProject.Forms.frmMain.SetResultList("Plot Results");
			// The settings form calls back into EventsSettings when values are set, when it loads
			// and when the experiment type changes.
			MyProject.Forms.frmSettings.SetOnSetCallback(EventsSettings.OnSet);
			MyProject.Forms.frmSettings.SetOnLoadCallback(EventsSettings.OnLoad);
			MyProject.Forms.frmSettings.SetOnExpTypeCallback(EventsSettings.OnExpTypeChange);
		}

		/////////////////////////////////
		//// EXPERIMENTS
		/////////////////////////////////
		public static void OnExpShow(ref int lType, ref Proc.RECT rectPos, ref frmExp.EXPFLAGS lFlags)
		{
			string sRespNames;
			string[] sButtonNames;
			int[] lButtons;
			int[] lKeys;

			// Init returns an empty string on success; any other text is shown as a critical
			// message and the window is not shown.
			string sError = MyProject.Forms.frmExp.Init(FWintern.glExpMode[lType], FWintern.glExpAFC[lType], FWintern.glExpIFC[lType], lFlags);
			if (Strings.Len(sError) != 0)
			{
				Interaction.MsgBox(sError, MsgBoxStyle.Critical);
				return;
			}

			sRespNames = FWintern.gszExpResponseNames[lType];
			// With the two names from OnLoad this yields a two-element array.
			sButtonNames = Strings.Split(sRespNames, ";");
			MyProject.Forms.frmExp.SetResponseNames(sButtonNames);

			//set responses (buttons and keys)
			lButtons = new int[FWintern.glExpAFC[lType]];
			switch (lType)
			{
				case 0: //TONELAG
					lButtons[0] = 12;  //1
					lButtons[1] = 11;  //2
					MyProject.Forms.frmExp.SetResponseButtons(lButtons, 6, 6);
					break;

				default:
					break;
			}

			lKeys = new int[FWintern.glExpAFC[lType]];
			switch (lType)
			{
				case 0:
				case 1:
					lKeys[0] = (int)Keys.I;
					lKeys[1] = (int)Keys.O;
					MyProject.Forms.frmExp.SetResponseKeys(lKeys, (int)Keys.Space, (int)Keys.Space);
					break;
				default:
					break;
			}


			MyProject.Forms.frmExp.SetRequestText(FWintern.gszExpRequestText[INISettings.glExpType], Color.Black);
			MyProject.Forms.frmExp.Show();
			// Position and size are applied after Show.
			MyProject.Forms.frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height);
		}

		public static int OnCreateItemList()
		{
            Interaction.MsgBox("Not implemented yet. Please generate your item list in Matlab.", MsgBoxStyle.Information, "Tonelag");

			return 0;
		}

		/// <summary>
		/// Plays row lRow on both channels without collecting a response. Returns the file path in
		/// szLeft and szRight and the wait timeout in lTO, plus an empty string on success or
		/// cancel, or a message prefixed with 'Stimulate Selected Item: '.
		/// </summary>
		public static string OnStimulateSelected(ref int lRow, ref int lTO, ref string szLeft, ref string szRight)
		{
			long lWaitTimer = 0;
			string sError = null;

			// All channels are muted first; the cleanup after the block mutes them again.
			Output.Send("/DAC/SetVol/*", 0);
                   
			clsItemList oItems = FWintern.ItemList;

			// Single-pass block: each break skips the remaining steps and falls through to the
			// stop-and-mute cleanup after it.
			do
			{
				// Only the Directory-plus-Stimulus part has doubled backslashes collapsed. For
				// example, Directory 'set1\' and Stimulus 'a.wav' give 'set1\\a.wav', which is
				// reduced to 'set1\a.wav' before the data-directory root is prepended.
				szLeft = FWintern.DataDirectory.get_Path(0) + "\\" + Strings.Replace(Strings.Trim(oItems.get_Item(lRow, "Directory")) + "\\" + Strings.Trim(oItems.get_Item(lRow, "Stimulus")), "\\\\", "\\");
				szRight = szLeft;
				// FileSystem.Dir returns an empty string when no file matches, which ends the
				// block with an error.
				if (Strings.Len(FileSystem.Dir(szLeft, FileAttribute.Normal)) <= 0)
				{
					sError = "File: " + szLeft + " does not exist!";
					break;
				}

				Application.DoEvents();
				if (FWintern.gblnCancel) break;

				if (INISettings.gfreqParL == null)
				{
					sError = "Please define Amplitude for left channel in Settings / Signal tab.";
					break;
				}
				// The volume sent is the amplitude plus 100, so an amplitude of -20 dB FS is sent
				// as 80.
				Output.Send("/DAC/SetVol/0", INISettings.gfreqParL[0].sAmp + 100d);
				MyProject.Forms.frmMain.SetStatus("Amp: L: " + Proc.TStr(INISettings.gfreqParL[0].sAmp) + " dB FS");

				if (INISettings.gfreqParR == null)
				{
					sError = "Please define Amplitude for right channel in Settings / Signal tab.";
					break;
				}
				Output.Send("/DAC/SetVol/1", INISettings.gfreqParR[0].sAmp + 100d);
				MyProject.Forms.frmMain.SetStatus("Amp: R: " + Proc.TStr(INISettings.gfreqParR[0].sAmp) + " dB FS");

				//Add duration
				MyProject.Forms.frmMain.SetStatus("Starting Stimulation: " + szLeft);
				int lSend = 0;
				// lSend is passed by reference, so it is reset to 0 before the second call to give
				// both calls the same input.
				oItems.set_Item(lRow, "Duration", Proc.TStr(Output.GetStimulusDuration(szLeft, ref lSend)));
				lSend = 0;
				// Timeout is the stimulus duration plus 2000, so a duration of 1500 gives 3500.
				lTO = Output.GetStimulusDuration(szLeft, ref lSend) + 2000;

				Application.DoEvents();
				FWintern.WaitHP(ref lWaitTimer, 0); //reset timer
				FWintern.WaitHP(ref lWaitTimer, 35);
				Application.DoEvents();
				sError = Output.LoadStimulationFile(szLeft, szRight, 0, 0);
				if (Strings.Len(sError) != 0) break;

				if (FWintern.gblnCancel)
				{
					MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
					break;
				}

				int lTrigger;
				// Val returns 0 for empty or non-numeric text, so such rows send no trigger; only
				// values 1 to 255 fit the single trigger byte, and checked makes values beyond the
				// int range throw.
				lTrigger = checked((int)Math.Round(Conversion.Val(oItems.get_Item(lRow, "TRIGGER"))));
				if (lTrigger > 0 && lTrigger < 256) {
					Output.SendToTriggerbox(lTrigger);
				}

				sError = Output.StartStimulation(false);
				if (Strings.Len(sError) != 0) break;

				MyProject.Forms.frmMain.SetStatus("Stimulation in process - Please wait...");
				sError = Output.WaitForReady(lTO, 0);
				if (Strings.Len(sError) != 0) break;

				if (FWintern.gblnCancel)
				{
					MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
					break;
				}
			} while (false);

			// Reached after each break and after a complete pass, so playback is stopped and
			// volumes zeroed in both cases.
			Output.Send("/Play/Stop/*");
			Output.Send("/DAC/SetVol/*", 0);

			if (Strings.Len(sError) == 0) return "";

			MyProject.Forms.frmMain.SetStatus("Stimulate Selected Item: " + sError);
			return "Stimulate Selected Item: " + sError;
		}

        
		/// <summary>
		/// Runs the experiment from row lRow to the end of the item list. Returns an empty string
		/// when finished or cancelled and 'Experiment Error: ' plus a message on failure; the
		/// finally block closes the trigger port on every exit.
		/// </summary>
		public static string OnStartExperiment(ref int lRow)
		{
			long lWaitTimer = 0;
			SerialPort oCOM = null;
			int lTrigger = -1;
			int lStimTO = 2000;
			string sPath;
			string sError;
			int lResponse;
			DateTime dtResponse;
			Stopwatch oStopwatchTotal = new Stopwatch();
			Stopwatch oStopwatchResponse = new Stopwatch();


			sError = "";
			lResponse = -1;
			sPath = "";
			string sCOM = null;
			byte[] bWrite = null;

			try
			{
				// With the trigger channel on, the COM port number comes from the options. A
				// failed open or first write ends the run before any screen is changed.
				if (INISettings.gblnUseTriggerChannel)
				{
					sCOM = "COM" + Proc.TStr(INIOptions.glCOMTrigger);
					try
					{
						oCOM = MyProject.Computer.Ports.OpenSerialPort(sCOM);
						oCOM.Write("\0");
					}
					catch (Exception)
					{
						sError = "Cannot connect to trigger port: " + sCOM + "\r\n\r\nPlease fix the COM port in Options, or disable the trigger channel in Settings -> Audio.";
						return "Experiment Error: " + sError;
					}
					// One-byte buffer reused for every trigger code and for the 0 byte written
					// after it.
					bWrite = new byte[1];
				}

				Stopwatch oStopwatch;

				clsItemList oItems = FWintern.ItemList;
				oItems.ItemIndex = lRow;

				MyProject.Forms.frmExp.lblProgressText.Visible = false;
				MyProject.Forms.frmExp.Mode5TrackBar.Visible = false;
				MyProject.Forms.frmExp.SetRequestText(FWintern.gszExpRequestText[INISettings.glExpType], Color.Black);

				MyProject.Forms.frmExp.ShowBlankScreen(INISettings.gblnExpOnTop);
				MyProject.Forms.frmExp.DisableResponse();
				MyProject.Forms.frmExp.ShowStartScreen();
				string sProgress = "";
				MyProject.Forms.frmExp.SetProgress(0, ref sProgress);
				MyProject.Forms.frmMain.SetProgressbar(0);

				// The start code is constant 5 where one is defined; Tonelag defines none and sends no start code.
				if (INISettings.gblnUseTriggerChannel && INISettings.gconstExp.Length > 5)
				{
					lTrigger = checked((int)Math.Round(Conversion.Val(INISettings.gconstExp[5].varValue)));
					if (lTrigger > 0 && lTrigger < 256)
					{
						oStopwatch = new Stopwatch();
						oStopwatch.Start();
						bWrite[0] = Convert.ToByte(lTrigger);
						oCOM.Write(bWrite, 0, 1);
						MyProject.Forms.frmMain.SetStatus("Opened COM port (Trigger Box) after " + Proc.TStr(Math.Round(oStopwatch.Elapsed.TotalMilliseconds)) + "ms");
						bWrite[0] = Convert.ToByte(0);
						oCOM.Write(bWrite, 0, 1);
					}
				}


				oItems.SetOptimalColWidth();

				MyProject.Forms.frmMain.SetStatus("Waiting for subject...");
				MyProject.Forms.frmExp.EnableResponse(false);
				lResponse = -1;

				// Any response other than start (space) and abort is ignored until one of these
				// arrives or the run is cancelled.
				while (!(lResponse == (int)frmExp.MButton.Istart || lResponse == (int)frmExp.MButton.Icancel || FWintern.gblnCancel)) //wait for space-key response
				{
					dtResponse = DateTime.MinValue;
					// dtResponse is reset each pass; GetResponse is polled while DoEvents keeps
					// the window responsive.
					MyProject.Forms.frmExp.GetResponse(ref lResponse, ref dtResponse);
					Application.DoEvents();
				}

				MyProject.Forms.frmExp.DisableResponse();
				// Cancelling at the start screen returns an empty string, so the caller sees no
				// error.
				if (FWintern.gblnCancel || lResponse == (int)frmExp.MButton.Icancel) return "";

				if (INISettings.gfreqParL == null)
				{
					sError = "Please define Amplitude for left channel in Settings / Signal tab.";
					return "Experiment Error: " + sError;
				}

				// Amplitudes are set once for the whole run, as amplitude plus 100, and not per
				// item.
				Output.Send("/DAC/SetVol/0", INISettings.gfreqParL[0].sAmp + 100d);
				MyProject.Forms.frmMain.SetStatus("Amp: L: " + Proc.TStr(INISettings.gfreqParL[0].sAmp) + " dB FS");

				if (INISettings.gfreqParR == null)
				{
					sError = "Please define Amplitude for right channel in Settings / Signal tab.";
					return "Experiment Error: " + sError;
				}

				Output.Send("/DAC/SetVol/1", INISettings.gfreqParR[0].sAmp + 100d);
				MyProject.Forms.frmMain.SetStatus("Amp: R: " + Proc.TStr(INISettings.gfreqParR[0].sAmp) + " dB FS");

				MyProject.Forms.frmMain.SetStatus("Experiment started... (avoiding latency-threating status updates from now)");

				MyProject.Forms.frmExp.ShowStimScreen((int)frmExp.MButton.Istart, 0);

				MyProject.Forms.frmMain.SetOutputStatus(0, 1);
				MyProject.Forms.frmMain.SetOutputStatus(1, 1);

				do //Item loop
				{
					//wait for user-dependent start of sequence (space key by default)
					if (oItems.ItemIndex != lRow)
					{ //the first space key is handled outside the loop
						lResponse = -1;
						// For every later item, the subject must press next (Inext) before the
						// item plays; start presses are ignored here.
						do
						{
							Application.DoEvents();
							dtResponse = DateTime.MinValue;
							MyProject.Forms.frmExp.GetResponse(ref lResponse, ref dtResponse);
						} while (!(lResponse == (int)frmExp.MButton.Inext || lResponse == (int)frmExp.MButton.Icancel || FWintern.gblnCancel));
						MyProject.Forms.frmExp.DisableResponse();

						if (FWintern.gblnCancel) return "";
						if (lResponse == (int)frmExp.MButton.Icancel) return "";
					}

					// Repeated here so the first item, which skips the wait above, is also
					// checked.
					if (FWintern.gblnCancel) return "";
					if (lResponse == (int)frmExp.MButton.Icancel) return "";

					// Response fields are cleared before playing, so an item interrupted by
					// cancellation keeps them empty.
					oItems.set_Item(oItems.ItemIndex, "RESPONSE", "");
					oItems.set_Item(oItems.ItemIndex, "RESPONSETIME", "");

					sPath = FWintern.DataDirectory.get_Path(0) + "\\" + Strings.Replace(Strings.Trim(oItems.get_Item(oItems.ItemIndex, "Directory")) + "\\" + Strings.Trim(oItems.get_Item(oItems.ItemIndex, "Stimulus")), "\\\\", "\\");
					if (Strings.Len(FileSystem.Dir(sPath, FileAttribute.Normal)) <= 0)
					{
						sError = "File: " + sPath + " does not exist!";
						return "Experiment Error: " + sError;
					}

					Application.DoEvents();
					if (FWintern.gblnCancel) return "";

					MyProject.Forms.frmMain.SetStatus("Playing file: " + sPath);

					if (FWintern.gblnCancel) return "";


					//Get duration, load it and send response range timeout
					int lSend = 0;
					oItems.set_Item(oItems.ItemIndex, "Duration", Proc.TStr(Output.GetStimulusDuration(sPath, ref lSend)));
					// The timeout is read back from the Duration column just written, plus 2000.
					lStimTO = checked((int)Math.Round(Conversion.Val(oItems.get_Item(oItems.ItemIndex, "Duration"))) + 2000);
					// The same file feeds both channels.
					sError = Output.LoadStimulationFile(sPath, sPath, 0, 0);
					if (Strings.Len(sError) != 0) return "Experiment Error: " + sError;

					if (FWintern.gblnCancel)
					{
						MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
						return "";
					}

					MyProject.Forms.frmExp.ShowStimScreen((int)frmExp.MButton.Iblank, 0);

					lResponse = -1;


					if (INISettings.gblnUseTriggerChannel)
					{
						lTrigger = checked((int)Math.Round(Conversion.Val(oItems.get_Item(oItems.ItemIndex, "TRIGGER"))));
						// Each trigger is sent as a pulse: the code byte, then a 0 byte.
						if (lTrigger > 0 && lTrigger < 256)
						{
							bWrite[0] = Convert.ToByte(lTrigger);
							oCOM.Write(bWrite, 0, 1);
							MyProject.Forms.frmMain.SetStatus("Item " + Proc.TStr(oItems.ItemIndex + 1) + " - send to Trigger box: " + Proc.TStr(lTrigger));
							bWrite[0] = Convert.ToByte(0);
							oCOM.Write(bWrite, 0, 1);
						}
					}

					MyProject.Forms.frmExp.EnableResponse(false);
					Application.DoEvents();


					// The total stopwatch starts once, at the first item, and keeps running across
					// items.
					if (!oStopwatchTotal.IsRunning) oStopwatchTotal.Start();

					// The timer is reset, then the pre-stimulus break and visual waits run; a true
					// result from WaitHP ends the run with an empty string.
					FWintern.WaitHP(ref lWaitTimer, 0);
					if (FWintern.WaitHP(ref lWaitTimer, INISettings.glPreStimBreak)) return "";

					MyProject.Forms.frmExp.ShowStimScreen(0, 0);
					if (FWintern.WaitHP(ref lWaitTimer, INISettings.glPreStimVisu)) return "";

					sError = Output.StartStimulation(false);
					if (Strings.Len(sError) != 0) return "Experiment Error: " + sError;

					MyProject.Forms.frmMain.SetStatus("Stimulation in process - Please wait...");
					sError = Output.WaitForReady(lStimTO, 0);
					if (Strings.Len(sError) != 0) return "Experiment Error: " + sError;

					if (FWintern.gblnCancel)
					{
						MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
						return ""; //stop this whole sequence
					}

					if (FWintern.WaitHP(ref lWaitTimer, INISettings.glPostStimVisu)) return "";

					MyProject.Forms.frmMain.SetOutputStatus(0, 0);
					MyProject.Forms.frmMain.SetOutputStatus(1, 0);

					MyProject.Forms.frmExp.ShowStimScreen((int)frmExp.MButton.Istart, 0);

					// Response time is measured from here, after the post-stimulus wait and the
					// start screen, not from stimulus onset.
					oStopwatchResponse.Reset();
					oStopwatchResponse.Start();

					lResponse = -1;
					MyProject.Forms.frmExp.EnableResponse(false);
					do //wait for response (and allow for program being shut down etc.)
					{
						Application.DoEvents();
						dtResponse = DateTime.MinValue;
						// Only responses 0 and 1, matching the two response slots, end the wait
						// along with cancel; any other input is ignored.
						MyProject.Forms.frmExp.GetResponse(ref lResponse, ref dtResponse);
					} while (!(lResponse == 0 || lResponse == 1 || lResponse == (int)frmExp.MButton.Icancel || FWintern.gblnCancel));

					MyProject.Forms.frmExp.DisableResponse();
					if (FWintern.gblnCancel || lResponse == (int)frmExp.MButton.Icancel) return ""; //stop immediately if program is shut down

					if (lResponse == 0 || lResponse == 1)
					{
						oItems.set_Item(oItems.ItemIndex, "RESPONSETIME", Proc.TStr(checked((int)Math.Round(oStopwatchResponse.Elapsed.TotalMilliseconds))));
						oItems.set_Item(oItems.ItemIndex, "RESPONSE", Proc.TStr(lResponse));
					}
					oItems.set_ItemStatus(oItems.ItemIndex, "", clsItemList.Status.FinishedOK);

					FWintern.WaitHP(ref lWaitTimer, 0);
					if (INISettings.gblnUseTriggerChannel)
					{
						// A 0 byte is also written after every item, before the inter-stimulus
						// break.
						bWrite[0] = Convert.ToByte(0);
						oCOM.Write(bWrite, 0, 1);
					}

					if (FWintern.WaitHP(ref lWaitTimer, INISettings.glInterStimBreak)) return "";

					if (FWintern.gblnCancel)
					{
						MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
						return ""; //stop this whole sequence
					}

					MyProject.Forms.frmExp.EnableResponse(false);
					// Shows the next-item prompt; the loop then continues until NextItem returns
					// true.
					MyProject.Forms.frmExp.ShowNextScreen("Nächster Ton...", Color.Black, false);
				} while (!oItems.NextItem(-1)); //End complete Item loop

				// Reports the time from the first item's pre-stimulus wait to the end of the last
				// item.
				MyProject.Forms.frmMain.SetStatus("Experiment duration: " + Proc.TStr(Math.Round(oStopwatchTotal.Elapsed.TotalSeconds)) + "s (" + Proc.TStr(Math.Round(oStopwatchTotal.Elapsed.TotalMilliseconds)) + "ms)");
				oItems.SetOptimalColWidth();
				MyProject.Forms.frmMain.SetStatus("Experiment finished.");

				return "";
			}
			finally
			{
				if (INISettings.gblnUseTriggerChannel)
				{
					try
					{
						// Errors from Close are swallowed so they do not propagate out of the
						// method.
						oCOM.Close();
						MyProject.Forms.frmMain.SetStatus("Closed COM port");
					}
					catch (Exception)
					{
					}
				}
			}
		}

		public static void OnSnapshot()
		{
		}

		///////////////////
		//// TDT EVENTS
		///////////////////
		public static void OnConnect()
		{
			// Both channels are marked connected together.
			FWintern.gblnConnectLeft = true;
			FWintern.gblnConnectRight = true;

			// Constants are refreshed only while the settings form is open.
			if (FWintern.gblnSettingsForm) MyProject.Forms.frmSettings.UpdateConstants();
		}

		public static void OnDisconnect()
		{
			if (FWintern.gblnSettingsForm) MyProject.Forms.frmSettings.UpdateConstants();
		}

        public static void OnOutputResponse(ref string szCmd, ref object[] varArgs)
        {
            
                // This event is called for any response received from the OSC server.
                int lNote;
                int lVel;
                string szBaseCmd = null;

                // SeparateCommand puts the base part of szCmd into szBaseCmd; only 'MIDI'
                // responses are inspected.
                OSC.SeparateCommand(ref szCmd, ref szBaseCmd);
                if (szBaseCmd == "MIDI") {
                    // Any other argument count brings up a message box.
                    if (varArgs.Length != 3) {
                        Interaction.MsgBox("MIDI In: 3 parameters expected.");
                    } else {
                        lNote = Conversions.ToInteger(varArgs[1]);   // 0 unused, 1 note number, 2 velocity
                        lVel = Conversions.ToInteger(varArgs[2]);
                    }
                }

		}

		////////////////////////////////
		//// Stimulus Creation Events
		////////////////////////////////

		public static void OnCreateAllStimuli()
		{
			//make sure that all references to stimuli (filenames)
			//are correct (i.e. next/last for syspersyl or other resynthesis!)

			int f;
			string sPath;
			string sError = null;

			clsItemList oItems = FWintern.ItemList;
			// Only checks that each item's stimulus file exists and generates nothing; it stops at
			// the first missing file or on cancel.
			for (f = 0; f <= oItems.ItemCount - 1; f++)
			{
				oItems.ItemIndex = f;
				sPath = FWintern.DataDirectory.get_Path(0) + "\\" + Strings.Replace(Strings.Trim(oItems.get_Item(f, "Directory")) + "\\" + Strings.Trim(oItems.get_Item(f, "Stimulus")), "\\\\", "\\");
				if (Strings.Len(FileSystem.Dir(sPath, FileAttribute.Normal)) <= 0)
				{
					sError = "File: " + sPath + " does not exist!";
					break;
				}

				Application.DoEvents();
				if (FWintern.gblnCancel)
				{
					sError = "Checking for existing stimuli canceled";
					break;
				}

				// Float division gives a percentage: with 4 items the bar reads 25 after the first
				// and 100 after the last.
				MyProject.Forms.frmMain.SetProgressbar(((float)(f + 1) / oItems.ItemCount) * 100);
			}

			// Strings.Len treats the initial null as 0, so an empty item list reports success.
			if (Strings.Len(sError) != 0)
			{
				Interaction.MsgBox(sError, MsgBoxStyle.Critical, "Create All Stimuli");
				return;
			}

			MyProject.Forms.frmMain.SetStatus("All stimuli existing in corresponding subdirectory.");
		}

		////////////////////////////
		//// Misc Events
		////////////////////////////

		public static void OnStimulateAll()
		{
			int f;
			long lWaitTimer = 0;
			int lTO = 0;
			string szLeft = null;
			string szRight = null;
			string sError = null;

			clsItemList oItems = FWintern.ItemList;
			MyProject.Forms.frmMain.SetProgressbar(0);

			for (f = 0; f <= oItems.ItemCount - 1; f++)
			{
				// The inter-stimulus break runs only between items, not before the first.
				if (f != 0)
				{
					FWintern.WaitHP(ref lWaitTimer, 0);
					if (FWintern.WaitHP(ref lWaitTimer, INISettings.glInterStimBreak)) return;
				}

				if (FWintern.gblnCancel)
				{
					MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
					return;
				}

				oItems.ItemIndex = f;

				// Each row goes through OnStimulateSelected; the first error shows a message and
				// ends the loop.
				sError = OnStimulateSelected(ref f, ref lTO, ref szLeft, ref szRight);
				if (Strings.Len(sError) > 0)
				{
					Interaction.MsgBox(sError, MsgBoxStyle.Critical, "Stimulate All");
					return;
				}

				MyProject.Forms.frmMain.SetProgressbar(((float)(f + 1) / oItems.ItemCount) * 100);
				Application.DoEvents();
				if (FWintern.gblnCancel)
				{
					MyProject.Forms.frmMain.SetStatus("Stimulation canceled");
					return;
				}
			}
			MyProject.Forms.frmMain.SetStatus("All items stimulated.");
		}
	}
}
