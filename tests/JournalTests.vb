' Runs the built journal on copies of stubs/db and reads its log and the part files it saved.
Public Module Journal
    ''' <summary>
    ''' Every file NewDb copies gets this write time, so Written can tell a file the journal saved
    ''' from one it only read: a save stamps the current time, which is later.
    ''' </summary>
    Private ReadOnly Before As New DateTime(2000, 1, 1)
    ''' <summary>
    ''' The sample database next to the test assembly; tests only read it and work on copies made by
    ''' NewDb.
    ''' </summary>
    Public ReadOnly Shipped As String = Path.Combine(AppContext.BaseDirectory, "db")

    ''' <summary>A fresh copy of stubs/db whose files all date from before any run.</summary>
    Public Function NewDb() As String
        ' A new GUID for each call gives every copy its own folder, so no two runs share part
        ' files.
        Dim db = Path.Combine(Path.GetTempPath(), "journal-db-" & Guid.NewGuid().ToString("N"))
        For Each file In Directory.GetFiles(Shipped, "*.txt", SearchOption.AllDirectories)
            ' Keeping the path relative to Shipped keeps the <item>/<rev>.txt layout that
            ' Part.FileOf looks up.
            Dim copy = Path.Combine(db, Path.GetRelativePath(Shipped, file))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
            IO.File.SetLastWriteTime(copy, Before)
        Next
        Return db
    End Function

    Public Function PartFile(ByVal db As String, ByVal item As String) As String
        ' Item "160" gives <db>/2240_4XX_003_160/00.txt, the file of part @DB/2240_4XX_003_160/00.
        Return Path.Combine(db, "2240_4XX_003_" & item, "00.txt")
    End Function

    Public Function Lines(ByVal db As String, ByVal item As String) As String()
        Return IO.File.ReadAllLines(PartFile(db, item))
    End Function

    Public Function Written(ByVal db As String, ByVal item As String) As Boolean
        Return IO.File.GetLastWriteTime(PartFile(db, item)) > Before
    End Function

    ''' <summary>Starts the built journal on the database and returns its log.</summary>
    Public Function Run(ByVal db As String, Optional ByVal lang As String = "en_US.UTF-8") As String
        Dim start As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "VBAJournal.dll")) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.Environment("PDM_DB_DIR") = db
        start.Environment("LANG") = lang
        ' Under POSIX locale rules LC_ALL overrides LANG, so it is removed to let the lang
        ' argument decide the culture the journal runs in.
        start.Environment.Remove("LC_ALL")
        Using journal = Process.Start(start)
            ' Standard error is drained in the background while standard output is read to its
            ' end, so neither pipe can fill up and stall the journal.
            Dim errors = journal.StandardError.ReadToEndAsync()
            Dim log = journal.StandardOutput.ReadToEnd()
            journal.WaitForExit()
            ' A failed run shows both its log and its error output in the assertion message.
            Assert.True(journal.ExitCode = 0, log & errors.Result)
            Return log
        End Using
    End Function

    ''' <summary>Every step has a start, a duration and an end line, in that order, and the
    ''' durations are in seconds with a '.' as decimal point.</summary>
    Public Sub CheckSteps(ByVal log As String)
        ' Group 1 is the kind of line and group 2 the text after ": "; the optional digits take
        ' step numbers such as the 16 in "##PLMPerf16TimeStart".
        Dim steps = Regex.Matches(log, "^##PLMPerf\d*(TimeStart|Duration|TimeEnd)[^:]*: (.+)$", RegexOptions.Multiline)
        ' Joining the kinds in log order checks both the count of 21 steps and that no step's
        ' lines fall between another step's start and end.
        Assert.Equal(String.Concat(Enumerable.Repeat("TimeStart Duration TimeEnd ", 21)),
                     String.Concat(steps.Select(Function(m) m.Groups(1).Value & " ")))
        For Each duration In steps.Where(Function(m) m.Groups(1).Value = "Duration")
            ' Accepts "0.0123 sec" or "1E-05 sec" but not "0,0123 sec", the form a German culture
            ' would give.
            Assert.Matches("^\d+(\.\d+)?(E-\d+)? sec$", duration.Groups(2).Value)
        Next
    End Sub
