' Gives a scripted HTML page remote-control style focus, selection, spinner and arrow-key
' navigation for elements that carry a custom behavior style property, and is exposed to that page
' as a COM object. The page must first pass its window to SetContainerWindow, which records the
' page's folder, and then call InitializeDocument, which scans every element, fills in default
' class names, finds the tagline areas and the first focus, and starts a once-a-day update check.
' After that the page forwards mouse, click, key and remote events to the behavior_ methods, which
' route through mce_HandleKey, mce_DoClick and mce_DrawFocus. These share mce_focusElement, the id
' of the focused element, and mce_ScanFrom picks the geometrically nearest element for navigation.
' A message left in PromptMessage by the update callback is shown by DisplayPrompt after the next
' handled input event.
Imports System.Security.Cryptography
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.Runtime.InteropServices
''' <summary>
''' The three GUID constants below fix the COM class, interface and event identities; changing any
''' of them gives the class a new COM identity.
''' </summary>
<ComClass(mceApplication.ClassId, mceApplication.InterfaceId, mceApplication.EventsId)> _
Public Class mceApplication : Implements IObjectSafety

#Region "Class private variables"

#Region "Class constants"

    Public Const ClassId As String = "ECC4E0FB-0A21-4C08-906E-2E995386444C"
    Public Const InterfaceId As String = "6F782191-7149-4B6A-8800-9564EC1C4EAF"
    Public Const EventsId As String = "9F3A3707-7D94-4544-924B-A53D7E87C866"

#End Region

    ''' <summary>
    ''' These match DOM keyCode values for the arrow keys and Enter, which is what mce_HandleKey
    ''' receives from both keyboard events and remote events.
    ''' </summary>
    Private Const mce_LeftArrow = 37
    Private Const mce_UpArrow = 38
    Private Const mce_RightArrow = 39
    Private Const mce_DownArrow = 40
    Private Const mce_OK = 13
    ''' <summary>
    ''' Combines the Win32 SND_FILENAME flag (treat the name as a file path) with SND_ASYNC, so
    ''' PlaySound returns at once and focus or selection handling is not held up by the sound.
    ''' </summary>
    Private Const SND_FILENAME = &H20001

    ''' <summary>
    ''' The key is the first eight characters of ClassId; Decrypt also keeps only the first eight
    ''' characters, because DES needs an eight-byte key.
    ''' </summary>
    Private EncryptionKey As String = Left(ClassId, 8)

#Region "DOM elements"

    ''' <summary>
    ''' Set only by SetContainerWindow; every DOM lookup, style read and execScript call in the
    ''' class goes through it, so no other method works before that call.
    ''' </summary>
    Dim mceWindow As mshtml.IHTMLWindow2

#End Region

#Region "Tagline"

    ''' <summary>
    ''' Element ids, not texts: the tagline and subtagline properties look these ids up in the
    ''' document each time they are read or written.
    ''' </summary>
    Private mce_tagline As String = ""
    Private mce_subtagline As String = ""

#End Region

#Region "Private behavior state variables"

    Private mce_documentLoaded As Boolean = False
    ''' <summary>
    ''' When True, each arrow key first runs the focused element's own onup/ondown/onleft/onright
    ''' script and then moves focus with mce_Navigate.
    ''' </summary>
    Private mce_autoNavigate As Boolean = True
    ''' <summary>
    ''' When True, mce_ScanFrom caches each result in a "navigate" + direction attribute on the
    ''' start element and reuses it instead of scanning again.
    ''' </summary>
    Private mce_autoNavigatememory As Boolean = False
    Private mce_hoverSelect As Boolean = True
    ''' <summary>
    ''' Script text run as VBScript by execScript after a selection (mce_hookOnSelect) or a focus
    ''' change (mce_hookOnFocus); an empty string disables the hook.
    ''' </summary>
    Private mce_hookOnSelect As String = ""
    Private mce_hookOnFocus As String = ""
    Private mce_hookOnBlur As String = ""
    Private mce_support16x9 As Boolean = False
    ''' <summary>
    ''' Cleared by every key press and set again by mouse down, mouse up or a swallowed mouse-enter,
    ''' so the first mouse-enter after keyboard input does not move the focus.
    ''' </summary>
    Private mce_nMouseEvent As Boolean = False
    Private mce_nMouseOld As String = " "


#End Region

#Region "Focus variables "

    ''' <summary>
    ''' Empty until the first mce_DrawFocus; mce_HandleKey, mce_DoClick and the spin methods all act
    ''' on the element with this id.
    ''' </summary>
    Private mce_focusElement As String = ""
    Private mce_defaultfocus As String = ""
    Private mce_tagline_default As String = ""
    Private mce_subtagline_default As String = ""
    ''' <summary>
    ''' Full paths built in InitializeDocument as the page folder plus the file name from the body's
    ''' style; an empty string means no sound.
    ''' </summary>
    Private mce_focusSound As String = ""
    Private mce_selectSound As String = ""
    ''' <summary>
    ''' The page's folder taken from the URL path, with no leading slash and ending in a slash, or
    ''' empty when the path has no folder part.
    ''' </summary>
    Private mce_currentpath As String = ""

#End Region

#Region "web service for update info"
    Dim webservice As com.calsatec.release.Release
#End Region

#End Region

