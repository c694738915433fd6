Imports System.IO

''' <summary>The control joined to the example page as its browser joins it: the window handed over, then the page started.</summary>
Public MustInherit Class ControlOnPage

    ''' <summary>
    ''' Each test instance loads its own copy of page.xhtml from the test binaries folder, so class
    ''' and focus changes don't carry from one test to the next.
    ''' </summary>
    Private ReadOnly window As New mshtml.HTMLWindow(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "page.xhtml"))
    Protected ReadOnly page As mshtml.HTMLDocument = window.document
    Protected ReadOnly control As New calsaTec.mceApplication
    ''' <summary>
    ''' Start points the console here, so execScript and Dialog lines printed by the stub window can
    ''' be asserted.
    ''' </summary>
    Protected ReadOnly output As New StringWriter

    ''' <summary>
    ''' The window is handed over before InitializeDocument. Derived classes choose when to call
    ''' this: PageTests calls it at once, and ReleaseTests calls it after preparing the registry.
    ''' </summary>
    Protected Sub Start()
        Console.SetOut(output)
        control.SetContainerWindow(window)
        control.InitializeDocument()
    End Sub

    Protected Function Element(ByVal id As String) As mshtml.HTMLElement
        Return page.all.item(id)
    End Function

    Protected Function Focused() As String
        Return page.activeElement.id
    End Function

    Protected Function Source(ByVal id As String) As mshtml.HTMLEventObj
        Return New mshtml.HTMLEventObj(Element(id), 0)
    End Function

    ''' <summary>
    ''' The key comes from whichever element is active, as a real keypress would.
    ''' </summary>
    Protected Sub Key(ByVal keyCode As Integer)
        control.behavior_KeyDown(New mshtml.HTMLEventObj(page.activeElement, keyCode))
    End Sub

End Class
