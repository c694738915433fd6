Imports System.ComponentModel
Imports System.Configuration
Imports System.Security.Permissions
Imports System.Runtime.InteropServices 'Added for stuff to add application buttons on the user's start menu

<RunInstallerAttribute(True)> _
Public Class Installer1
    Inherits System.Configuration.Install.Installer

#Region " Designer Code "
    Private Declare Unicode Sub SHAddToRecentDocs Lib "Shell32.dll" (ByVal dwflags As Int32, ByVal dwdata As String)
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

#Region " Installer Methods "

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)
        'Ok, now here we delete the two links to the index.htm and rss.htm under start menu

        'Changed to be passed as a param by the installer
        Dim strMe As String = Me.Context.Parameters("Prog")
        ' Each delete has its own Try, so a missing file does not stop the rest. Both the link and
        ' the .mcl are removed because install may have placed either.
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec.mcl.lnk")
        Catch
        End Try
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec.mcl")
        Catch
        End Try
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec-news.mcl.lnk")
        Catch
        End Try
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec-news.mcl")
        Catch
        End Try

    End Sub
    Public Overrides Sub Install(ByVal savedState As System.Collections.IDictionary)
        MyBase.Install(savedState)
        Dim strWhere As String = Me.Context.Parameters("Args")
        Dim strMe As String = Me.Context.Parameters("Prog")
        ' Args is the install folder and is joined to file names as is, so it must end with a
        ' separator. For example, "C:\App\" gives URL "C:\App\index.htm".
        If strWhere = "" Then Throw New System.Configuration.Install.InstallException("No arguments specified")
        'Ok, now here we create the .mcl file

        Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(strWhere + "calsaTec.mcl")
        ' The URL and image attributes take absolute paths built from Args, so the launcher only
        ' works from the folder it was installed to.
        sw.WriteLine("<application URL=""" + strWhere + "index.htm"" name=""calsaTec SDK"" BGColor=""#1E4CA1"" StartImage=""" + strWhere + "images\calsatec.png"" Category=""2"" ThumbnailImage=""" + strWhere + "images\calsatec-small.jpg"">")
        sw.WriteLine("  <CapabilitiesRequired />")
        sw.WriteLine("</application>")
        sw.Close()
        sw = System.IO.File.CreateText(strWhere + "calsaTec-news.mcl")
        sw.WriteLine("<application URL=""" + strWhere + "rss.htm"" name=""My News"" BGColor=""#1E4CA1"" StartImage=""" + strWhere + "images\news.png"" Category=""2"" ThumbnailImage=""" + strWhere + "images\news-small.jpg"">")
        sw.WriteLine("  <CapabilitiesRequired />")
        sw.WriteLine("</application>")
        sw.Close()

        'SHAddToRecentDocs will add the application to the user's Start menu
        Try
            ' The shell returns nothing. Success only shows as a link appearing in the Recent
            ' folder.
            SHAddToRecentDocs(3, strWhere + "calsaTec.mcl")
            SHAddToRecentDocs(3, strWhere + "calsaTec-news.mcl")
        Catch

        End Try

        'This MUST be done to add the shortcut in all windows* machines, otherwise SHAddToRecentDocs will fail
        'This doesn't do anything in Vista machines, it doesn't fail either
        'so there's no harm in doing this (That is, if Windows Vista keeps supporting it)
        'Ok, let's get a default shortcut from the user's start menu...
        'Changed to be passed as a param by the installer

        Try
            ' File.Copy below does not overwrite and throws if the target exists. Clearing both
            ' the link and the .mcl first lets a reinstall succeed.
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec.mcl.lnk")
        Catch
        End Try
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec.mcl")
        Catch
        End Try
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec-news.mcl.lnk")
        Catch
        End Try
        Try
            System.IO.File.Delete(strMe + "Accessories\Media Center\Media Center Programs\calsaTec-news.mcl")
        Catch
        End Try

        Try
            ' The link copied here is the one the shell was asked to put in the Recent folder. If
            ' that copy throws, the .mcl itself goes into the menu instead.
            System.IO.File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.Recent) + "\calsaTec.mcl.lnk", strMe + "Accessories\Media Center\Media Center Programs\calsaTec.mcl.lnk")
        Catch
            'If it DIDN'T WORK IT (Talking about SHAddtoRecentDocs function) WE'RE IN VISTA
            'SO WE COPY THE .mcl FILE, NOT THE LINK
            System.IO.File.Copy(strWhere + "calsaTec.mcl", strMe + "Accessories\Media Center\Media Center Programs\calsaTec.mcl")

        End Try
        Try
            System.IO.File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.Recent) + "\calsaTec-news.mcl.lnk", strMe + "Accessories\Media Center\Media Center Programs\calsaTec-news.mcl.lnk")
        Catch
            ' IF it worked until here, it is not our second link that is failing
            'SAME CASE AS ABOVE!!
            System.IO.File.Copy(strWhere + "calsaTec-news.mcl", strMe + "Accessories\Media Center\Media Center Programs\calsaTec-news.mcl")

        End Try

    End Sub


#End Region

End Class