#Region "External sound support"

    ''' <summary>
    ''' Win32 PlaySound from winmm.dll; called with hModule 0 and SND_FILENAME so the first argument
    ''' is read as a file path.
    ''' </summary>
    Private Declare Auto Function PlaySound Lib "winmm.dll" (ByVal lpszSoundName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

#End Region

#Region "Base MCE methods/properties"

#Region "Tagline properties"

    Public Property tagline() As String
        Get
            ' Reading throws when no element has the mce_tagline id, while the setter below
            ' swallows the same error so focus changes keep working on pages without a tagline.
            Return mceWindow.document.all.item(mce_tagline).InnerText
        End Get
        Set(ByVal Value As String)
            Try
                mceWindow.document.all.item(mce_tagline).InnerText = Value
            Catch er As Exception

            End Try
        End Set
    End Property

    Public Property subtagline() As String
        Get
            Return mceWindow.document.all.item(mce_subtagline).InnerText
        End Get
        Set(ByVal Value As String)
            Try
                mceWindow.document.all.item(mce_subtagline).InnerText = Value
            Catch er As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Lets the page name the tagline element directly; InitializeDocument overwrites it when it
    ''' finds an element whose behavior is "tagline".
    ''' </summary>
    Public Property tagline_id() As String
        Get
            Return mce_tagline
        End Get
        Set(ByVal Value As String)
            mce_tagline = Value
        End Set
    End Property

    Public Property subtagline_id() As String
        Get
            Return mce_subtagline
        End Get
        Set(ByVal Value As String)
            mce_subtagline = Value
        End Set
    End Property

#End Region

#Region "DOM"

    ''' <summary>
    ''' Must be called before InitializeDocument; the page passes its window object, and the current
    ''' path is derived from its location.
    ''' </summary>
    Public Sub SetContainerWindow(ByRef RWindow As Object)
        mceWindow = RWindow
        'Get current path from URL of the page
        Try
            ' Example: pathname "/apps/my%20menu/index.htm" loses its leading slash, the backward
            ' loop stops at the last slash, Left keeps "apps/my%20menu/" and Replace gives
            ' "apps/my menu/". With no slash at all, i ends at 0 and the path becomes empty.
            mce_currentpath = mceWindow.document.location.pathname
            If Left(mce_currentpath, 1) = "/" Or Left(mce_currentpath, 1) = "\" Then
                mce_currentpath = Mid(mce_currentpath, 2)
            End If
            Dim i As Integer
            i = Len(mce_currentpath)
            Do While i >= 1
                If Mid(mce_currentpath, i, 1) = "/" Or Mid(mce_currentpath, i, 1) = "\" Then
                    Exit Do
                End If
                i = i - 1
            Loop
            mce_currentpath = Left(mce_currentpath, i)
            mce_currentpath = Replace(mce_currentpath, "%20", " ")

        Catch er As Exception
            ' Any failure while reading the location is shown in a message box and leaves
            ' mce_currentpath as far as it got.
            MsgBox(er.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the whole document once, in document order, so when several elements qualify as
    ''' default focus the later one wins, and the tagline ids and defaults come from the last
    ''' matching elements.
    ''' </summary>
    Public Sub InitializeDocument()
        Dim ii As Integer
        Dim elementName As String
        Dim ID
        Dim CopyrightAttribute As Object = False  'Is set to true when valid mce copyright attribute is found
        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim regKeysoftwareCurrent As Microsoft.Win32.RegistryKey

        ' Reset so a second call chooses the default focus from scratch instead of keeping one
        ' from an earlier scan.
        mce_defaultfocus = ""
        'New code to get custom sounds for this html page
        If Not IsDBNull(mceWindow.document.body.currentstyle.getAttribute("focussound")) Then
            ' focussound and selectsound are custom style properties on the body; when they are
            ' absent, currentStyle returns DBNull and the previous sound path is kept.
            mce_focusSound = mce_currentpath + mceWindow.document.body.currentstyle.getAttribute("focussound")
        End If
        If Not IsDBNull(mceWindow.document.body.currentstyle.getAttribute("selectsound")) Then
            mce_selectSound = mce_currentpath + mceWindow.document.body.currentstyle.getAttribute("selectsound")
        End If
        For ii = 0 To mceWindow.document.all.length - 1
            ID = mceWindow.document.all.item(ii)
            ' Only elements whose current style carries the behavior property take part; TagName
            ' returns that property's value, such as "radio" or "spinup".
            If IsMCEElement(ID) Then
                elementName = TagName(ID)
                Select Case elementName
                    Case "object"
                        With ID
                            If NotNull(.GetAttribute("copyright")) = Decrypt("l6FsJeLoee84+ZSMXc4rRCGP4yLNWp7I", EncryptionKey) Then
                                CopyrightAttribute = True
                            End If
                        End With
                    ' Title elements need no setup; listing them here keeps them out of Case Else,
                    ' so they get no focus classes and never become the default focus.
                    Case "title", "subtitle"
                    Case "subtagline"
                        ' The subtagline's starting text is kept as the fallback that
                        ' mce_DrawFocus restores when a focused element has no subtagline
                        ' attribute.
                        mce_subtagline = ID.id
                        If Not ID.innerText Is Nothing Then
                            mce_subtagline_default = ID.innerText
                        End If
                    Case "tagline"
                        mce_tagline = ID.id

                        If Not ID.innerText Is Nothing Then
                            mce_tagline_default = ID.innerText
                        End If
                    Case "spinup", "spindown"
                        If IsDBNull(ID.GetAttribute("classnormal")) Then
                            ' Default names are built from the behavior name, so "spinup" gets
                            ' classnormal "mceSpinupNormal" and classdepressed
                            ' "mceSpinupDepressed" unless the page supplies its own.
                            ID.SetAttribute("classnormal", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "Normal")
                        End If
                        If IsDBNull(ID.GetAttribute("classdepressed")) Then
                            ID.SetAttribute("classdepressed", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "Depressed")
                        End If
                        ' className is rewritten only when it is a single word, into the two-word
                        ' form "mce<behavior> <state class>"; SetIfNotNull relies on that form and
                        ' swaps the word after the first space.
                        If InStr(ID.className, " ") = 0 Then
                            ID.className = "mce" + elementName + " " + ID.GetAttribute("classnormal")
                        End If
                    Case "spinner"
                        ' Fills the spinner's text with the "n of m" position of its attached
                        ' group.
                        mce_SpinnerUpdate(ID.id)
                    Case "buttongroup", "radio"
                        'Create focus and blur image lists
                        If IsDBNull(ID.GetAttribute("classfocus")) Then
                            ' Buttons and radios need four state classes, because focus and blur
                            ' each have a selected variant that mce_DrawFocus, mce_DrawBlur and
                            ' mce_DoClick choose from the mceselected attribute.
                            ID.SetAttribute("classfocus", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "Focus")
                        End If
                        If IsDBNull(ID.GetAttribute("classblur")) Then
                            ID.SetAttribute("classblur", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "Blur")
                        End If
                        If IsDBNull(ID.GetAttribute("classfocusselected")) Then
                            ID.SetAttribute("classfocusselected", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "FocusSelected")
                        End If
                        If IsDBNull(ID.GetAttribute("classblurselected")) Then
                            ID.SetAttribute("classblurselected", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "BlurSelected")
                        End If
                        If InStr(ID.className, " ") = 0 Then
                            With ID
                                ' An element marked mceselected="true" in the markup starts with
                                ' its blur-selected class, so a preselected choice shows as
                                ' selected before it is ever focused.
                                If NotNull(.GetAttribute("mceselected")) = "true" Then
                                    ID.className = "mce" + elementName + " " + ID.GetAttribute("classblurselected")
                                Else
                                    ID.className = "mce" + elementName + " " + ID.GetAttribute("classblur")
                                End If
                            End With
                        End If
                        Try
                            ' A tabindex of "1" in the current style marks the default focus;
                            ' elements without a readable tabindex throw, and the error is
                            ' ignored.
                            If ID.currentstyle.getAttribute("tabindex") = "1" Then
                                mce_defaultfocus = ID.id
                            End If
                        Catch er As Exception
                        End Try

                    Case Else
                        If IsDBNull(ID.GetAttribute("classfocus")) Then
                            ID.SetAttribute("classfocus", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "Focus")
                        End If
                        If IsDBNull(ID.GetAttribute("classblur")) Then
                            ID.SetAttribute("classblur", "mce" & UCase(Left(elementName, 1)) & Mid(elementName, 2) & "Blur")
                        End If
                        If InStr(ID.className, " ") = 0 Then
                            ID.className = "mce" + elementName + " " + ID.GetAttribute("classblur")
                        End If
                        Try
                            If ID.currentstyle.getAttribute("tabindex") = "1" Then
                                mce_defaultfocus = ID.id
                            End If
                        Catch er As Exception
                        End Try
                        ' List items and albums serve as a fallback default focus only while no
                        ' default has been found; a later element with tabindex 1 still replaces
                        ' it.
                        If (elementName = "listitem" Or elementName = "album") And mce_defaultfocus = "" Then
                            mce_defaultfocus = ID.id
                        End If
                End Select
            End If
        Next
        If CopyrightAttribute = False Then
            mceWindow.execScript("document.write(""This application uses mceClass but does not contain the required copyright notice.  Please see the SDK at www.sdk-portal.example for licensing details and how to avoid this message"")", "vbscript")
        End If

        'Document is completely loaded now.. set the focus
        mce_documentLoaded = True


        ' If the browser's active element is already a behavior element, focus is drawn there
        ' instead of on the default, so focus already placed on such an element stays where it is.
        If (Not mce_defaultfocus = "") Then
            If IsMCEElement(mceWindow.document.activeElement) Then
                mce_defaultfocus = mceWindow.document.activeElement.id
            End If
            mce_DrawFocus((mce_defaultfocus))
        End If

        Dim LastTimeChecked As Object

        ' Check for updates once a day if user is connected to the internet and may write the machine's settings
        Try
            ' Opens the product key under HKLM\SOFTWARE for writing and creates it when missing;
            ' without the right to write there, the catch ends initialization before any update
            ' check.
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\calsaTec", True)
            If RegKey Is Nothing Then
                regKeysoftwareCurrent = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                RegKey = regKeysoftwareCurrent.CreateSubKey("calsaTec")
                regKeysoftwareCurrent.Close()
            End If
        Catch
            Exit Sub
        End Try
        ' A missing timestamp defaults to two days ago, so the first run always checks.
        LastTimeChecked = RegKey.GetValue("LastTimeChecked", Now.AddDays(-2))

        ' Checks at most once per day; the timestamp is written before the call, so a failed or
        ' unanswered call is not retried until a day later.
        If LastTimeChecked < Now.AddDays(-1) Then
            RegKey.SetValue("LastTimeChecked", Now())
            ' The call is asynchronous; the proxy is passed as the async state so ServiceCallback
            ' can finish the same call.
            Dim callback As New AsyncCallback(AddressOf Me.ServiceCallback)

            webservice = New com.calsatec.release.Release
            Try
                ' A failure to start the call is ignored; the page keeps working without update
                ' information.
                webservice.BegincalsaTecRelease(callback, webservice)
            Catch
            End Try
        End If

        RegKey.Close()

    End Sub

    ''' <summary>
    ''' Runs when the asynchronous release call completes. It compares the returned version with the
    ''' installed version and with the last version seen, both read as numbers with Val and
    ''' defaulting to "0.2".
    ''' </summary>
    Public Sub ServiceCallback(ByVal ar As IAsyncResult)
        Dim instance As com.calsatec.release.Release = ar.AsyncState

        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim InstalledVersion As Object
        Dim LastWebVersion As Object
        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\calsaTec", True)

        ' Read before WebVersion is overwritten below, so the comparison uses the version seen on
        ' the previous check.
        LastWebVersion = RegKey.GetValue("WebVersion", "0.2")
        InstalledVersion = RegKey.GetValue("InstalledVersion", "0.2")
        Dim WebServiceVersion As Object

        Try
            ' If the service call failed, the key is closed and nothing is stored or prompted.
            WebServiceVersion = instance.EndcalsaTecRelease(ar)
        Catch
            RegKey.Close()
            Exit Sub
        End Try

        RegKey.SetValue("WebVersion", WebServiceVersion)
        ' Writes back the value just read, so InstalledVersion exists in the registry after the
        ' first check, holding "0.2" when it was absent.
        RegKey.SetValue("InstalledVersion", InstalledVersion)

        ' Example: web "1.1", installed "1.0", last seen "1.0" gives a prompt; on the next check
        ' the last seen version is already "1.1", so the same release is announced only once.
        If Val(WebServiceVersion) > Val(InstalledVersion) And Val(WebServiceVersion) > Val(LastWebVersion) Then
            Try
                ' Only stores the message; DisplayPrompt shows it after the next handled input
                ' event.
                PromptMessage = "A new version of the runtime engine for this application is available at www.runtime-updates.example."
            Catch er As Exception
                MsgBox(er.Message)
            End Try

        End If
        RegKey.Close()

    End Sub

#End Region

#End Region

#Region "Behaviors"

#Region "Mouse behavior"

    ''' <summary>
    ''' Swaps a spin button's state class to its depressed class while the button is held down; up
    ''' restores the normal class.
    ''' </summary>
    Public Sub behavior_MouseDown(ByVal mce_event As mshtml.IHTMLEventObj)
        mce_nMouseEvent = True
        Select Case TagName(mce_event.srcElement)
            Case "spinup", "spindown"
                With mce_event.srcElement
                    SetIfNotNull(.className, mce_event.srcElement.getAttribute("classdepressed"))
                End With
        End Select
    End Sub

    Public Sub behavior_MouseUp(ByVal mce_event As mshtml.IHTMLEventObj)
        mce_nMouseEvent = True
        Select Case TagName(mce_event.srcElement)
            Case "spinup", "spindown"
                With mce_event.srcElement
                    SetIfNotNull(.className, mce_event.srcElement.getAttribute("classnormal"))

                End With

        End Select
    End Sub

    ''' <summary>
    ''' The first mouse-enter after keyboard input only re-arms the flag and leaves focus alone.
    ''' </summary>
    Public Sub behavior_MouseEnter(ByVal mce_event As mshtml.IHTMLEventObj)
        If mce_nMouseEvent = False Then
            mce_nMouseEvent = True
            Exit Sub
        End If

        mce_nMouseOld = mce_event.srcElement.id

        ' Inner markup of a behavior element is not itself a behavior element, so its offsetParent
        ' is tried and takes the focus instead.
        If IsMCEElement(mce_event.srcElement) Then
            mce_DrawFocus((mce_event.srcElement.id))
        Else
            If IsMCEElement(mce_event.srcElement.offsetParent) Then
                mce_DrawFocus((mce_event.srcElement.offsetParent.id))
            End If
        End If
        ' Stops the event from bubbling so enclosing elements do not also handle the same enter.
        mce_event.cancelBubble = True
        DisplayPrompt()
    End Sub

#End Region

#Region "Keyboard and click behaviors"

    ''' <summary>
    ''' Resolves the clicked element the same way as mouse-enter, then selects it. The result is
    ''' True on success, and on an error the message is shown and the result stays False.
    ''' </summary>
    Public Function behavior_Click(ByVal mce_event As mshtml.IHTMLEventObj) As Boolean
        On Error GoTo mce_ErrHandler
        If IsMCEElement(mce_event.srcElement) Then
            mce_DoClick(mce_event.srcElement.id)
        Else
            If IsMCEElement(mce_event.srcElement.offsetParent) Then
                mce_DoClick(mce_event.srcElement.offsetParent.id)
            End If
        End If

        behavior_Click = True
        mce_event.cancelBubble = True
        DisplayPrompt()
        Exit Function
mce_ErrHandler:
        MsgBox(Err.Description)
    End Function

    ''' <summary>
    ''' Remote keys take the same path as keyboard keys, so a remote arrow or OK behaves exactly
    ''' like the matching key.
    ''' </summary>
    Public Sub behavior_RemoteEvent(ByRef keyChar As Long)
        mce_HandleKey(keyChar)
        DisplayPrompt()
    End Sub

    Public Sub behavior_KeyDown(ByVal mce_event As mshtml.IHTMLEventObj)
        mce_HandleKey(mce_event.keyCode)
        mce_event.cancelBubble = True
        DisplayPrompt()
    End Sub

    Public Function behavior_KeyPress(ByVal mce_event As mshtml.IHTMLEventObj) As Boolean
        mce_HandleKey(mce_event.keyCode)
        mce_event.cancelBubble = True
        DisplayPrompt()
        Return False
    End Function

    ''' <summary>
    ''' Works on the focused element rather than the event source. Arrow keys run that element's
    ''' per-direction script before navigating, so the script sees the focus from before the move;
    ''' Enter selects the focused element, and other keys are ignored.
    ''' </summary>
    Private Sub mce_HandleKey(ByRef keyCode As Long)
        On Error GoTo mce_ErrHandler

        ' Marks the input as keyboard so the next mouse-enter is swallowed.
        mce_nMouseEvent = False
        Dim nElement
        nElement = mceWindow.document.all.item(mce_focusElement)
        Select Case keyCode
            Case mce_UpArrow
                If IsDBNull(nElement.getAttribute("onup")) = False Then
                    mceWindow.execScript(nElement.getAttribute("onup"), "vbscript")
                End If
                If mce_autoNavigate Then mce_Navigate(mce_focusElement, "up")

            Case mce_DownArrow
                If IsDBNull(nElement.getAttribute("ondown")) = False Then
                    mceWindow.execScript(nElement.getAttribute("ondown"), "vbscript")
                End If
                If mce_autoNavigate Then mce_Navigate(mce_focusElement, "down")

            Case mce_LeftArrow
                If IsDBNull(nElement.getAttribute("onleft")) = False Then
                    mceWindow.execScript(nElement.getAttribute("onleft"), "vbscript")
                End If
                If mce_autoNavigate Then mce_Navigate(mce_focusElement, "left")

            Case mce_RightArrow
                If IsDBNull(nElement.getAttribute("onright")) = False Then
                    mceWindow.execScript(nElement.getAttribute("onright"), "vbscript")
                End If
                If mce_autoNavigate Then mce_Navigate(mce_focusElement, "right")

            Case mce_OK
                ' OK selects the focused element just as a click on it would, including the select
                ' sound, the onselect script and the select hook.
                mce_DoClick(mce_focusElement)
        End Select
        nElement = Nothing
        Exit Sub
mce_ErrHandler:
        MsgBox(Err.Description)
    End Sub

    ''' <summary>
    ''' Dispatches a selection on the element's behavior name; every path except an error ends with
    ''' the page's select hook.
    ''' </summary>
    Private Sub mce_DoClick(ByRef Elementid As String)
        '<ctr.calsaTecRemove>
        On Error GoTo mce_ErrHandler
        '</ctr.calsaTecRemove>

        Dim scopeElement As Object
        scopeElement = mceWindow.document.all.item(Elementid)

        Select Case TagName(scopeElement)
            Case "spinup"
                ' When an album has focus, spin buttons step through the group in document order;
                ' otherwise they move to the nearest group member on screen.
                If TagName(mceWindow.document.all.item(mce_focusElement)) = "album" Then
                    mce_SpinnerSpin2(Elementid, "up")
                Else
                    mce_SpinnerSpin(Elementid, "up")
                End If
            Case "spindown"
                If TagName(mceWindow.document.all.item(mce_focusElement)) = "album" Then
                    mce_SpinnerSpin2(Elementid, "down")
                Else
                    mce_SpinnerSpin(Elementid, "down")
                End If
            Case "album"
                If mce_selectSound <> "" Then
                    PlaySound(mce_selectSound, 0, SND_FILENAME)
                End If

                If IsDBNull(scopeElement.getAttribute("onselect")) = False Then
                    mceWindow.execScript(scopeElement.getAttribute("onselect"), "vbscript")
                End If

            Case "label"
                ' A label selects the element named in its attach attribute, so clicking the label
                ' acts as clicking that element.
                If IsDBNull(scopeElement.getAttribute("attach")) = False Then
                    With scopeElement
                        mce_DoClick(.getAttribute("attach"))
                    End With
                End If

            Case "checkbox"
                With scopeElement
                    ' Toggles mceselected, then applies the focus class; a newly selected checkbox
                    ' switches on to its focus-selected class and runs onselect, while unchecking
                    ' runs no script.
                    If NotNull(.GetAttribute("mceselected")) = "true" Then
                        scopeElement.setAttribute("mceselected", "false")
                    Else
                        scopeElement.setAttribute("mceselected", "true")
                    End If
                    SetIfNotNull(scopeElement.className, scopeElement.getAttribute("classfocus"))
                    If NotNull(.mceSelected) = "true" Then
                        SetIfNotNull(scopeElement.className, scopeElement.getAttribute("classfocusselected"))

                        If Not IsDBNull(scopeElement.getAttribute("onselect")) Then
                            mceWindow.execScript(scopeElement.getAttribute("onselect"), "vbscript")
                        End If
                    End If
                End With
            Case "buttongroup", "radio"
                If mce_selectSound <> "" Then
                    PlaySound(mce_selectSound, 0, SND_FILENAME)
                End If


                ' Radio behavior: every other behavior element with the same group attribute that
                ' is selected is cleared and given the clicked element's blur class, so at most
                ' one member stays selected.
                Dim groupname As String = scopeElement.getAttribute("group")
                Dim i As Integer
                For i = 0 To mceWindow.document.all.length - 1
                    If IsMCEElement(mceWindow.document.all.item(i)) Then
                        With mceWindow.document.all.item(i)
                            If NotNull(.getAttribute("group")) = groupname And mceWindow.document.all.item(i).id <> scopeElement.id Then
                                If NotNull(.getAttribute("mceselected")) = "true" Then
                                    mceWindow.document.all.item(i).setAttribute("mceselected", "false")
                                    SetIfNotNull(mceWindow.document.all.item(i).className, scopeElement.getAttribute("classblur"))
                                End If
                            End If
                        End With
                    End If
                Next

                ' Marked selected only after the others are cleared, since the loop above skips
                ' this element by id.
                scopeElement.setAttribute("mceselected", "true")

                SetIfNotNull(scopeElement.className, scopeElement.getAttribute("classfocusselected"))
                If Not IsDBNull(scopeElement.getAttribute("onselect")) Then

                    mceWindow.execScript(scopeElement.getAttribute("onselect"), "vbscript")
                End If
            Case Else
                If mce_selectSound <> "" Then
                    PlaySound(mce_selectSound, 0, SND_FILENAME)
                End If

                If IsDBNull(scopeElement.getAttribute("onselect")) = False Then
                    mceWindow.execScript(scopeElement.getAttribute("onselect"), "vbscript")
                End If
        End Select
        ' Runs after the element's own onselect script, so the hook sees the new selection state.
        If mce_hookOnSelect <> "" Then mceWindow.execScript(mce_hookOnSelect, "vbscript")
        scopeElement = Nothing
        Exit Sub
        '<ctr.calsaTecRemove>
mce_ErrHandler:
        MsgBox(Err.Description)
        '</ctr.calsaTecRemove>
    End Sub

#End Region

#End Region

#Region "Focus methods"

    ''' <summary>
    ''' Plays the focus sound, blurs the old element, then styles the new one. Its tagline
    ''' attributes are copied into the tagline areas, with the page defaults when absent. The call
    ''' ends early when the element already has focus.
    ''' </summary>
    Private Sub mce_DrawFocus(ByVal newFocusElementid As String)
        On Error GoTo mce_ErrHandler
        If mce_focusSound <> "" Then
            PlaySound(mce_focusSound, 0, SND_FILENAME)
        End If

        ' The id stored in mce_focusElement is read back from the element, not taken from the
        ' argument.
        Dim nfocusElement = mceWindow.document.all.item(newFocusElementid)
        If mce_focusElement <> "" Then
            If mce_focusElement = nfocusElement.id Then Exit Sub
            mce_DrawBlur((mce_focusElement))
        End If
        mce_focusElement = nfocusElement.id
        With nfocusElement
            ' Applies the focus class, then the focus-selected class over it when the element is
            ' selected, so selected buttons keep showing as selected while focused.
            SetIfNotNull(.className, .getAttribute("classfocus"))

            'SPECIAL STITCH FOR BUTTON GROUPS
            If NotNull(.getattribute("mceSelected")) = "true" Then
                SetIfNotNull(.className, .getAttribute("classfocusselected"))
            End If
        End With
        'Experimental - setting spinners to legacy data
        If Not IsDBNull(nfocusElement.getAttribute("group")) Then
            ' Members of a group refresh their spinner, so the "n of m" text follows the focus.
            mce_SpinnerUpdate(nfocusElement.id)
        End If


        'New code to add focus event hook
        If Not mce_hookOnFocus = "" Then mceWindow.execScript(mce_hookOnFocus, "vbscript")
        If Not IsDBNull(nfocusElement.getAttribute("tagline")) Then
            ' Goes through the tagline property, which ignores a missing tagline element.
            tagline = nfocusElement.getAttribute("tagline")
        Else
            tagline = mce_tagline_default
        End If
        If Not IsDBNull(nfocusElement.getAttribute("subtagline")) Then
            subtagline = nfocusElement.getAttribute("subtagline")
        Else
            subtagline = mce_subtagline_default
        End If
        GuiFocus(nfocusElement)
        nfocusElement = Nothing
        Exit Sub
mce_ErrHandler:
        MsgBox(Err.Description, , "Focus")
    End Sub
    ''' <summary>
    ''' Moves the browser's own focus to the element; elements that cannot take focus throw, and the
    ''' error is ignored because the visual focus is already drawn.
    ''' </summary>
    Private Sub GuiFocus(ByVal element As Object)
        Try
            element.focus()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Reverses mce_DrawFocus's styling, using the blur-selected class for selected buttons;
    ''' elements without the behavior property are left alone.
    ''' </summary>
    Private Sub mce_DrawBlur(ByRef elementid As String)
        On Error GoTo mce_ErrHandler

        Dim nfocusElement = mceWindow.document.all.item(elementid)

        If IsMCEElement(nfocusElement) Then
            With nfocusElement

                SetIfNotNull(.className, .getAttribute("classblur"))

                'SPECIAL STITCH FOR BUTTON GROUPS
                If NotNull(.getattribute("mceselected")) = "true" Then
                    SetIfNotNull(.className, .getAttribute("classblurselected"))
                End If
            End With
        End If
        nfocusElement = Nothing
        Exit Sub
mce_ErrHandler:
        MsgBox(Err.Description, , "Blur")
    End Sub

#End Region

#Region "spins"
    ''' <summary>
    ''' Accepts either a group member (using its group) or a spinner (using its attach). It writes
    ''' "index of count" into the first spinner attached to that group. Example: the third of five
    ''' group members gives "3 of 5".
    ''' </summary>
    Private Sub mce_SpinnerUpdate(ByVal id As String)
        Dim groupname As String
        If IsDBNull(mceWindow.document.all.item(id).getAttribute("group")) Then
            groupname = mceWindow.document.all.item(id).getAttribute("attach")
        Else
            groupname = mceWindow.document.all.item(id).getAttribute("group")
        End If
        On Error GoTo mce_ErrHandler
        Dim i, groupcount, groupindex
        Dim cElement
        Dim result
        For i = 0 To mceWindow.document.all.length - 1
            cElement = mceWindow.document.all.item(i)
            If IsMCEElement(cElement) Then
                If TagName(cElement) = "spinner" Then

                    If Not IsDBNull(cElement.GetAttribute("attach")) Then
                        If cElement.GetAttribute("attach") = groupname Then

                            groupcount = mce_groupCount(groupname)
                            groupindex = mce_groupIndex(groupname, id)
                            result = FormatNumber(groupindex, 0) + " of " + FormatNumber(groupcount, 0)
                            cElement.innerText = result
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next
        Exit Sub
mce_ErrHandler:
        MsgBox(Err.Description, , "spinner update")
    End Sub
    ''' <summary>
    ''' Returns the 1-based position of id among all elements whose group attribute equals name, in
    ''' document order, counting elements with or without the behavior property.
    ''' </summary>
    Private Function mce_groupIndex(ByRef name As String, ByRef id As String) As Integer
        On Error GoTo mce_ErrHandler
        Dim cElement
        Dim runner = 0
        Dim i As Integer
        For i = 0 To (mceWindow.document.all.length - 1)
            cElement = mceWindow.document.all.item(i)
            If Not IsDBNull(cElement.getAttribute("group")) Then
                If cElement.getAttribute("group") = name Then

                    runner = runner + 1
                    If cElement.id = id Then Exit For
                End If
            End If
        Next i
        Return runner
mce_ErrHandler:
        MsgBox(Err.Description, , "group index")
    End Function
    ''' <summary>
    ''' Counts every element in the document whose group attribute equals name; the result is the
    ''' "of m" part of the spinner text.
    ''' </summary>
    Private Function mce_groupCount(ByRef name As String)
        Dim cElement
        Dim runner = 0
        Dim i As Integer
        For i = 0 To (mceWindow.document.all.length - 1)

            cElement = mceWindow.document.all.item(i)

            If Not IsDBNull(cElement.getAttribute("group")) Then
                If cElement.getAttribute("group") = name Then
                    runner = runner + 1
                End If
            End If
        Next i
        Return runner
    End Function
    ''' <summary>
    ''' Steps focus to the next or previous element in document order that shares the focused
    ''' element's group. It acts only when the spin button's attach names that group, and it stops
    ''' at either end without wrapping.
    ''' </summary>
    Private Sub mce_SpinnerSpin2(ByRef element As String, ByRef direction As String)
        Dim focusElementid
        focusElementid = mce_focusElement
        Dim ctrlGroup As String
        With mceWindow.document.all.item(focusElementid)
            ctrlGroup = NotNull(.getAttribute("group"))
        End With
        Select Case ctrlGroup 'If we are not focused on a spinner return now
            Case ""
                Exit Sub
            Case Else
                Select Case ctrlGroup  'Check to see if the spinner is currently focused on is the correct one
                    Case NotNull(mceWindow.document.all.item(element).getAttribute("attach"))
                        Dim i, ii, newElement
                        For i = 0 To mceWindow.document.all.length - 1
                            ' Finds the document index of the focused element, the starting point
                            ' for the scan in either direction.
                            If NotNull(mceWindow.document.all.item(i).id) = focusElementid Then
                                Exit For
                            End If
                        Next
                        Select Case direction
                            Case "down"
                                For ii = i + 1 To mceWindow.document.all.length - 1
                                    If NotNull(mceWindow.document.all.item(ii).getattribute("group")) = ctrlGroup Then
                                        newElement = NotNull(mceWindow.document.all.item(ii).id)
                                        Exit For
                                    End If
                                Next
                            Case "up"
                                For ii = i - 1 To 0 Step -1
                                    If NotNull(mceWindow.document.all.item(ii).getattribute("group")) = ctrlGroup Then
                                        newElement = NotNull(mceWindow.document.all.item(ii).id)
                                        Exit For
                                    End If
                                Next
                        End Select
                        ' newElement is still unset when no further member exists, which equals ""
                        ' here, so focus stays put at the ends of the group.
                        If newElement = "" Then
                            Exit Sub
                        End If
                        mce_DrawFocus((newElement))
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Moves focus to the nearest element on screen in the given direction, and only when that
    ''' element belongs to the same group as the focused element; otherwise focus stays where it is.
    ''' </summary>
    Private Sub mce_SpinnerSpin(ByRef element As String, ByRef direction As String)
        '<ctr.calsaTecRemove>
        On Error GoTo mce_ErrHandler
        '</ctr.calsaTecRemove>

        Dim focusElementid
        focusElementid = mce_focusElement
        Dim ctrlGroup As String
        With mceWindow.document.all.item(focusElementid)
            ctrlGroup = NotNull(.getAttribute("group"))
        End With
        Select Case ctrlGroup 'If we are not focused on a spinner return now
            Case ""
                Exit Sub
            Case Else
                Select Case ctrlGroup  'Check to see if the spinner is currently focused on is the correct one

                    Case NotNull(mceWindow.document.all.item(element).getAttribute("attach"))
                        ' The geometric scan can land outside the group, which is why the group is
                        ' checked again before focus moves.
                        Dim newElement = mce_ScanFrom(focusElementid, direction)
                        If newElement = "" Then
                            Exit Sub
                        End If
                        Select Case ctrlGroup
                            Case NotNull(mceWindow.document.all.item(newElement).getAttribute("group"))
                                mce_DrawFocus((newElement))
                        End Select

                End Select

        End Select
        Exit Sub
        '<ctr.calsaTecRemove>
mce_ErrHandler:
        MsgBox(Err.Description)
        '</ctr.calsaTecRemove>
    End Sub
#End Region

#Region "Smart navigation"

    ''' <summary>
    ''' Moves focus only when mce_ScanFrom finds a target; at the edge of the layout, focus stays
    ''' where it is.
    ''' </summary>
    Private Function mce_Navigate(ByRef elementid As String, ByRef direction As String)
        '<ctr.calsaTecRemove>
        On Error GoTo mce_ErrHandler
        '</ctr.calsaTecRemove>

        Dim newElement As String
        newElement = mce_ScanFrom(elementid, direction)
        If newElement <> "" Then
            mce_DrawFocus((newElement))
        End If

        Exit Function
        '<ctr.calsaTecRemove>
mce_ErrHandler:
        MsgBox(Err.Description)
        '</ctr.calsaTecRemove>

    End Function

    ''' <summary>
    ''' Finds the id of the nearest navigable element beyond the start element's edge in the given
    ''' direction, or "" when none is found.
    ''' </summary>
    Private Function mce_ScanFrom(ByRef elementid As String, ByRef direction As String) As String
        '<ctr.calsaTecRemove>
        On Error GoTo mce_ErrHandler
        '</ctr.calsaTecRemove>

        Dim nearestID As String = ""
        Dim nfocusElement = mceWindow.document.all.item(elementid)

        Dim startX As Double = 0
        Dim startY As Double = 0

        Select Case direction
            Case "up"
                ' The start point is the middle of the edge facing the direction: top centre for
                ' up, bottom centre for down, left middle for left and right middle for right, in
                ' body coordinates.
                startX = mce_absoluteLeft(nfocusElement) + Int(nfocusElement.clientWidth / 2)
                startY = mce_absoluteTop(nfocusElement)
            Case "down"
                startX = mce_absoluteLeft(nfocusElement) + Int(nfocusElement.clientWidth / 2)
                startY = mce_absoluteTop(nfocusElement) + nfocusElement.clientHeight
            Case "left"
                startX = mce_absoluteLeft(nfocusElement)
                startY = mce_absoluteTop(nfocusElement) + Int(nfocusElement.clientHeight / 2)
            Case "right"
                startX = mce_absoluteLeft(nfocusElement) + nfocusElement.clientWidth
                startY = mce_absoluteTop(nfocusElement) + Int(nfocusElement.clientHeight / 2)
        End Select
        ' When the start element has no behavior property, the scan starts from the page edge
        ' opposite the direction, so up starts from the bottom and left from the right.
        If Not IsMCEElement(nfocusElement) Then
            Select Case direction
                Case "up"
                    startX = 0
                    startY = mceWindow.document.body.clientHeight + mceWindow.document.body.clientTop

                Case "down"
                    startX = 0
                    startY = 0

                Case "left"
                    startX = mceWindow.document.body.clientWidth + mceWindow.document.body.clientLeft
                    startY = 0

                Case "right"
                    startX = 0
                    startY = 0
            End Select
        End If
        If mce_autoNavigatememory = True Then
            ' With memory on, a target stored by an earlier scan is returned at once, even if the
            ' layout has changed since then.
            If nfocusElement.getAttribute("navigate" + direction) <> "" Then
                Return nfocusElement.getAttribute("navigate" + direction)
            End If
        End If

        Dim distance, minDistance As Integer
        ' Candidates farther than 32767 pixels in Manhattan distance are never chosen.
        minDistance = 32767
        Dim element As Object, eX As Double
        Dim eY As Double
        Dim elementName
        Dim isCloser As Boolean
        Dim i As Integer

        For i = 0 To mceWindow.document.body.all.length - 1
            element = mceWindow.document.body.all.item(i)
            If IsMCEElement(element) Then
                elementName = TagName(element)
                ' Labels, spinners, spin buttons, taglines and titles are never navigation
                ' targets.
                If Not elementName = "label" Then
                    If Not elementName = "spinner" Then
                        If Not elementName = "spinup" Then
                            If Not elementName = "spindown" Then
                                If Not elementName = "tagline" Then
                                    If Not elementName = "subtagline" Then
                                        If Not elementName = "title" Then
                                            If Not elementName = "subtitle" Then
                                                isCloser = False
                                                Select Case direction
                                                    Case "up"
                                                        ' Each candidate is measured at the midpoint of its
                                                        ' edge facing the start, and must lie strictly
                                                        ' beyond the start point on the movement axis, which
                                                        ' excludes the start element itself.
                                                        eX = mce_absoluteLeft(element) + Int(element.clientwidth / 2)
                                                        eY = mce_absoluteTop(element) + element.clientheight
                                                        isCloser = eY < startY
                                                    Case "down"
                                                        eX = mce_absoluteLeft(element) + Int(element.clientWidth / 2)
                                                        eY = mce_absoluteTop(element)
                                                        isCloser = eY > startY
                                                    Case "left"
                                                        eX = mce_absoluteLeft(element) + element.clientWidth
                                                        eY = mce_absoluteTop(element) + Int(element.clientHeight / 2)
                                                        isCloser = eX < startX

                                                    Case "right"
                                                        eX = mce_absoluteLeft(element)
                                                        eY = mce_absoluteTop(element) + Int(element.clientHeight / 2)
                                                        isCloser = eX > startX
                                                End Select
                                                If isCloser Then
                                                    ' Manhattan distance. Example moving down from
                                                    ' (100,200): a candidate whose top centre is at
                                                    ' (100,260) scores 60 and beats one at (180,230),
                                                    ' which scores 110. On a tie, the element earlier in
                                                    ' document order wins because the comparison is
                                                    ' strict.
                                                    distance = Math.Abs(startY - eY) + Math.Abs(startX - eX)
                                                    If distance < minDistance Then
                                                        minDistance = distance
                                                        nearestID = element.id
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If mce_autoNavigatememory Then
            If nearestID <> "" Then
                nfocusElement.setAttribute("navigate" + direction, nearestID)
            End If
        End If
        nfocusElement = Nothing
        element = Nothing
        Return nearestID
        '<ctr.calsaTecRemove>
mce_ErrHandler:
        MsgBox(Err.Description)
        Exit Function
        '</ctr.calsaTecRemove>
    End Function

    ''' <summary>
    ''' Adds up offsetLeft along the offsetParent chain, minus each ancestor's horizontal scroll,
    ''' until BODY is reached, giving a position in body coordinates that matches the page-edge
    ''' start values in mce_ScanFrom.
    ''' </summary>
    Private Function mce_absoluteLeft(ByRef element) As Integer
        '<ctr.calsaTecRemove>
        On Error GoTo mce_ErrHandler
        '</ctr.calsaTecRemove>

        Dim curelement
        Dim result
        result = element.offsetLeft

        If IsDBNull(element.offsetParent) Then
            Return 0
        End If

        curelement = element.offsetParent
        Do While Not curelement.tagname = "BODY"
            result = result + curelement.offsetLeft
            result = result - curelement.scrollLeft
            curelement = curelement.offsetParent
        Loop
        Return result
        '<ctr.calsaTecRemove>
mce_ErrHandler:
        MsgBox(Err.Description)
        Exit Function
        '</ctr.calsaTecRemove>
    End Function

    ''' <summary>
    ''' Same as mce_absoluteLeft on the vertical axis, using offsetTop and scrollTop.
    ''' </summary>
    Private Function mce_absoluteTop(ByRef element) As Integer
        '<ctr.calsaTecRemove>
        On Error GoTo mce_ErrHandler
        '</ctr.calsaTecRemove>

        Dim curelement
        Dim result
        result = element.offsetTop

        If IsDBNull(element.offsetParent) Then
            Return 0
        End If

        curelement = element.offsetParent
        Do While Not curelement.tagname = "BODY"
            result = result + curelement.offsetTop
            result = result - curelement.scrollTop
            curelement = curelement.offsetParent
        Loop
        Return result
        '<ctr.calsaTecRemove>
mce_ErrHandler:
        MsgBox(Err.Description)
        Exit Function
        '</ctr.calsaTecRemove>
    End Function

#End Region

#Region "Prompting"

    ''' <summary>
    ''' One-shot message set by ServiceCallback; it stays empty unless an update was found.
    ''' </summary>
    Private PromptMessage As String = ""

    ''' <summary>
    ''' Shows the message through the host's MediaCenter.Dialog, falls back to a plain message box
    ''' when the host does not provide it, and clears it so it appears once.
    ''' </summary>
    Private Sub DisplayPrompt()
        If PromptMessage <> "" Then
            Try
                mceWindow.external.MediaCenter.Dialog(PromptMessage, "Media Center", 1, 5, False)
            Catch
                MsgBox(PromptMessage, vbInformation, "Media Center")
            End Try
            PromptMessage = ""
        End If
    End Sub

#End Region

#Region "shared mce methods"

    ''' <summary>
    ''' The one test used everywhere for whether an element takes part: its current style carries
    ''' the custom behavior property.
    ''' </summary>
    Private Function IsMCEElement(ByRef element)
        Dim cName = element.currentstyle.GetAttribute("calsatec-behavior")
        If Not IsDBNull(cName) Then

            IsMCEElement = True
        Else
            IsMCEElement = False
        End If
    End Function

    ''' <summary>
    ''' Returns the behavior property's value, such as "radio" or "spinup", or "" for ordinary
    ''' elements; all dispatching in the class is done on this value.
    ''' </summary>
    Private Function TagName(ByRef element)
        Dim cName = element.currentstyle.GetAttribute("calsatec-behavior")
        If Not IsDBNull(cName) Then
            TagName = element.currentstyle.GetAttribute("calsatec-behavior")
        Else
            TagName = ""
        End If
    End Function

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Turns DBNull, which getAttribute and currentStyle return for missing attributes, into "", so
    ''' comparisons can be written without null checks.
    ''' </summary>
    Private Function NotNull(ByRef Obj As Object) As String
        If IsDBNull(Obj) Then
            Return ""
        Else
            Return Obj
        End If
    End Function

    ''' <summary>
    ''' Keeps the first word of a two-word class and its space and replaces the rest, so "mceradio
    ''' mceRadioBlur" with "mceRadioFocus" becomes "mceradio mceRadioFocus". A single-word class is
    ''' replaced whole, and a DBNull source leaves Target as it is. Because Target is ByRef, passing
    ''' an element's className writes the result back to the element.
    ''' </summary>
    Private Sub SetIfNotNull(ByRef Target As Object, ByVal Source As Object)
        If Not IsDBNull(Source) Then
            If InStr(Target, " ") <> 0 Then
                Target = Left(Target, InStr(Target, " ")) + Source
            Else
                Target = Source
            End If
        End If
    End Sub

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Base64-decodes the input and decrypts it with DES in the provider's default mode and
    ''' padding, using the first eight UTF-8 bytes of the key and a fixed eight-byte IV. Any
    ''' failure, such as bad Base64, a key shorter than eight bytes or bad padding, returns the
    ''' exception text instead of throwing.
    ''' </summary>
    Public Function Decrypt(ByVal stringToDecrypt As String, _
       ByVal sEncryptionKey As String) As String

        Dim key() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, _
                                       &HAB, &HCD, &HEF}
        Dim inputByteArray(stringToDecrypt.Length) As Byte

        Try
            key = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            Dim des As New  _
            System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, _
                 des.CreateDecryptor(key, IV), _
                 System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock processes the last block and removes the padding; without it the
            ' final plain-text bytes would be missing from the stream.
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = _
                  System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Inverse of Decrypt with the same key handling and IV, returning Base64, so
    ''' Decrypt(Encrypt(s, k), k) gives s back; failures also return the exception text.
    ''' </summary>
    Public Function Encrypt(ByVal stringToEncrypt As String, _
       ByVal SEncryptionKey As String) As String
        Dim key() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, _
                                       &HAB, &HCD, &HEF}
        Try
            key = System.Text.Encoding.UTF8.GetBytes(Left(SEncryptionKey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim inputByteArray() As Byte
            inputByteArray = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, _
              des.CreateEncryptor(key, IV), _
              System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

#End Region

#Region "Object Safety"

    Private Sub GetInterfaceSafetyOptions(ByRef riid As Guid, ByRef pdwSupportedOptions As Integer, ByRef pdwEnabledOptions As Integer) Implements IObjectSafety.GetInterfaceSafetyOptions

    End Sub

    Private Sub SetInterfaceSafetyOptions(ByRef riid As Guid, ByVal dwOptionsSetMask As Integer, ByVal dwEnabledOptions As Integer) Implements IObjectSafety.SetInterfaceSafetyOptions

    End Sub

#End Region

End Class