End Module

''' <summary>Two runs on one copy of the sample database: the first switches every value, the
''' second switches it back.</summary>
Public Class SampleRuns
    ''' <summary>
    ''' Field initializers run before the constructor body, so Db exists when New runs the journal.
    ''' </summary>
    Public ReadOnly Db As String = NewDb()
    Public ReadOnly Log As String
    Public ReadOnly First, Second As Dictionary(Of String, String())
    Public ReadOnly Written As Dictionary(Of String, Boolean)

    ''' <summary>
    ''' xUnit builds this fixture once for all JournalTests, so both runs happen once and every test
    ''' reads their shared results.
    ''' </summary>
    Public Sub New()
        Log = Run(Db)
        First = Saved()
        ' Taken before the second run, which would stamp every file it saves again.
        Written = First.Keys.ToDictionary(Function(item) item, Function(item) Journal.Written(Db, item))
        Run(Db)
        Second = Saved()
    End Sub

    Private Function Saved() As Dictionary(Of String, String())
        ' Reads the current lines of these seven part files, keyed by item.
        Return {"999", "990", "980", "160", "100", "200", "921"}.ToDictionary(Function(item) item, Function(item) Lines(Db, item))
    End Function
End Class

Public Class JournalTests
    Implements IClassFixture(Of SampleRuns)

    Private ReadOnly runs As SampleRuns

    Public Sub New(ByVal runs As SampleRuns)
        Me.runs = runs
    End Sub

    <Fact>
    Public Sub OpensTheTopAssemblyAndLogsItsLoad()
        ' The start line carries no step number, unlike the duration and end lines, which are
        ' numbered 1.
        For Each line In {"##PLMPerfTimeStartLoad_2240_4XX_003_999/00: ",
                          "##PLMPerfLoadTopLevelAP_2240_4XX_003_999/00: 2240_4XX_003_999/00",
                          "##PLMPerf1DurationLoadTopLevelAP_2240_4XX_003_999/00: ",
                          "##PLMPerf1TimeEndLoadTopLevelAP_2240_4XX_003_999/00: "}
            Assert.Contains(line, runs.Log)
        Next
    End Sub

    ' 160 sits three levels down, below 100, where only the recursion finds it; 980 is left with
    ' no components, so its redisplay has no root component.
    <Fact>
    Public Sub LoadsTheStructureAtEveryDepth_AndLeavesAPartWithNoComponents()
        Dim db = NewDb()
        ' An empty file reads as a part with no components and no expressions.
        IO.File.WriteAllLines(PartFile(db, "980"), Array.Empty(Of String)())
        IO.File.AppendAllLines(PartFile(db, "100"), {"component @DB/2240_4XX_003_160/00"})
        Dim log = Run(db)
        Assert.Contains("##PLMPerf18TimeEndSaveCloseAllParts: ", log)
        Assert.Contains("ALP1_160_ScrewPos_X1=135", Lines(db, "160"))
        ' The file stays empty because saving writes only component and expression lines.
        Assert.Empty(Lines(db, "980"))
    End Sub

    <Fact>
    Public Sub SwitchesTheDisplayToEachSubassembly()
        ' Each entry gives a step's number, name and part; Replace turns its TimeStart line into
        ' the Duration and TimeEnd ones.
        For Each switch In {"2TimeStartOpenSubAP1_2240_4XX_003_990/00", "3TimeStartOpenSubAP2_2240_4XX_003_980/00",
                            "4TimeStartOpenSubAP3_2240_4XX_003_160/00", "7TimeStartOpenSubAP4_2240_4XX_003_100/00",
                            "10TimeStartOpenSubAP5_2240_4XX_003_200/00", "13TimeStartOpenSubAP7_2240_4XX_003_921/00"}
            For Each kind In {"TimeStart", "Duration", "TimeEnd"}
                Assert.Contains("##PLMPerf" & switch.Replace("TimeStart", kind) & ": ", runs.Log)
            Next
        Next
    End Sub

    <Fact>
    Public Sub SwitchesTheScrewSizeGroupAndPosition()
        Assert.Equal({"ALP2_160_ScrewSize=""M5 x 0.8""", "ALP3_160_ThreadDepth=11", "ALP3_160_PilotHoleDepth=14",
                      "ALP3_160_NoThreadLength=2.4", "ALP3_160_ScrewID=""16002806-0000045""", "ALP3_160_CounterDiameter=10",
                      "ALP3_160_CounterHoleDiameter=5.5", "ALP1_160_ScrewPos_X1=135"}, runs.First("160"))
        ' The second run gives back the shipped lines in their order, since a part is saved with
        ' its expressions in the order they were read.
        Assert.Equal(Lines(Shipped, "160"), runs.Second("160"))
    End Sub

    <Fact>
    Public Sub SwitchesGdimAndCapturedNeck()
        Assert.Equal({"ALP2_100_G_dim=1.7", "ALP2_100_CapturedNeck=""Yes"""}, runs.First("100"))
        Assert.Equal({"ALP2_100_G_dim=1.9", "ALP2_100_CapturedNeck=""No"""}, runs.Second("100"))
    End Sub

    <Fact>
    Public Sub SwitchesSize52()
        Assert.Equal({"Size_52=16"}, runs.First("200"))
        Assert.Equal({"Size_52=12"}, runs.Second("200"))
    End Sub

    <Fact>
    Public Sub SwitchesWeldShapeBase()
        ' The value is written with four decimals in both directions.
        Assert.Equal({"ALP2_921_WeldShapeBase_F=2.2000"}, runs.First("921"))
        Assert.Equal({"ALP2_921_WeldShapeBase_F=2.2500"}, runs.Second("921"))
    End Sub

    <Fact>
    Public Sub RedisplaysAndSaves980And990()
        For Each item In {"980", "990"}
            For Each line In {"16TimeStartSwitchAndUpdate_", "16DurationSwitchAndUpdate_", "16TimeEndSwitchAndUpdate_",
                              "17TimeStartSave_", "17DurationSave_", "17TimeEndSave_"}
                Assert.Contains("##PLMPerf" & line & "2240_4XX_003_" & item & ": ", runs.Log)
            Next
            Assert.True(runs.Written(item), item)
            ' The file is saved, yet its lines come out as shipped, so saving does not alter the
            ' text of a part that nothing switched.
            Assert.Equal(Lines(Shipped, item), runs.First(item))
        Next
    End Sub

    ' Any text other than the exact one tested for takes the Else branch.
    <Fact>
    Public Sub ElseBranchesTakeEveryOtherText()
        Dim db = NewDb()
        ' Each replacement turns a text the journal tests for into another: a different screw
        ' size, 130 written as 130.0, and the thread depth that belongs to another size.
        IO.File.WriteAllLines(PartFile(db, "160"), Lines(db, "160").Select(
            Function(line) line.Replace("M6 x 1.0", "M8 x 1.25").Replace("X1=130", "X1=130.0").Replace("ThreadDepth=13", "ThreadDepth=11")))
        ' 2.25 equals 2.2500 as a number but not as text, so it takes the Else branch.
        IO.File.WriteAllLines(PartFile(db, "921"), {"ALP2_921_WeldShapeBase_F=2.25"})
        Run(db)
        ' The Else branches write the shipped texts back, so the file ends up exactly as shipped.
        Assert.Equal(Lines(Shipped, "160"), Lines(db, "160"))
        Assert.Equal({"ALP2_921_WeldShapeBase_F=2.2500"}, Lines(db, "921"))
    End Sub

    <Theory>
    <InlineData("en_US.UTF-8")>
    <InlineData("de_DE.UTF-8")>
    Public Sub LogsEveryStepWithDurationsInSeconds(ByVal lang As String)
        ' Under de_DE a duration formatted by the current culture would carry a comma, which
        ' CheckSteps rejects.
        CheckSteps(Run(NewDb(), lang))
    End Sub
End Class

''' <summary>The log, with the clock's time at each line written to it.</summary>
Public Class TimedLog
    Inherits StringWriter
    Public ReadOnly Entries As New List(Of (Line As String, Time As Long))

    Public Overrides Sub WriteLine(ByVal value As String)
        ' The timestamp is taken as the line arrives, so each entry's time is when the journal
        ' wrote it.
        Entries.Add((value, Stopwatch.GetTimestamp()))
        MyBase.WriteLine(value)
    End Sub
