''' <summary>
''' Provides the program's entry point, which queues any command-line arguments and then runs the
''' main form, plus a helper that ends processes by name, showing any exception in a message box.
''' </summary>
Module modMain
    Sub KillProcess(ByVal strProcess As String)
        Try
            Dim p As Process

            ' Each matching process is first asked to close its main window, and is killed only if
            ' it is still running.
            For Each p In Process.GetProcessesByName(strProcess)
                p.CloseMainWindow()

                If Not p.HasExited Then
                    p.Kill()
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    Sub Main(ByVal args() As String)
        Try
            Try
                ' A queueing failure is reported, and the main window still opens.
                If args.Length > 0 Then clsCmdLineInterfaceController.QueueCommandLineArguments(args)
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace)

            End Try
            ' Visual styles are enabled before the first form is created.
            Application.EnableVisualStyles()
            Application.Run(New frmMain())
        Catch ex As Exception
            MsgBox("An error occurred in the main module load process" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "Module Manager")
        End Try
    End Sub
End Module
