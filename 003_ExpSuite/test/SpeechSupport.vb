Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>
''' Starts the speech test with small sound files: target sentences, two files per masker folder, and an
''' HRTF set "test.sofa" (made with ncgen, Debian package netcdf-bin) whose left ear is 4 times louder
''' at azimuth 90 and the right one at -90.
''' </summary>
Friend Module SpeechSupport
    Private mszData As String

    ''' <summary>Starts the program with experiment type lType (applied as Settings' OK does); its data directories point at the test's files.</summary>
    Friend Sub Start(ByVal lType As Integer)
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        If mszData Is Nothing Then mszData = MakeData()
        INISettings.glExpType = lType
        INISettings.gStimOutput = STIM.GENMODE.genAcoustical
        EventsSettings.OnSet()
        DataDirectory.Path(DataDirectory.IndexOf("Sound Files Target")) = IO.Path.Combine(mszData, "target")
        DataDirectory.Path(DataDirectory.IndexOf("Sound Files Masker")) = mszData
        DataDirectory.Path(DataDirectory.IndexOf("HRTF Files")) = mszData
        INISettings.gvarExp(7).varValue = New String() {"test.sofa"}
    End Sub

    ''' <summary>
    ''' Starts type lType with a list of two items (maskers male and quiet, words szCondition tested, output
    ''' device lOutput with the strategy "Clinical"), the output server stand-in, no pauses, maskers without offset and calibrated channels.
    ''' </summary>
    Friend Sub NewList(ByVal lType As Integer, Optional ByVal szCondition As String = "2 3 4 5", Optional ByVal lOutput As STIM.GENMODE = STIM.GENMODE.genAcoustical)
        Start(lType)
        INISettings.gStimOutput = lOutput
        INISettings.gvarExp(9).varValue = {"Clinical"}
        INISettings.gvarExp(2).varValue = {"male", "quiet"}
        INISettings.gvarExp(3).varValue = {"14"}
        INISettings.gvarExp(4).varValue = {"-90"}
        INISettings.gvarExp(5).varValue = {"16"}
        INISettings.gvarExp(8).varValue = {szCondition}
        Assert.AreEqual(0, Events.OnCreateItemList())
        INISettings.gconstExp(3).varValue = "0"
        INISettings.gconstExp(5).varValue = "0"
        INISettings.gfreqParL = {New FreqParameter}
        INISettings.gfreqParR = {New FreqParameter}
        StartOutputServer()
        INISettings.glPreStimBreak = 0
        INISettings.glPreStimVisu = 0
        INISettings.glPostStimVisu = 0
        INISettings.glInterStimBreak = 0
    End Sub

    ''' <summary>A 50-ms noise at a quarter of full scale, 48 kHz.</summary>
    Friend Function Noise() As Double()
        Dim rnd As New Random(1)
        Return Enumerable.Range(0, 2400).Select(Function(lX) rnd.NextDouble() * 0.5 - 0.25).ToArray()
    End Function

    Private Function MakeData() As String
        Dim szDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuiteTest", "speech" & Guid.NewGuid().ToString("N"))
        For Each szFile As String In {"target/01092.wav", "target/03456.wav", "target/notes.wav", "male/a.wav", "male/b.wav", "female/a.wav", "female/b.wav", "male_high_f0/a.wav", "male_high_f0/b.wav", "noise/a.wav", "noise/b.wav"}
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(szDir, szFile)))
            STIM.WriteWav(IO.Path.Combine(szDir, szFile), Noise(), 48000)
        Next
        IO.File.WriteAllText(IO.Path.Combine(szDir, "t.cdl"), "netcdf t { dimensions: I=1; C=3; R=2; E=1; N=4; M=2;" &
            "variables: double ListenerPosition(I,C); ListenerPosition:Type=""cartesian""; ListenerPosition:Units=""metre"";" &
            "double ListenerUp(I,C); double ListenerView(I,C); ListenerView:Type=""cartesian""; ListenerView:Units=""metre"";" &
            "double ReceiverPosition(R,C,I); ReceiverPosition:Type=""cartesian""; ReceiverPosition:Units=""metre"";" &
            "double SourcePosition(M,C); SourcePosition:Type=""spherical""; SourcePosition:Units=""degree, degree, metre"";" &
            "double EmitterPosition(E,C,I); EmitterPosition:Type=""cartesian""; EmitterPosition:Units=""metre"";" &
            "double Data.IR(M,R,N); double Data.SamplingRate(I); Data.SamplingRate:Units=""hertz""; double Data.Delay(I,R);" &
            ":Conventions=""SOFA""; :Version=""1.0""; :SOFAConventions=""SimpleFreeFieldHRIR""; :SOFAConventionsVersion=""1.0"";" &
            ":APIName=""t""; :APIVersion=""1""; :AuthorContact=""""; :Organization=""""; :License=""""; :DataType=""FIR"";" &
            ":RoomType=""free field""; :DateCreated=""""; :DateModified=""""; :Title="""";" &
            "data: ListenerPosition=0,0,0; ListenerUp=0,0,1; ListenerView=1,0,0; ReceiverPosition=0,0.09,0,0,-0.09,0;" &
            "SourcePosition=90,0,1,-90,0,1; EmitterPosition=0,0,0; Data.IR=1,0,0,0,0.25,0,0,0,0.25,0,0,0,1,0,0,0;" &
            "Data.SamplingRate=48000; Data.Delay=0,0; }")
        Dim p As Process = Process.Start(New ProcessStartInfo("ncgen", "-k nc4 -o test.sofa t.cdl") With {.WorkingDirectory = szDir, .UseShellExecute = False})
        p.WaitForExit()
        Assert.AreEqual(0, p.ExitCode, "ncgen")
        Return szDir
    End Function

    ''' <summary>Root mean square of a signal.</summary>
    Friend Function Rms(ByVal adX() As Double) As Double
        Return Math.Sqrt(adX.Average(Function(dX) dX * dX))
    End Function
End Module