End Class

Public Class InSessionTests
    ' Runs the journal inside this process, as the CAD system's journal runner does, so that the
    ' session can be read afterwards.
    Private Shared Sub RunInSession(ByVal db As String, ByVal log As TextWriter)
        ' Part.FileOf reads this variable on each lookup; setting it here changes it for the whole
        ' test process.
        Environment.SetEnvironmentVariable("PDM_DB_DIR", db)
        Dim standardOutput = Console.Out
        ' LogFile writes through Console.WriteLine, so redirecting Console.Out captures the
        ' journal's log.
        Console.SetOut(log)
        Try
            ' The journal's Main is found by its assembly-qualified type name and invoked as a
            ' shared method with an empty argument array.
            Type.GetType("VBA_Journal.NXJournal, VBAJournal").GetMethod("Main").Invoke(Nothing, {Array.Empty(Of String)()})
        Finally
            ' Restored in Finally, so a journal that throws does not leave later tests writing
            ' into this log.
            Console.SetOut(standardOutput)
        End Try
    End Sub

    <Fact>
    Public Sub SavesTheTopAssemblyAndClosesEveryPart()
        Dim db = NewDb()
        Dim log As New StringWriter
        RunInSession(db, log)
        For Each kind In {"TimeStart", "Duration", "TimeEnd"}
            Assert.Contains("##PLMPerf18" & kind & "SaveCloseAllParts: ", log.ToString())
        Next
        Assert.True(Written(db, "999"))
        ' GetSession returns one shared session, so after the in-process run it still holds the
        ' state the journal left.
        Dim parts = NXOpen.Session.GetSession().Parts
        Assert.Null(parts.Display)
        Assert.Null(parts.Work)
        ' CloseAll emptied the parts the session knows, and FindObject throws for any part it does
        ' not know as loaded.
        Assert.ThrowsAny(Of Exception)(Function() parts.FindObject("@DB/2240_4XX_003_999/00"))
    End Sub

    ' A step's duration is its own time: no more than passed from its start line to its
    ' duration line.
    <Fact>
    Public Sub EachDurationIsTheStepsOwnTime()
        Dim log As New TimedLog
        RunInSession(NewDb(), log)
        Dim start = 0L
        For Each entry In log.Entries
            Dim duration = Regex.Match(entry.Line, "^##PLMPerf\d*Duration[^:]*: (\S+) sec$")
            ' Each start line resets start; CheckSteps shows steps never interleave, so the latest
            ' start belongs to the duration line that follows.
            If Regex.IsMatch(entry.Line, "^##PLMPerf\d*TimeStart") Then
                start = entry.Time
            ElseIf duration.Success Then
                ' Ticks divided by Stopwatch.Frequency give seconds: a start at tick 1,000,000 and
                ' a duration line at 3,000,000, with a frequency of 1,000,000,000, allow at most
                ' 0.002 sec. The invariant culture reads the '.' the log uses.
                Assert.True(Double.Parse(duration.Groups(1).Value, Globalization.CultureInfo.InvariantCulture) <=
                            (entry.Time - start) / Stopwatch.Frequency, entry.Line)
            End If
        Next
    End Sub
End Class
