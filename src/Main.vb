' Runs user-listed shell commands when Windows suspends or resumes, and registers itself to start
' with Windows. The constructor subscribes to the system power-mode event, and the load handler
' writes the startup entry. On each event, the handler reads SuspendCommands.txt or
' ResumeCommands.txt from the program's folder and starts each non-blank line hidden. Errors are
' shown in message boxes instead of stopping the program.
Imports Microsoft.Win32
Imports System.IO


Class Main

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 
        AddHandler SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
    End Sub

    private sub Main_Load(sender as Object, e as EventArgs) Handles MyBase.Load

        ' Runs on every load, so the Run entry is rewritten each time with the current executable
        ' path.
        SetAutorunAtStartup (True)
    End Sub

    private sub SetAutorunAtStartup(ByVal Autorun as Boolean)

        Dim AutorunKey as RegistryKey

        Try
            If Autorun = True Then
                ' Writing under LocalMachine needs administrator rights. A denied write, or a
                ' missing key (OpenSubKey returns Nothing), throws an exception that the Catch
                ' reports.
                AutorunKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                AutorunKey.SetValue("PowerEvent", Application.ExecutablePath)
            Else
                AutorunKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                AutorunKey.DeleteValue("PowerEvent")
            End If
            AutorunKey.Close
        Catch ex as Exception
            MsgBox ("Autorun error: " & ex.Message ,MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SystemEvents_PowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs) 
        If e.Mode = PowerModes.Suspend Then

            Try
                ' If the file is missing, this throws, the outer Catch shows the message, and no
                ' command runs.
                Dim SuspendCommands As New StreamReader(My.Application.Info.DirectoryPath & "\SuspendCommands.txt")
                Dim i as Integer = 0
                While SuspendCommands.EndOfStream = False

                    Dim SuspendCommand As String = SuspendCommands.ReadLine
                    SuspendCommand = SuspendCommand.Trim
                    i += 1
                    If SuspendCommand.Length > 0 Then
                        Try 
                            ' Wait is False, so each command starts without waiting for the
                            ' previous one. A failing line is reported and the loop continues.
                            Shell (SuspendCommand, AppWinStyle.Hide, False)
                        Catch ex as Exception
                            MsgBox ("Command error at line: " & i & vbCrLf & ex.Message ,MsgBoxStyle.Critical)
                        End Try
                    End If
                End While
                SuspendCommands.Close
            Catch ex as Exception
                MsgBox (ex.Message ,MsgBoxStyle.Critical)
            End Try

        ElseIf e.Mode = PowerModes.Resume Then
            ' MsgBox is modal, so the resume commands start only after this message is dismissed.
            MsgBox("This is the DEMO version of PowerEvent. This message will be removed in full version." & vbCrLf & "Please mail to author@mail.example with ""PowerEvent"" in subject to obtain the full version." & vbCrLf & vbCrLf & "Thanks for using this program!", MsgBoxStyle.Information)

            Try
                Dim ResumeCommands As New StreamReader(My.Application.Info.DirectoryPath & "\ResumeCommands.txt")
                Dim i as Integer = 0
                While ResumeCommands.EndOfStream = False
                    Dim ResumeCommand As String = ResumeCommands.ReadLine
                    ResumeCommand = ResumeCommand.Trim
                    i += 1
                    If ResumeCommand.Length > 0 Then
                        Try 
                            Shell (ResumeCommand, AppWinStyle.Hide, False)
                        Catch ex as Exception
                            MsgBox ("Command error at line: " & i & vbCrLf & ex.Message ,MsgBoxStyle.Critical)
                        End Try
                    End If
                End While
                ResumeCommands.Close
            Catch ex as Exception
                MsgBox (ex.Message ,MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

End Class
