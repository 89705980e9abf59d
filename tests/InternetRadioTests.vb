Imports System.IO
Imports MediaPortal.Configuration
Imports MediaPortal.GUI.Library
Imports MediaPortal.Profile
Imports Xunit
Imports Radio = InternetRadioPlugin.InternetRadioPlugin

' The host's windows and the browsers are shared by all tests, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' --- Each test has a config folder of its own -----------------------
Public MustInherit Class ConfigFolder
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets a fresh random folder under the temp path, so a settings file written by
    ''' one test never shows up in another.
    ''' </summary>
    Private ReadOnly myFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(myFolder)
        ' Config.Folder is shared state, so from here on every GetFile call, the plug-in's
        ' included, resolves into this test's folder.
        Config.Folder = myFolder
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Deleting recursively also removes the settings file. JobTests overrides this method to
        ' stop browsers before it runs.
        Directory.Delete(myFolder, True)
    End Sub

    ''' <summary>
    ''' A new Settings object on each call costs little, because Settings reads the file on every
    ''' call and SetValue writes it at once. Values stored by a test are therefore what the plug-in
    ''' reads next.
    ''' </summary>
    Protected Function Settings() As Settings
        Return New Settings(Config.GetFile(Config.Dir.Config, "InternetRadio.xml"))
    End Function

    ' --- The records in the file, or written to it ----------------------
    Protected Function Stations() As String()
        ' Reads Radio/Count, then the entries "1" to Count. With no file, Count falls back to 0
        ' and Range(1, 0) yields an empty array; a Count of 2 reads the entries "1" and "2".
        Return Enumerable.Range(1, Settings().GetValueAsInt("Radio", "Count", 0)).Select(Function(i) Settings().GetValue("Radio", CStr(i))).ToArray()
    End Function

    Protected Sub Store(ParamArray Records() As String)
        ' Count goes in first, then the records under the keys 1 to N, which is the layout
        ' Stations reads back.
        Settings().SetValue("Radio", "Count", Records.Length)
        For i As Integer = 1 To Records.Length
            Settings().SetValue("Radio", CStr(i), Records(i - 1))
        Next
    End Sub

End Class

' --- The rules of InternetRadioCommon ------------------------------
Public Class CommonTests
    Inherits ConfigFolder

    ''' <summary>
    ''' Names match in any case: "ROCK" replaces "Rock", and "rock" finds the replaced URL.
    ''' </summary>
    <Fact> Sub AddReplacesTheSameNameInAnyCase()
        Dim myCommon As New Radio.InternetRadioCommon(0)
        myCommon.Add("Rock", "Rock FM", "http://r/")
        myCommon.Add("ROCK", "Rock 2", "http://r2/")
        Assert.Equal(1, myCommon.Count)
        Assert.Equal("http://r2/", myCommon.URL("rock"))
    End Sub

    <Fact> Sub StationsLastFromOneStartToTheNext_ButNotARecordWithoutThreeFields()
        Dim myCommon As New Radio.InternetRadioCommon(0)
        myCommon.Add("Rock", "Rock FM", "http://r/")
        myCommon.Add("Jazz", "Jazz FM", "http://j/")
        myCommon.ConfigSave()
        ' Entry 2 is overwritten with only two fields, so the reload keeps Rock but not this
        ' record.
        Settings().SetValue("Radio", "2", "Jazz|http://j/")
        Dim myLoaded As New Radio.InternetRadioCommon(0)
        Assert.Equal("Rock FM", myLoaded.Title("Rock"))
        Assert.Equal("http://r/", myLoaded.URL("Rock"))
        Assert.Equal("", myLoaded.Name(2))
    End Sub

    <Fact> Sub TextGivesTheTranslationOrTheKey()
        ' A Translate entry supplies the text for its key; a key with no entry comes back
        ' unchanged.
        Settings().SetValue("Translate", "Save", "Sichern")
        Dim myCommon As New Radio.InternetRadioCommon(0)
        Assert.Equal("Sichern", myCommon("Save"))
        Assert.Equal("Delete", myCommon("Delete"))
    End Sub

End Class

