Imports Microsoft.Win32
Imports Xunit

' The release client and the daily update check, against the release service's replacement.
<Collection("Release service")>
Public Class ReleaseTests
    Inherits ControlOnPage

    ''' <summary>The control's key, opened anew each time: closing a key drops what other open copies of it hold.</summary>
    Private Shared Function Settings() As RegistryKey
        Return Registry.LocalMachine.CreateSubKey("SOFTWARE\calsaTec")
    End Function

    ''' <summary>Waits while a check that has started has no answer stored.</summary>
    Private Sub WaitForAnswer()
        For waited As Integer = 1 To 100
            If Settings().GetValue("LastTimeChecked") Is Nothing Or Settings().GetValue("WebVersion") IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>Starts the page with the day's check due, then lets its answer arrive.</summary>
    Private Sub StartWithTheCheckDue(ByVal installedVersion As String)
        WaitForAnswer()
        Settings().DeleteValue("LastTimeChecked", False)
        Settings().DeleteValue("WebVersion", False)
        Settings().SetValue("InstalledVersion", installedVersion)
        Start()
        WaitForAnswer()
        Threading.Thread.Sleep(200)
        Assert.Equal(ReleaseServiceFixture.Version, Settings().GetValue("WebVersion"))
    End Sub

    <Fact>
    Public Sub TheClientReturnsTheServicesVersion()
        Assert.Equal(ReleaseServiceFixture.Version, New calsaTec.com.calsatec.release.Release().calsaTecRelease())
    End Sub

    <Fact>
    Public Sub ANewerReleaseIsPromptedAtTheNextEvent()
        StartWithTheCheckDue("0.2")
        Assert.DoesNotContain("Dialog", output.ToString())
        Key(39)
        Assert.Contains("Dialog Media Center: A new version of the runtime engine", output.ToString())
    End Sub

    <Fact>
    Public Sub AReleaseThatIsNotNewerIsNotPrompted()
        StartWithTheCheckDue("10.0")
        Key(39)
        Assert.DoesNotContain("Dialog", output.ToString())
    End Sub

    <Fact>
    Public Sub NoCallWithinADayOfTheLastCheck()
        WaitForAnswer()
        Dim checkedAt As String = Now.AddHours(-1).ToString()
        Settings().SetValue("LastTimeChecked", checkedAt)
        Start()
        Assert.Equal(checkedAt, Settings().GetValue("LastTimeChecked"))
        Settings().DeleteValue("LastTimeChecked")
    End Sub

End Class
