Option Strict On
Option Explicit On
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Public Class HelpForm

    Public MyOptions As Options

    <STAThread()> _
    Public Shared Function Main(ByVal CmdArgs() As String) As Integer
        Application.EnableVisualStyles()
        Dim MainForm As New HelpForm()
        Dim FilePath As String
        Dim strm As Stream
        Dim FileExists As Boolean
        With MainForm

            Dim DataError As Boolean = False

            'Try to open the options file
            Try
                ' Existence is checked before the open below, because OpenOrCreate creates the
                ' file and would make a first run look like an existing one.
                FileExists = File.Exists(Path.Combine(Application.LocalUserAppDataPath, "HelpOptions.cfg"))

                'Create the directory if it does not exist but allow the exception handler to catch any errors (eg if no permission to create directory)
                If Not FileExists AndAlso Not Directory.Exists(Application.LocalUserAppDataPath) Then
                    Directory.CreateDirectory(Application.LocalUserAppDataPath)
                End If
                'now open (or create) the file
                strm = File.Open(Path.Combine(Application.LocalUserAppDataPath, "HelpOptions.cfg"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            Catch ex As Exception
                DataError = True
            End Try

            'If the options file exists then de-serialise it (opens the stream)
            If Not DataError Then
                If FileExists Then

                    Dim bf As New BinaryFormatter()
                    bf.Binder = New OptionsBinder()

                    Try
                        ' If this fails, MyOptions stays Nothing and the defaults are created and
                        ' saved further down.
                        .MyOptions = CType(bf.Deserialize(strm), Options)
                    Catch ex As Exception
                    End Try

                Else
                    'if the data file did not exist then create the default options and save the file (opens the stream)
                    .MyOptions = New Options()
                    Dim bf As New BinaryFormatter()
                    Try
                        bf.Serialize(strm, .MyOptions)
                    Catch ex As Exception
                    End Try

                End If
            End If

            'now close the stream
            If strm IsNot Nothing Then strm.Close()

            ' This covers every failed path: no folder access, an unreadable file, or a type the
            ' binder rejected.
            If IsNothing(.MyOptions) Then
                .MyOptions = New Options
                .SaveOptions()
            End If

            ' UBound + 1 is the argument count, so with no arguments the bundled user guide is
            ' opened.
            If UBound(CmdArgs) + 1 < 1 Then
                Dim AppDir As String
                If Application.StartupPath.EndsWith(Path.DirectorySeparatorChar & "Debug") Then
                    ' Ten characters strips a trailing "\bin\Debug", e.g. "C:\App\bin\Debug" gives
                    ' "C:\App"; otherwise four characters strips a folder such as "\bin".
                    AppDir = Application.StartupPath.Remove(Len(Application.StartupPath) - 10, 10)
                Else
                    AppDir = Application.StartupPath.Remove(Len(Application.StartupPath) - 4, 4)
                End If
                FilePath = Path.Combine(AppDir, "Help" & Path.DirectorySeparatorChar & "Adaptive Modeler User's Guide.htm")

            Else
                FilePath = CmdArgs(0)
                ' A relative path is taken from the current folder.
                If Not Uri.TryCreate(FilePath, UriKind.Absolute, Nothing) Then FilePath = Path.GetFullPath(FilePath)
            End If

            .WebBrowser1.Url = New System.Uri(FilePath, UriKind.Absolute)

            ' Just in case screen size has been changed (or for first run) then recalculate screen position and move the window
            If .MyOptions.WindowLocation.X > My.Computer.Screen.Bounds.Width - 50 Then
                .MyOptions.WindowLocation.X = 0
            End If
            If .MyOptions.WindowLocation.Y > My.Computer.Screen.Bounds.Height - 50 Then
                .MyOptions.WindowLocation.Y = 0
            End If

            'set the windows form size and location from saved values (default or previously set)
            ' note if opening to a form with different resolution then the screen positions can be scrolled out of range
            .Width = .MyOptions.WindowWidth
            .Height = .MyOptions.WindowHeight
            .Location = .MyOptions.WindowLocation

            .Show()
            Application.Run(MainForm)

        End With

    End Function


    Public Sub SaveOptions()

        Dim bf As New BinaryFormatter()
        Try
            Dim strm As Stream = File.Open(Path.Combine(Application.LocalUserAppDataPath, "HelpOptions.cfg"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            bf.Serialize(strm, MyOptions)
            strm.Close()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub HelpForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim WinSizeLoc As Boolean = False
        ' save screen size and location in options if required before closing
        With MyOptions
            ' Only the normal state is stored, so minimised or maximised bounds never replace the
            ' saved size.
            If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
                ' Compared before the fields are overwritten; the file is rewritten only on a
                ' change.
                If .WindowWidth <> Me.Width OrElse .WindowHeight <> Me.Height OrElse .WindowLocation <> Me.Location Then
                    WinSizeLoc = True
                End If
                .WindowWidth = Me.Width
                .WindowHeight = Me.Height
                .WindowLocation = Me.Location
            End If
        End With

        'save options only if size or position has changed
        If WinSizeLoc Then SaveOptions()

        ' Clean up
        If Not IsNothing(WebBrowser1) Then WebBrowser1.Dispose()
    End Sub

End Class

' Only allows the types stored in the options file to be read back
Friend NotInheritable Class OptionsBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        ' Only the type name is matched, not the assembly. Any other type throws, so the stored
        ' data can only hold Options and its Point field.
        If typeName = GetType(Options).FullName Then Return GetType(Options)
        If typeName = GetType(Point).FullName Then Return GetType(Point)
        Throw New SerializationException("Unexpected type in options file: " & typeName)
    End Function

End Class

<Serializable()> Public Class Options
    ' This class is used to hold the specified options
    Public WindowWidth As Integer        'default width
    Public WindowHeight As Integer        'default height
    Public WindowLocation As Point     'default location

    'divided by 2.0 to ensure answer is a double, CInt then rounds to the nearest integer (ie up or down!)
    Public Sub New()
        WindowWidth = 600
        WindowHeight = 600
        ' The default window is centred, e.g. a 1920 x 1080 screen gives (660, 240); on a screen
        ' smaller than 600 pixels it is clamped to 0.
        WindowLocation = New Point(Math.Max(CInt(My.Computer.Screen.Bounds.Width / 2.0 - WindowWidth / 2.0), 0), Math.Max(CInt(My.Computer.Screen.Bounds.Height / 2.0 - WindowHeight / 2.0), 0))
    End Sub

End Class