' --- The jobs, through the example host ----------------------------
Public Class JobTests
    Inherits ConfigFolder

    ' --- Start the example host on these lines of standard input ------
    Private Sub Host(ParamArray Lines() As String)
        ' The lines, joined with line feeds, become standard input. Main reads until the input
        ' ends, so Host returns once the lines run out. Each call registers new windows under the
        ' same ids, replacing the old ones, while the window manager's history carries over.
        Console.SetIn(New StringReader(String.Join(vbLf, Lines)))
        Example.Host.Main()
    End Sub

    Private Function Window(ByVal ID As Integer) As GUIWindow
        Return GUIWindowManager.GetWindow(ID)
    End Function

    Private Function Listed() As String()
        Return CType(Window(7382).GetControl(21), GUIListControl).Items.Select(Function(i) i.Label).ToArray()
    End Function

    ' --- The browsers running, once as many as expected have started or stopped
    Private Function Browsers(ByVal Count As Integer) As Process()
        ' Polls up to 50 times, 100 ms apart, about five seconds in all. If the count never
        ' matches, it returns whatever is running and the assertion fails.
        For i As Integer = 1 To 50
            If Process.GetProcessesByName("IExplore").Length = Count Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return Process.GetProcessesByName("IExplore")
    End Function

    Private Function CommandLine(ByVal Browser As Process) As String
        ' /proc/<pid>/cmdline separates arguments with NUL characters. Wrapping a URL in
        ' vbNullChar therefore shows that it arrived as one whole argument.
        Return File.ReadAllText("/proc/" & Browser.Id & "/cmdline")
    End Function

    Public Overrides Sub Dispose()
        ' Stops any browser left running, so the next test counts from zero.
        For Each myBrowser As Process In Process.GetProcessesByName("IExplore")
            myBrowser.Kill()
        Next
        MyBase.Dispose()
    End Sub

    <Fact> Sub HomeButton()
        Dim myOut As New StringWriter()
        Console.SetOut(myOut)
        ' With no input lines, Main opens the window, prints it and returns.
        Host()
        Assert.Contains("Home: Internet Radio hover_internetradio.png", myOut.ToString())
        Dim myForm As ISetupForm = Example.Host.Plugin
        Assert.Equal(7382, myForm.GetWindowId())
        Assert.Equal("Alex Sample", myForm.Author())
    End Sub

    <Fact> Sub MainWindowListsTheSavedStations()
        Store("Rock|Rock FM|http://r/", "Jazz|Jazz FM|http://j/")
        Host()
        Assert.Equal({"Rock", "Jazz"}, Listed())
        Assert.Equal(3, CType(Window(7382).GetControl(21), GUIListControl).ItemsPerPage)
    End Sub

    <Fact> Sub PlayStartsTheBrowserOnTheUrlAsOneArgument()
        Store("Rock|Rock FM|http://r/a""b")
        Host("select 1", "click 21")
        ' The quote in the URL reaches the browser as %22, inside a single argument.
        Assert.Contains(vbNullChar & "http://r/a%22b" & vbNullChar, CommandLine(Browsers(1).Single()))
    End Sub

    <Fact> Sub AnotherStationStopsTheFirst_AndOffStopsIt()
        Store("Rock|Rock FM|http://r/", "Jazz|Jazz FM|http://j/")
        ' After a second station starts playing, exactly one browser remains, and it is on the
        ' second URL.
        Host("select 1", "click 21", "select 2", "click 21")
        Assert.EndsWith(vbNullChar & "http://j/" & vbNullChar, CommandLine(Browsers(1).Single()))
        Example.Host.Run("click 11")
        Assert.Empty(Browsers(0))
    End Sub

    <Theory, InlineData("click 12"), InlineData("setup")>
    Sub NewAndSetupOpenTheConfigWindowForANewStation(ByVal Command As String)
        Host(Command)
        Assert.Equal(7283, GUIWindowManager.ActiveWindow.GetID)
        Assert.Equal("?", Window(7283).GetControl(29).Label)
    End Sub

    <Fact> Sub ContextMenuEditsTheStoredStation_AndMenuOrPlayOnAnEmptyListDoNothing()
        Dim myOut As New StringWriter()
        Console.SetOut(myOut)
        ' An exception would be printed as "Error:" by Host's catch. So a menu and a play click on
        ' an empty list neither throw nor leave the main window.
        Host("menu", "click 21")
        Assert.DoesNotContain("Error:", myOut.ToString())
        Assert.Equal(7382, GUIWindowManager.ActiveWindow.GetID)
        Store("Rock|Rock FM|http://r/", "Jazz|Jazz FM|http://j/")
        ' "Smooth" is the line the keyboard reads after "click 22" opens it on the title.
        Host("select 2", "menu", "click 22", "Smooth")
        Assert.Equal("Jazz", Window(7283).GetControl(29).Label)
        Example.Host.Run("click 11")
        Assert.Equal({"Rock|Rock FM|http://r/", "Jazz|Smooth|http://j/"}, Stations())
    End Sub

    <Fact> Sub KeyboardOpensOnTheValue_ConfirmSetsIt_CancelKeepsIt()
        Dim myOut As New StringWriter()
        Console.SetOut(myOut)
        ' The empty line after the second "click 21" cancels the keyboard, so the name stays
        ' "Rock". The output shows the keyboard opening on that current value.
        Host("click 12", "click 21", "Rock", "click 21", "", "click 22", "Rock FM", "click 23", "http://r/", "click 11")
        Assert.Contains("VirtualKeyboard: Rock" & Environment.NewLine, myOut.ToString())
        Assert.Equal({"Rock|Rock FM|http://r/"}, Stations())
    End Sub

    <Fact> Sub SaveAddsTheStationAndGoesBack_ABlankFieldAddsNothing()
        Store("Rock|Rock FM|http://r/")
        ' The second new station gets only a name, so saving it adds nothing.
        Host("click 12", "click 21", "Jazz", "click 22", "Jazz FM", "click 23", "http://j/", "click 11", "click 12", "click 21", "Soul", "click 11")
        Assert.Equal(7382, GUIWindowManager.ActiveWindow.GetID)
        Assert.Equal({"Rock", "Jazz"}, Listed())
        Assert.Equal({"Rock|Rock FM|http://r/", "Jazz|Jazz FM|http://j/"}, Stations())
    End Sub

    <Fact> Sub DeleteRemovesTheStation_AndNothingForANewOne()
        Store("Rock|Rock FM|http://r/", "Jazz|Jazz FM|http://j/", "Soul|Soul FM|http://s/")
        ' Deleting a new station does nothing, so the config window stays open.
        Host("click 12", "click 12")
        Assert.Equal(7283, GUIWindowManager.ActiveWindow.GetID)
        ' Host starts again in the main window. Deleting the selected second row removes Jazz from
        ' both the list and the file.
        Host("select 2", "menu", "click 12")
        Assert.Equal({"Rock", "Soul"}, Listed())
        Assert.Equal({"Rock|Rock FM|http://r/", "Soul|Soul FM|http://s/"}, Stations())
    End Sub

End Class
