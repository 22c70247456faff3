' Drives HelpForm.Main as the program runs: on an STA thread, with HelpOptions.cfg where the program keeps it.
Public Class HelpFormTests

    ''' <summary>
    ''' The program reads and writes this same per-user file, so each test that depends on saved
    ''' options writes or deletes it before calling Start.
    ''' </summary>
    Private ReadOnly CfgPath As String = Path.Combine(Application.LocalUserAppDataPath, "HelpOptions.cfg")
    ''' <summary>
    ''' Climbs four directories from the test output folder to reach the guide page in the source
    ''' tree.
    ''' </summary>
    Private ReadOnly PagePath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "Help", "Adaptive Modeler User's Guide.htm"))

    ''' <summary>
    ''' Holds what one Start produces: Main's thread, the new window if one was seen, and any
    ''' exception Main threw.
    ''' </summary>
    Private Class Run
        Public Thread As Thread
        Public Form As HelpForm
        Public Failure As Exception
    End Class

    ' Starts Main on its own thread and waits until its new window is open (or Main has failed).
    Private Function Start(ParamArray args() As String) As Run
        Dim r As New Run()
        ' Snapshot of the already open windows, so a window from an earlier run that is still
        ' listed is not taken for the new one.
        Dim earlier = Application.OpenForms.Cast(Of Form)().ToList()
        r.Thread = New Thread(Sub()
                                  Try
                                      HelpForm.Main(args)
                                  Catch ex As Exception
                                      r.Failure = ex
                                  End Try
                              End Sub)
        ' WinForms windows must be created on a single-threaded apartment thread.
        r.Thread.SetApartmentState(ApartmentState.STA)
        r.Thread.Start()
        Dim deadline = DateTime.Now.AddSeconds(20)
        ' Polling ends when a window is found, when Main's thread has ended (it failed or returned
        ' without a window), or after 20 seconds; Form can still be Nothing, and OpenBounds
        ' asserts against that.
        Do While r.Form Is Nothing AndAlso r.Thread.IsAlive AndAlso DateTime.Now < deadline
            For Each f As Form In Application.OpenForms
                ' A created handle is needed before Invoke can be called on the form.
                If TypeOf f Is HelpForm AndAlso f.IsHandleCreated AndAlso Not earlier.Contains(f) Then r.Form = CType(f, HelpForm)
            Next
            Thread.Sleep(50)
        Loop
        Return r
    End Function

    Private Function OpenBounds(r As Run) As Rectangle
        Assert.Null(r.Failure)
        Assert.NotNull(r.Form)
        ' The form belongs to Main's thread, so its bounds are read through Invoke.
        Return CType(r.Form.Invoke(Function() r.Form.Bounds), Rectangle)
    End Function

    Private Sub Close(r As Run)
        r.Form.Invoke(Sub() r.Form.Close())
        ' Waiting for Main to return means anything it does after its window closes is finished
        ' before the next Start.
        Assert.True(r.Thread.Join(20000))
        Assert.Null(r.Failure)
    End Sub

    Private Function DefaultBounds() As Rectangle
        Dim display = Screen.PrimaryScreen.Bounds
        ' On a 1920×1080 display this gives (660, 240, 600, 600); if a dimension is under 600,
        ' that coordinate is clamped to 0.
        Return New Rectangle(Math.Max(CInt(display.Width / 2.0 - 300), 0), Math.Max(CInt(display.Height / 2.0 - 300), 0), 600, 600)
    End Function

    Private Sub WriteCfg(contents As Object)
        Using strm = File.Create(CfgPath)
            Call New BinaryFormatter().Serialize(strm, contents)
        End Using
    End Sub

    Private Function SavedBounds() As Rectangle
        Using strm = File.OpenRead(CfgPath)
            ' Throws if the file holds another type.
            Dim saved = CType(New BinaryFormatter().Deserialize(strm), Options)
            Return New Rectangle(saved.WindowLocation, New Size(saved.WindowWidth, saved.WindowHeight))
        End Using
    End Function

    <Fact>
    Public Sub NoArgumentOpensTheWindow()
        Dim r = Start()
        OpenBounds(r)
        Close(r)
    End Sub

    <Fact>
    Public Sub SizeAndPlaceAreRememberedBetweenRuns()
        File.Delete(CfgPath)
        Dim moved As New Rectangle(30, 40, 500, 400)
        Dim r = Start(PagePath)
        OpenBounds(r)
        r.Form.Invoke(Sub() r.Form.Bounds = moved)
        Close(r)
        r = Start(PagePath)
        Assert.Equal(moved, OpenBounds(r))
        Close(r)
    End Sub

    ' A first run (no file), an unreadable file, and one holding another type give the default window,
    ' and the file is (re)written to hold them.
    <Theory>
    <InlineData("none")>
    <InlineData("text")>
    <InlineData("other type")>
    Public Sub AMissingOrUnreadableFileGivesTheDefaultsAndIsWritten(cfg As String)
        Select Case cfg
            Case "none" : File.Delete(CfgPath)
            Case "text" : File.WriteAllText(CfgPath, "not an options file")
            ' A readable serialized file that holds something other than Options.
            Case Else : WriteCfg(New List(Of String) From {"not", "options"})
        End Select
        Dim r = Start(PagePath)
        Assert.Equal(DefaultBounds(), OpenBounds(r))
        Assert.Equal(DefaultBounds(), SavedBounds())
        Close(r)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub AnOffScreenPlaceIsReset(beyondWidth As Boolean)
        Dim display = Screen.PrimaryScreen.Bounds
        Dim saved As New Options()
        saved.WindowWidth = 300
        saved.WindowHeight = 200
        ' The window's corner sits 49 pixels inside the right or bottom edge; on a 1920-wide
        ' display x is 1871.
        saved.WindowLocation = If(beyondWidth, New Point(display.Width - 49, 10), New Point(10, display.Height - 49))
        WriteCfg(saved)
        Dim r = Start(PagePath)
        ' Only the off-screen coordinate is reset to 0; the other coordinate and the saved size
        ' are kept.
        Assert.Equal(New Rectangle(If(beyondWidth, 0, 10), If(beyondWidth, 10, 0), 300, 200), OpenBounds(r))
        Close(r)
    End Sub

    <Fact>
    Public Sub ARelativePathOpensTheWindow()
        ' Only checks that a window opens for a path given relative to the current directory.
        Dim r = Start(Path.Combine("Help", "page.htm"))
        OpenBounds(r)
        Close(r)
    End Sub

End Class
