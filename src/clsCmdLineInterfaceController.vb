' Turns command-line arguments into settings and actions on the main form.
' QueueCommandLineArguments checks for a help switch and stores the arguments, and
' ProcessQueuedCommandLineArguments later hands them to ProcessCommandLineArguments
' asynchronously, so no dialog is shown during form loading. GetCommandType classifies each token
' as a known command, a parameter, an empty item or an unknown command. Every form action goes
' through clsFrmComm.FrmMain, so that reference must be set before processing begins. Shared
' fields hold the queued text, a stack of running script names and the running and abort flags.
Option Strict On

Imports System.IO

Public Class clsCmdLineInterfaceController

    ''' <summary>
    ''' Each array holds eight entries, indices 0 through 7.
    ''' </summary>
    Private Shared pmtGainValues() As Double = New Double(7) {}
    Private Shared pmtOffsetValues() As Double = New Double(7) {}

    ''' <summary>
    ''' Holds the arguments joined with Chr(1) between them, so arguments containing spaces survive
    ''' until they are split again.
    ''' </summary>
    Private Shared m_sQueuedCommandLineArguments As String = ""
    Private Shared m_Running As Boolean = False
    Private Shared m_Abort As Boolean = False

    ''' <summary>
    ''' Both collections are emptied together by ClearStack.
    ''' </summary>
    Private Shared m_ScriptVariableTable As New Hashtable
    ''' <summary>
    ''' Holds one script name for each ProcessCommandLineArguments call still in progress; Running
    ''' stays True until the stack is empty.
    ''' </summary>
    Private Shared m_ScriptStack As New Stack

    ''' <summary>
    ''' The member order must match CommandTypeAbbr exactly, because GetCommandType converts a
    ''' matched abbreviation's index straight to a CommandType.
    ''' </summary>
    Private Enum CommandType
        Parameter = 0
        NoOp
        Ignore
        Help
        NoWait
        Silent
        DeleteRaw
        KeepRaw
        AddRawFile
        AddRawFileWithSubFolders
        RipToInputDirectory
        DoNotRipToInputDirectory
        Convert
        SetOutputDirectory
        IncludeSubFolders
        DoNotIncludeSubFolders
        ClearFileList
    End Enum

    Private Enum CommandTypeAbbr
        Parameter = 0
        NoOp
        Ignore
        h
        nw
        s
        dr
        kr
        arf
        arfwsf
        rtid
        dnrtid
        cnv
        sod
        isf
        dnisf
        cfl
    End Enum

    ''' <summary>
    ''' Returns False and opens the help page if any argument is a help switch; otherwise it queues
    ''' the arguments and returns True.
    ''' </summary>
    Public Shared Function QueueCommandLineArguments(ByVal args() As String) As Boolean
        Dim anyHelpCommands As Boolean = False

        For Each thisArg As String In args
            If GetCommandType(thisArg) = CommandType.Help Then
                anyHelpCommands = True
                Exit For
            End If
        Next

        If anyHelpCommands Then
            ' The page sits beside the program, whatever the working directory.
            Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "commandLineHelp.html"))
            QueueCommandLineArguments = False
        Else
            If args.Length > 0 Then
                ' For example, {"-cnv", "C:\My Files"} is stored as "-cnv" & Chr(1) & "C:\My
                ' Files".
                m_sQueuedCommandLineArguments = Join(args, Chr(1))
            Else
                m_sQueuedCommandLineArguments = ""
            End If

            QueueCommandLineArguments = True
        End If

    End Function

    Public Shared Sub ProcessQueuedCommandLineArguments()

        If m_sQueuedCommandLineArguments.Length > 0 Then

            ' In almost all cases, this Sub will be called from the main form's Load event handler.  During the handling of the
            ' Load event, you cannot show modal dialog boxes.
            ' Therefore, use BeginInvoke to run ProcessCommandLineArguments asynchronously
            Dim objCommandLineRunner As New ProcessCommandLineArgumentsDelegate(AddressOf ProcessCommandLineArguments)
            ' BeginInvoke runs the delegate on a thread-pool thread, and the calling thread
            ' continues without waiting.
            objCommandLineRunner.BeginInvoke(Split(m_sQueuedCommandLineArguments, Chr(1)), "UI:commandLine", Nothing, Nothing)
            ' Clearing the queue means a second call does nothing until new arguments are queued.
            m_sQueuedCommandLineArguments = ""
        End If
    End Sub

    Public Shared ReadOnly Property Running() As Boolean
        Get
            Running = m_Running
        End Get
    End Property

    Public Shared Property Abort() As Boolean
        Get
            Abort = m_Abort
        End Get
        Set(value As Boolean)
            m_Abort = value
        End Set
    End Property

    Public Shared Sub ClearStack()
        m_ScriptStack.Clear()
        m_ScriptVariableTable.Clear()
    End Sub

    ''' <summary>
    ''' Runs the commands in order, and some commands consume the argument after them. A silent
    ''' switch anywhere in the list suppresses only the unexpected-parameter and unknown-command
    ''' messages. Missing-file and missing-directory messages still appear.
    ''' </summary>
    Public Shared Sub ProcessCommandLineArguments(ByVal args() As String, ByVal script As String)

        Dim checkThreadBlock As Boolean = True

        If args.Length = 0 Then Exit Sub

        For Each thisArg As String In args
            If GetCommandType(thisArg) = CommandType.Silent Then
                checkThreadBlock = False
                Exit For
            End If
        Next

        ' Push and Pop around the loop let nested calls share the Running flag.
        m_ScriptStack.Push(script)
        m_Running = True

        Dim intIndex As Integer
        For intIndex = 0 To args.Length - 1
            Dim arg As String = args(intIndex)
            If arg.EndsWith(vbNewLine) Then
                ' Removes the two characters of a trailing CR LF so the token matches a command
                ' name.
                arg = arg.Substring(0, arg.Length - 2)
            End If
            Dim cmdtype As CommandType = GetCommandType(arg)
            ' Ignore and the other cases not listed here fall through and do nothing.
            Select Case cmdtype
                Case CommandType.Help
                    ' Do nothing, since the help screen would have already been shown when QueueCommandLineArguments was called

                Case CommandType.Parameter
                    If checkThreadBlock Then
                        MsgBox("Unexpected parameter, """ & arg & """, found when a command was expected.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "External Command Handler")
                    End If

                    ' Otherwise just assume this parameter is for a previous command
                    ' Do nothing
                Case CommandType.NoOp
                    If checkThreadBlock Then
                        MsgBox("Unexpected command, """ & arg & """, is not recognized.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "External Command Handler")
                    End If

                    ' Otherwise, ignore this command
                    ' Do nothing

                Case CommandType.RipToInputDirectory
                    clsFrmComm.FrmMain.SetRipImagesToInputDirectory(True)

                Case CommandType.DoNotRipToInputDirectory
                    clsFrmComm.FrmMain.SetRipImagesToInputDirectory(False)

                Case CommandType.DeleteRaw
                    clsFrmComm.FrmMain.SetCheckDeleteImageBlocks(True)

                Case CommandType.KeepRaw
                    clsFrmComm.FrmMain.SetCheckDeleteImageBlocks(False)

                Case CommandType.AddRawFile
                    Dim parameter As String
                    If intIndex + 1 < args.Length Then
                        parameter = args(intIndex + 1)
                    Else
                        parameter = ""
                    End If
                    ' The file name is consumed only when the file exists. For "-arf missing.raw",
                    ' the message is shown, and then "missing.raw" is examined as its own item and
                    ' reported as an unexpected parameter unless silent.
                    If File.Exists(parameter) Then
                        clsFrmComm.FrmMain.SetFileList(parameter)
                        intIndex += 1
                    Else
                        MsgBox("Specified file '" & parameter & "' does not exist!")
                    End If

                Case CommandType.AddRawFileWithSubFolders
                    Dim parameter As String
                    If intIndex + 1 < args.Length Then
                        parameter = args(intIndex + 1)
                    Else
                        parameter = ""
                    End If
                    ' Uses the same rule as the file case: a nonexistent directory is not
                    ' consumed, so it is examined again as its own item.
                    If Directory.Exists(parameter) Then
                        clsFrmComm.FrmMain.SetFileListWithSubFolders(parameter)
                        intIndex += 1
                    Else
                        MsgBox("Specified directory '" & parameter & "' does not exist!")
                    End If

                Case CommandType.Convert
                    clsFrmComm.FrmMain.ConvertFilesFromRaw()

                Case CommandType.SetOutputDirectory
                    Dim parameter As String
                    If intIndex + 1 < args.Length Then
                        parameter = args(intIndex + 1)
                    Else
                        parameter = ""
                    End If
                    If Directory.Exists(parameter) Then
                        clsFrmComm.FrmMain.SetOutputDirectory(parameter)
                        intIndex += 1
                    Else
                        MsgBox("Specified directory '" & parameter & "' does not exist!")
                    End If

                Case CommandType.IncludeSubFolders
                    clsFrmComm.FrmMain.SetCheckIncludeSubfolders(True)

                Case CommandType.DoNotIncludeSubFolders
                    clsFrmComm.FrmMain.SetCheckIncludeSubfolders(False)

                Case CommandType.ClearFileList
                    clsFrmComm.FrmMain.ClearFileList()

            End Select
        Next

        m_ScriptStack.Pop()
        If m_ScriptStack.Count = 0 Then m_Running = False
    End Sub

    ''' <summary>
    ''' Advances currentIndex past the next item and returns it only when that item is a parameter;
    ''' otherwise it returns an empty string and leaves the index unchanged.
    ''' </summary>
    Private Shared Function GetParameter(ByRef args() As String, ByRef currentIndex As Integer) As String
        ' Make sure currentIndex is not pointing to the last item in args()
        ' Additionally, make sure the item after args(currentIndex) is not a command
        If currentIndex + 1 < args.Length AndAlso GetCommandType(args(currentIndex + 1)) = CommandType.Parameter Then
            ' The next item is a parameter
            currentIndex += 1
            GetParameter = args(currentIndex)
        Else
            GetParameter = ""
        End If

    End Function

    ''' <summary>
    ''' Matching ignores case and skips the first character, so "-Convert", "/cnv" and "\CNV" all
    ''' give CommandType.Convert.
    ''' </summary>
    Private Shared Function GetCommandType(ByVal Command As String) As CommandType
        Dim strCommandKeys() As String

        If Command.Length = 0 Then
            ' An empty token is ignored rather than reported.
            GetCommandType = CommandType.Ignore
        ElseIf Command.StartsWith("-") AndAlso IsNumeric(Command.Substring(1)) Then
            ' Command is a negative number; for example "-25"
            GetCommandType = CommandType.Parameter
        ElseIf Not Command.StartsWith("-") AndAlso Not Command.StartsWith("/") AndAlso Not Command.StartsWith("\") Then
            ' Any token without a leading "-", "/" or "\" is a parameter, for example a path such
            ' as "C:\data".
            GetCommandType = CommandType.Parameter
        Else
            If Command.StartsWith("-") Then
                ' These three words are treated as values rather than commands, even though they
                ' begin with "-".
                If String.Compare(Command.Substring(1), "coarse", True) = 0 OrElse
                   String.Compare(Command.Substring(1), "medium", True) = 0 OrElse
                   String.Compare(Command.Substring(1), "fine", True) = 0 Then
                    Return CommandType.Parameter
                End If
            End If

            strCommandKeys = [Enum].GetNames(GetType(CommandType))
            For intIndex As Integer = 0 To strCommandKeys.Length - 1
                If String.Compare(Command.Substring(1), strCommandKeys(intIndex), True) = 0 Then
                    ' The index equals the enum value because the CommandType members run from 0
                    ' in steps of 1.
                    Return CType(intIndex, CommandType)
                End If
            Next

            ' Now try CommandTypeAbbr
            strCommandKeys = [Enum].GetNames(GetType(CommandTypeAbbr))
            For intIndex As Integer = 0 To strCommandKeys.Length - 1
                If String.Compare(Command.Substring(1), strCommandKeys(intIndex), True) = 0 Then
                    ' For "-cnv", the name is found at index 12 of CommandTypeAbbr, which becomes
                    ' CommandType.Convert.
                    Return CType(intIndex, CommandType)
                End If
            Next

            ' Any switch that matches neither enum is reported as an unrecognized command.
            GetCommandType = CommandType.NoOp
        End If

    End Function

    ''' <summary>
    ''' Its signature matches ProcessCommandLineArguments, so that method can be started with
    ''' BeginInvoke.
    ''' </summary>
    Public Delegate Sub ProcessCommandLineArgumentsDelegate(ByVal args() As String, ByVal script As String)
End Class
