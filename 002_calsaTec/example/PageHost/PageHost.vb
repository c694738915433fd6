' Does what a Media Center page and its browser do for the control: loads the page into the mshtml
' stand-in, creates mceApplication, hands it the window, then feeds it the events read from standard
' input, a "<handler> <argument>" a line, and prints the focus after each.
Module PageHost

    Sub Main(ByVal args() As String)
        Dim window As New mshtml.HTMLWindow(args(0))
        Dim page As mshtml.HTMLDocument = window.document
        Dim control As New calsaTec.mceApplication
        control.SetContainerWindow(window)
        control.InitializeDocument()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Dim words() As String = Split(line)
            Dim handler As String = words(0), argument As String = words(1)
            If handler = "RemoteEvent" Then
                control.behavior_RemoteEvent(CLng(argument))
            ElseIf Left(handler, 3) = "Key" Then
                CallByName(control, "behavior_" & handler, CallType.Method, New mshtml.HTMLEventObj(page.activeElement, CInt(argument)))
            Else
                CallByName(control, "behavior_" & handler, CallType.Method, New mshtml.HTMLEventObj(page.all.item(argument), 0))
            End If
            Console.WriteLine("focus " & page.activeElement.id & " class=""" & page.activeElement.className & """")
            If control.tagline_id <> "" Then Console.WriteLine("tagline " & control.tagline)
            If control.subtagline_id <> "" Then Console.WriteLine("subtagline " & control.subtagline)
            line = Console.ReadLine()
        Loop
        Console.WriteLine(page.body.outerHTML)
    End Sub

End Module
