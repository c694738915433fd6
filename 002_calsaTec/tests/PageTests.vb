Imports System.IO
Imports Xunit

' The control's page jobs, on the example page.
<Collection("Release service")>
Public Class PageTests
    Inherits ControlOnPage

    Public Sub New()
        ' Every test starts from the decorated page with the default focus already drawn.
        Start()
    End Sub

    <Fact>
    Public Sub StartDecoratesThePageAndDrawsTheDefaultFocus()
        Assert.Equal("play", Focused())
        Assert.Equal("mcebutton mceButtonFocus", Element("play").className)
        Assert.Equal("mcebutton mceButtonBlur", Element("stop").className)
        ' The radio "low" starts selected, so it blurs with the Selected suffix while "play" holds
        ' the focus.
        Assert.Equal("mceradio mceRadioBlurSelected", Element("low").className)
        Assert.Equal("mcespinup mceSpinupNormal", Element("tracksUp").className)
        Assert.Equal("3 of 3", Element("tracksCount").innerText)
        Assert.Equal("Play", control.tagline)
        Assert.Equal("Choose with the remote", control.subtagline)
        ' The control writes this notice through execScript, and the stub prints it to the
        ' captured output.
        Assert.Contains("execScript vbscript: document.write(""This application uses mceClass but does not contain the required copyright notice.", output.ToString())
    End Sub

    <Fact>
    Public Sub ArrowKeysRunTheScriptsAndMoveTheFocus()
        ' 39 is the right-arrow key code. It runs the page's script for that direction and moves
        ' the focus from play to stop.
        Key(39)
        Assert.Contains("execScript vbscript: Status ""right""", output.ToString())
        Assert.Equal("stop", Focused())
        Assert.Equal("mcebutton mceButtonBlur", Element("play").className)
        Assert.Equal("mcebutton mceButtonFocus", Element("stop").className)
        ' The tagline and subtagline follow the newly focused element.
        Assert.Equal("Welcome", control.tagline)
        Assert.Equal("Stops playback", control.subtagline)

        ' KeyPress and RemoteEvent navigate with the same codes as KeyDown: 40 moves down from
        ' stop to high, then 37 moves left to low. RemoteEvent takes the bare code with no event
        ' object.
        control.behavior_KeyPress(New mshtml.HTMLEventObj(page.activeElement, 40))
        Assert.Equal("high", Focused())
        control.behavior_RemoteEvent(37)
        Assert.Equal("low", Focused())
        ' low was already selected, so taking the focus gives the FocusSelected class.
        Assert.Equal("mceradio mceRadioFocusSelected", Element("low").className)
    End Sub

    <Fact>
    Public Sub NoElementThatWayKeepsTheFocus()
        ' 38 (up) and then 37 (left) from play find no element, and neither the focus nor its
        ' class changes.
        Key(38)
        Key(37)
        Assert.Equal("play", Focused())
        Assert.Equal("mcebutton mceButtonFocus", Element("play").className)
    End Sub

    <Fact>
    Public Sub SelectRunsOnselectAndTogglesACheckbox()
        ' 13 (Enter) selects the focused element, and its script "Play" is run.
        Key(13)
        Assert.Contains("execScript vbscript: Play", output.ToString())

        ' A click toggles mceselected as the strings "true" and "false" and adds or drops the
        ' Selected class suffix. The RepeatOn script is checked on the first click.
        control.behavior_Click(Source("repeat"))
        Assert.Equal("true", Element("repeat").getAttribute("mceselected"))
        Assert.Equal("mcecheckbox mceCheckboxFocusSelected", Element("repeat").className)
        Assert.Contains("execScript vbscript: RepeatOn", output.ToString())
        control.behavior_Click(Source("repeat"))
        Assert.Equal("false", Element("repeat").getAttribute("mceselected"))
        Assert.Equal("mcecheckbox mceCheckboxFocus", Element("repeat").className)
    End Sub

    <Fact>
    Public Sub ARadioSelectionClearsTheOthersOfItsGroup()
        ' Selecting high clears low of the same group, both its attribute and its Selected class
        ' suffix.
        control.behavior_Click(Source("high"))
        Assert.Equal("true", Element("high").getAttribute("mceselected"))
        Assert.Equal("mceradio mceRadioFocusSelected", Element("high").className)
        Assert.Equal("false", Element("low").getAttribute("mceselected"))
        Assert.Equal("mceradio mceRadioBlur", Element("low").className)
        Assert.Contains("execScript vbscript: Quality ""high""", output.ToString())
    End Sub

    <Fact>
    Public Sub ALabelForwardsToItsAttachedElement()
        ' Clicking the label acts on the checkbox it is attached to.
        control.behavior_Click(Source("repeatLabel"))
        Assert.Equal("true", Element("repeat").getAttribute("mceselected"))
    End Sub

    <Fact>
    Public Sub SpinButtonsMoveWithinTheGroupAndCountIt()
        ' Two rights go play, stop, track1. The count shows the focused member's place in its
        ' group, "1 of 3".
        Key(39)
        Key(39)
        Assert.Equal("track1", Focused())
        Assert.Equal("1 of 3", Element("tracksCount").innerText)
        ' Each down-spin moves the focus one member on: track1 to track2, then to track3 with "3
        ' of 3". The up-spin then steps back to track2.
        control.behavior_Click(Source("tracksDown"))
        control.behavior_Click(Source("tracksDown"))
        Assert.Equal("track3", Focused())
        Assert.Equal("3 of 3", Element("tracksCount").innerText)
        control.behavior_Click(Source("tracksUp"))
        Assert.Equal("track2", Focused())
        Assert.Equal("2 of 3", Element("tracksCount").innerText)
    End Sub

    <Fact>
    Public Sub AnAlbumSpinsInDocumentOrder()
        ' Three downs from play reach album1, and the down-spin goes next to album2 in document
        ' order.
        Key(40)
        Key(40)
        Key(40)
        Assert.Equal("album1", Focused())
        control.behavior_Click(Source("albumsDown"))
        Assert.Equal("album2", Focused())
    End Sub

    <Fact>
    Public Sub MouseFocusesAndPressesSpinButtons()
        ' Pressing the spin button shows it Depressed and releasing it restores Normal. Entering
        ' stop with the mouse moves the focus there.
        control.behavior_MouseDown(Source("tracksUp"))
        Assert.Equal("mcespinup mceSpinupDepressed", Element("tracksUp").className)
        control.behavior_MouseUp(Source("tracksUp"))
        Assert.Equal("mcespinup mceSpinupNormal", Element("tracksUp").className)
        control.behavior_MouseEnter(Source("stop"))
        Assert.Equal("stop", Focused())
    End Sub

    <Fact>
    Public Sub TheFirstMouseEventAfterAKeyIsIgnored()
        ' After a key, the first mouse event is dropped, so focus stays on stop. The second one
        ' moves it to play.
        Key(39)
        control.behavior_MouseEnter(Source("play"))
        Assert.Equal("stop", Focused())
        control.behavior_MouseEnter(Source("play"))
        Assert.Equal("play", Focused())
    End Sub

    <Fact>
    Public Sub EncryptionUsesTheFirstEightCharactersOfTheKey()
        ' Keys agreeing in their first eight characters decrypt alike, and a key whose first eight
        ' differ does not give back the text.
        Dim secret As String = control.Encrypt("calsaTec page", "12345678-first")
        Assert.NotEqual("calsaTec page", secret)
        Assert.Equal("calsaTec page", control.Decrypt(secret, "12345678-second"))
        Assert.NotEqual("calsaTec page", control.Decrypt(secret, "87654321"))
    End Sub

    ''' <summary>The page started as a user starts it, with this registry folder and proxy setting.</summary>
    Private Function StartPageHost(ByVal registry As String, ByVal proxy As String) As Process
        ' The page runs under mono in its own process, so the registry folder and proxy apply to
        ' that run only, and its console output is read back.
        Dim info As New ProcessStartInfo("mono", "PageHost.exe page.xhtml") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        info.EnvironmentVariables("http_proxy") = proxy
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub FocusAndSelectPlayThePageSoundsThroughThePageStart()
        ' This passes on the run's registry folder and service proxy, which the collection fixture
        ' set in this process's environment.
        Dim host As Process = StartPageHost(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), Environment.GetEnvironmentVariable("http_proxy"))
        host.StandardInput.WriteLine("KeyDown 13")
        host.StandardInput.Close()
        Dim printed As String = host.StandardOutput.ReadToEnd()
        host.WaitForExit()
        ' The focus and select sounds, with the flags shown, must appear in the host's output.
        Assert.Contains("sounds/focus.wav flags 0x20001", printed)
        Assert.Contains("sounds/select.wav flags 0x20001", printed)
        Assert.Contains("focus play class=""mcebutton mceButtonFocus""", printed)
    End Sub

    <Fact>
    Public Sub ThePageRunsOnWhenTheUpdateCheckCannotBeMade()
        ' A registry folder under a regular file cannot be created, yet the page must still move
        ' the focus.
        Dim registryUnderAFile As String = Path.GetTempFileName() & "/registry"
        Dim host As Process = StartPageHost(registryUnderAFile, Environment.GetEnvironmentVariable("http_proxy"))
        host.StandardInput.WriteLine("KeyDown 39")
        host.StandardInput.Close()
        Assert.Contains("focus stop", host.StandardOutput.ReadToEnd())

        ' This proxy points at a port nothing listened on when it was probed, so the release call
        ' cannot connect. After the two-second pause, the second key must still work (play, stop,
        ' track1), and the host must exit with 0.
        host = StartPageHost(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), "http://127.0.0.1:" & ReleaseServiceFixture.FreePort())
        host.StandardInput.WriteLine("KeyDown 39")
        Threading.Thread.Sleep(2000)
        host.StandardInput.WriteLine("KeyDown 39")
        host.StandardInput.Close()
        Assert.Contains("focus track1", host.StandardOutput.ReadToEnd())
        host.WaitForExit()
        Assert.Equal(0, host.ExitCode)
    End Sub

End Class
