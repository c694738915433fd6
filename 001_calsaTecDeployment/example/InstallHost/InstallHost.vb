Imports System.Configuration.Install

' Does Windows Installer's part for the custom action: hands Installer1 the /Name=value
' arguments as its context's parameters, then installs, or uninstalls with /uninstall.
Module InstallHost

    Sub Main(ByVal args() As String)
        Dim installer As New calsaTecDeployment.Installer1
        installer.Context = New InstallContext
        For Each arg As String In args
            Dim i As Integer = InStr(arg, "=")
            If Left(arg, 1) = "/" And i > 0 Then
                installer.Context.Parameters(Mid(arg, 2, i - 2)) = Mid(arg, i + 1)
            End If
        Next
        If Array.IndexOf(args, "/uninstall") >= 0 Then
            installer.Uninstall(Nothing)
        Else
            installer.Install(New Hashtable)
        End If
    End Sub

End Module
