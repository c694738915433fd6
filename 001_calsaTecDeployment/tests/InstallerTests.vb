Imports System.Configuration.Install
Imports System.IO
Imports calsaTecDeployment
Imports Xunit

' Installer1 driven as Windows Installer drives it: parameters in its context, then Install or Uninstall.
Public Class InstallerTests

    ''' <summary>
    ''' Each test instance gets its own random folders under the temp path, and the trailing "/"
    ''' lets later paths be built by plain string joining, so app "/tmp/x/" gives
    ''' "/tmp/x/calsaTec.mcl".
    ''' </summary>
    Private ReadOnly app As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Private ReadOnly prog As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    ''' <summary>
    ''' The menu folder sits under the Prog folder, and the constructor creates it, so Install and
    ''' Uninstall run against a menu folder that already exists.
    ''' </summary>
    Private ReadOnly menu As String = prog & "Accessories/Media Center/Media Center Programs/"

    Public Sub New()
        Directory.CreateDirectory(app)
        Directory.CreateDirectory(menu)
    End Sub

    ''' <summary>
    ''' Builds the installer with a fresh context each time: Args carries the application folder and
    ''' Prog carries the programs folder under which the menu lies.
    ''' </summary>
    Private Function NewInstaller(ByVal args As String) As Installer1
        Dim installer As New Installer1
        installer.Context = New InstallContext
        installer.Context.Parameters("Args") = args
        installer.Context.Parameters("Prog") = prog
        Return installer
    End Function

    <Fact>
    Public Sub InstallWritesLaunchersAndPutsThemInTheMenu()
        NewInstaller(app).Install(New Hashtable)
        ' The second Install writes over files the first one made, and it must neither throw nor
        ' change what the assertions below read.
        NewInstaller(app).Install(New Hashtable)

        Dim launcher As String = File.ReadAllText(app & "calsaTec.mcl")
        Assert.Contains("URL=""" & app & "index.htm""", launcher)
        ' StartImage joins the forward-slash app folder to a backslash relative path, and the
        ' assertion expects exactly that text.
        Assert.Contains("StartImage=""" & app & "images\calsatec.png""", launcher)
        Assert.Contains("URL=""" & app & "rss.htm""", File.ReadAllText(app & "calsaTec-news.mcl"))
        ' The menu copy must match the launcher's text exactly, not just exist.
        Assert.Equal(launcher, File.ReadAllText(menu & "calsaTec.mcl"))
        Assert.True(File.Exists(menu & "calsaTec-news.mcl"))
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheMenuEntries()
        NewInstaller(app).Install(New Hashtable)
        ' Uninstall gets no Args, so removing the menu entries may depend only on Prog.
        NewInstaller(Nothing).Uninstall(Nothing)

        Assert.Empty(Directory.GetFiles(menu))
    End Sub

    <Fact>
    Public Sub InstallWithoutArgsFails()
        ' A missing Args value must fail with an InstallException carrying this exact message.
        Dim failure = Assert.Throws(Of InstallException)(Sub() NewInstaller(Nothing).Install(New Hashtable))
        Assert.Equal("No arguments specified", failure.Message)
    End Sub

End Class
