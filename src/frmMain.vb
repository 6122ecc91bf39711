' A folder-picking window that finds cycle file-list text files and converts the raw data they
' describe by calling a native library, one list at a time, on a worker thread. Browsing for an
' input folder runs SearchForFileLists, which fills the list box and strFileListFiles together and
' turns the Start button on or off. The output folder is kept in txtOutputDirectory and
' strCurrentOutputDirectory. ConvertFilesFromRaw uses the Start button's caption as its state: it
' either starts StartConversion on a new thread or aborts that thread. The worker reports back
' through Invoke and the Delegate* wrappers, and the public Set* methods re-post themselves with
' BeginInvoke when called from another thread.
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class frmMain

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Each delegate type matches the signature of the method with the same root name below. That
    ''' method uses it to post itself to the form's thread with BeginInvoke.
    ''' </summary>
    Public Delegate Sub ClearFileListDelegate()
    Public Delegate Sub ConvertFilesFromRawDelegate()
    ''' <summary>
    ''' A general one-argument form, used by StartConversion to reach the Delegate* wrappers through
    ''' Invoke.
    ''' </summary>
    Public Delegate Sub Invoker1(ByVal obj1 As Object)
    Public Delegate Sub SetCheckDeleteImageBlocksDelegate(ByVal state As Boolean)
    Public Delegate Sub SetCheckIncludeSubfoldersDelegate(ByVal state As Boolean)
    Public Delegate Sub SetFileListDelegate(ByVal filePathName As String)
    Public Delegate Sub SetFileListWithSubFoldersDelegate(ByVal pathName As String)
    Public Delegate Sub SetInputDirectoryDelegate(ByVal pathName As String)
    Public Delegate Sub SetOutputDirectoryDelegate(ByVal pathName As String)
    Public Delegate Sub SetRipImagesToInputDirectoryDelegate(ByVal state As Boolean)

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The paths are not passed as strings. They are passed as addresses of pinned byte arrays
    ''' filled by ConvertString2ByteArray, one byte per character and zero-terminated by the earlier
    ''' clear. The flag arguments are 0 or 1. StartConversion treats 0 as success and 1 to 4 as
    ''' specific failures.
    ''' </summary>
    <DllImport("daq_int.dll", EntryPoint:="RipRawImages", _
     CharSet:=System.Runtime.InteropServices.CharSet.Unicode, _
     ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall, _
     SetLastError:=True)> _
    Private Shared Function RipRawImages(ByVal ptrInputDirectoryPath As IntPtr, ByVal ptrOutputDirectoryPath As IntPtr, _
                                         ByVal intCycleNumber As Integer, ByVal intSaveRaw As Integer, ByVal intDeleteOriginal As Integer, _
                                         ByVal collectDeinterlacingInfo As Integer, ByVal performDeinterlacing As Integer, _
                                         ByVal performMIP As Integer _
                                         ) As Integer
        'int RipRawImages(wchar_t *inputDirectoryPath, wchar_t *outputDirectoryPath, long cycleNumber, int saveRaw, int deleteOriginal, int collectDeinterlacingInfo, int performDeinterlacing, int performMIP)
    End Function
    ''' <summary>
    ''' The MarshalAs attributes send the three strings as single-byte, zero-terminated character
    ''' pointers, so no pinning is needed for this call. StartConversion uses it for file lists
    ''' whose path contains "VRFilelist".
    ''' </summary>
    <DllImport("daq_int.dll", EntryPoint:="PerformCSVConversion", _
     CharSet:=System.Runtime.InteropServices.CharSet.Auto, _
     SetLastError:=True)> _
    Public Shared Function PerformCSVConversion( _
                                         <MarshalAs(UnmanagedType.LPStr)> ByVal conversionInfoFilename As String, _
                                         <MarshalAs(UnmanagedType.LPStr)> ByVal inputDirectory As String, _
                                         <MarshalAs(UnmanagedType.LPStr)> ByVal outputDirectory As String, _
                                         ByVal deleteRAW As Boolean _
                                         ) As Integer
        'int PerformCSVConversion(const char* conversionInfoFilename, const char* inputDirectory, const char* outputDirectory, BOOL deleteRAW)
    End Function

    ''' <summary>
    ''' Writes one byte per character after zeroing the whole array, so nothing from an earlier,
    ''' longer path is left behind. Every character must have a code of 255 or less, or
    ''' Convert.ToByte throws. An empty string is reported and logged, and the array is left
    ''' unchanged. A failure is thrown on to the caller, so no partly written path is used.
    ''' </summary>
    Public Sub ConvertString2ByteArray(ByVal strData As String, ByRef byteArray() As Byte)
        Dim i As Integer = 0

        Try
            ' A Nothing string also fails here, with a NullReferenceException. It is handled by
            ' the same Catch as an empty one.
            If strData.Length > 0 Then
                ' Clear the byte array pass
                System.Array.Clear(byteArray, 0, byteArray.Length)

                ' Convert the string to a byte array
                For i = 0 To strData.Length - 1
                    ' The array has a fixed size. With the 257-byte arrays used by
                    ' StartConversion, a 300-character path writes bytes 0 to 256 and then throws
                    ' at index 257.
                    byteArray(i) = Convert.ToByte(strData.Chars(i))
                Next
            Else
                Throw New Exception("Cannot convert a NULL string")
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
            ' Rethrowing lets StartConversion's general Catch set the "Conversion failed" status
            ' and end the run.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Invoke target for the worker thread. The Object argument is converted implicitly to the
    ''' Integer mode that EnableControls expects.
    ''' </summary>
    Private Sub DelegateEnableControls(ByVal objData As Object)
        Try
            EnableControls(objData)
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Passing True re-arms the one-shot timer, whose Tick resets the status text to Idle.
    ''' </summary>
    Private Sub DelegateEnableStatusTimer(ByVal objData As Object)
        Try
            tmrStatus.Enabled = objData
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The caption is also the state read by ConvertFilesFromRaw, so the worker must write back
    ''' exactly "Start Conversion".
    ''' </summary>
    Private Sub DelegateSetConversionButtonText(ByVal objData As Object)
        Try
            btnStartConversion.Text = objData
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    Private Sub DelegateUpdateStatusBar(ByVal objData As Object)
        Try
            UpdateStatusBar(objData)
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' When called from another thread, this method posts itself and returns at once, so the box
    ''' changes later on the form's thread. Setting Checked raises CheckedChanged, which updates
    ''' m_ripImagesToInputDirectory only once blnReady is True.
    ''' </summary>
    Public Sub SetRipImagesToInputDirectory(ByVal state As Boolean)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetRipImagesToInputDirectoryDelegate(AddressOf SetRipImagesToInputDirectory), state)
        Else ' The current thread created the control, so call the control directly
            Try
                chkRipImagesToInputDirectory.Checked = state
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' StartConversion reads this box for each list to set the native delete flag. After a
    ''' successful run it also uses the box to decide whether to clear the list.
    ''' </summary>
    Public Sub SetCheckDeleteImageBlocks(ByVal state As Boolean)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetCheckDeleteImageBlocksDelegate(AddressOf SetCheckDeleteImageBlocks), state)
        Else ' The current thread created the control, so call the control directly
            Try
                chkDeleteImageBlocks.Checked = state
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Setting Checked raises chkIncludeSubfolders_CheckedChanged, which copies the value to
    ''' m_includeSubfolders. Later searches then recurse.
    ''' </summary>
    Public Sub SetCheckIncludeSubfolders(ByVal state As Boolean)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetCheckIncludeSubfoldersDelegate(AddressOf SetCheckIncludeSubfolders), state)
        Else ' The current thread created the control, so call the control directly
            Try
                chkIncludeSubfolders.Checked = state
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The list box and strFileListFiles are cleared together because they must stay in step. The
    ''' search removes duplicates by checking the list box, but the conversion walks
    ''' strFileListFiles. The Start button's enabled state is left as it is.
    ''' </summary>
    Public Sub ClearFileList()
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New ClearFileListDelegate(AddressOf ClearFileList))
        Else
            Try
                lstBlockFileLists.Items.Clear()
                strFileListFiles.Clear()
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds one file only when its extension is ".txt" and its name contains "Filelist". For
    ''' example, "D:\exp\run1\Cycle00001_Filelist.txt" is accepted. Unlike SearchForFileLists, this
    ''' method does not check for duplicates and does not fill in an empty output directory.
    ''' </summary>
    Public Sub SetFileList(ByVal filePathName As String)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetFileListDelegate(AddressOf SetFileList), filePathName)
        Else ' The current thread created the control, so call the control directly
            Try
                If Path.GetExtension(filePathName) = ".txt" AndAlso Path.GetFileName(filePathName).Contains("Filelist") Then
                    strFileListFiles.Add(filePathName)
                    lstBlockFileLists.Items.Add(filePathName)
                    lstBlockFileLists.Refresh()

                    ' Resume conversion controls
                    EnableControls(3)
                End If
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts again from an empty list and then searches pathName. Whether the search goes into
    ''' subfolders depends on m_includeSubfolders, not on this method. The final EnableControls(3)
    ''' runs after the search's own choice, so Start ends up enabled whatever the count.
    ''' </summary>
    Public Sub SetFileListWithSubFolders(ByVal pathName As String)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetFileListWithSubFoldersDelegate(AddressOf SetFileListWithSubFolders), pathName)
        Else ' The current thread created the control, so call the control directly
            Try
                lstBlockFileLists.Items.Clear()
                strFileListFiles.Clear()
                SetInputDirectory(pathName)

                ' Resume conversion controls
                EnableControls(3)
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The text box and the field are kept the same. StartConversion reads the field, and the
    ''' output browse dialog opens at the text box value.
    ''' </summary>
    Public Sub SetOutputDirectory(ByVal pathName As String)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetOutputDirectoryDelegate(AddressOf SetOutputDirectory), pathName)
        Else ' The current thread created the control, so call the control directly
            Try
                txtOutputDirectory.Text = pathName
                strCurrentOutputDirectory = pathName
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Nothing is cleared first, so lists from several chosen folders build up. They are
    ''' de-duplicated only by exact path against the list box.
    ''' </summary>
    Public Sub SetInputDirectory(ByVal pathName As String)
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New SetInputDirectoryDelegate(AddressOf SetInputDirectory), pathName)
        Else ' The current thread created the control, so call the control directly
            Try
                SearchForFileLists(pathName)
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The button caption is the only state. A caption other than the two below does nothing.
    ''' Controls are disabled before the worker starts, so the folders and options cannot change
    ''' during a run.
    ''' </summary>
    Public Sub ConvertFilesFromRaw()
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New ConvertFilesFromRawDelegate(AddressOf ConvertFilesFromRaw), New Object() {})
        Else ' The current thread created the control, so call the control directly
            Try
                Select Case btnStartConversion.Text
                    Case "Start Conversion"
                        ' Start conversion process
                        btnStartConversion.Text = "Abort Conversion"

                        ' Disable User Input
                        EnableControls(0)

                        StartConversionThread()

                        UpdateStatusBar("Status: Conversion process started")
                    Case "Abort Conversion"
                        ' Stop the conversion process
                        btnStartConversion.Text = "Start Conversion"

                        ' Enable User Input
                        EnableControls(1)

                        ' Blocks until the worker has ended. An aborted worker skips its own
                        ' clean-up after its Try block, so the controls, caption and timer are
                        ' reset here instead.
                        StopConversionThread()

                        UpdateStatusBar("Status: Conversion process aborted")

                        ' Re-armed so the "aborted" text returns to Idle after one tick.
                        tmrStatus.Enabled = True
                End Select
            Catch ex As Exception
                MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                LogExceptionError(ex, System.Environment.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Modes 0 and 1 leave the Start button alone, and modes 2 and 3 change only the Start button.
    ''' Any other value does nothing. Mode 1 enables the output browse button even when rip-to-input
    ''' is checked.
    ''' </summary>
    Private Sub EnableControls(ByVal intMode As Integer)
        Try
            ' 0 = Disable Input and Output Directory Controls
            ' 1 = Enable Input and Output Directory Controls
            ' 2 = Disable Conversion Controls
            ' 3 = Enable Conversion Controls
            Select Case intMode
                Case 0
                    btnClearFileList.Enabled = False
                    btnBrowseInputDirectory.Enabled = False
                    chkIncludeSubfolders.Enabled = False
                    btnBrowseOutputDirectory.Enabled = False
                    chkDeleteImageBlocks.Enabled = False
                    chkRipImagesToInputDirectory.Enabled = False
                    chkRipRawImages.Enabled = False
                    cbDeinterlace.Enabled = False
                    chkPerformMIP.Enabled = False
                Case 1
                    btnClearFileList.Enabled = True
                    btnBrowseInputDirectory.Enabled = True
                    chkIncludeSubfolders.Enabled = True
                    btnBrowseOutputDirectory.Enabled = True
                    chkDeleteImageBlocks.Enabled = True
                    chkRipImagesToInputDirectory.Enabled = True
                    chkRipRawImages.Enabled = True
                    cbDeinterlace.Enabled = True
                    chkPerformMIP.Enabled = True
                Case 2
                    btnStartConversion.Enabled = False
                Case 3
                    btnStartConversion.Enabled = True
            End Select
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Records the offset of every "   at " marker and returns the text of frame N. The start skips
    ''' the three spaces, and the length drops the two characters before the next marker. For "   at
    ''' A()\r\n   at B()\r\n", the offsets are 0 and 11, so N = 0 gives Substring(3, 6) = "at A()".
    ''' Frame N needs a following marker. Otherwise the array index throws, and the Catch returns
    ''' the error text.
    ''' </summary>
    Public Function ExtractStackTraceLine(ByVal intStackTraceLine As Integer, ByVal strData As String) As String
        ' Extract the Function 'Name' and 'Line Number' - stores line numbers within the source file for each stack trace line
        Try
            Dim Regex1 As Regex
            Dim Matches1 As MatchCollection
            Dim Match1 As Match

            Regex1 = New Regex("   at ")
            Matches1 = Regex1.Matches(strData)

            If Matches1.Count > 0 Then
                Dim intMatchIndexArray(Matches1.Count - 1) As Integer
                Dim z As Integer = -1

                For Each Match1 In Matches1
                    z = z + 1
                    intMatchIndexArray(z) = Match1.Index
                Next

                Return strData.Substring(intMatchIndexArray(intStackTraceLine) + 3, intMatchIndexArray(intStackTraceLine + 1) - intMatchIndexArray(intStackTraceLine) - 5)
            Else
                Return "StackTraceLine collection match not found"
            End If

        Catch ex As Exception
            Return "Error finding StackTraceLine collection"
        End Try
    End Function

    ''' <summary>
    ''' Application.Exit ends the message loop for the whole application, not only this form.
    ''' </summary>
    Private Sub FrmMain_Close(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            Application.Exit()
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The Static variable keeps the last chosen input folder across clicks of this button only.
    ''' The first click opens at the dialog's default. A cancelled dialog or an empty selection
    ''' changes nothing.
    ''' </summary>
    Private Sub btnBrowseInputDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseInputDirectory.Click
        Try
            Dim objCommonDialog As New FolderBrowserDialog

            ' Set the dialog's description text
            objCommonDialog.Description = "Select the folder where the raw image(s) are stored."

            ' Set the initial path displayed in the dialog
            Static strDefaultPath As String = Nothing  ' Preserve current path between button clicks
            If strDefaultPath Is Nothing = False Then
                objCommonDialog.SelectedPath = strDefaultPath
            End If

            ' Show the dialog
            If objCommonDialog.ShowDialog = DialogResult.OK And objCommonDialog.SelectedPath <> String.Empty Then
                strDefaultPath = objCommonDialog.SelectedPath

                ' Pass the selected folder path to the SetInputDirectory method
                SetInputDirectory(objCommonDialog.SelectedPath)
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the rip-to-input handler, this handler has no blnReady guard, so the field follows
    ''' the box at all times.
    ''' </summary>
    Private Sub chkIncludeSubfolders_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIncludeSubfolders.CheckedChanged
        m_includeSubfolders = chkIncludeSubfolders.Checked
    End Sub

    ''' <summary>
    ''' Opens at whatever the text box holds, which is the current output folder.
    ''' </summary>
    Private Sub btnBrowseOutputDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseOutputDirectory.Click
        Try
            Dim objCommonDialog As New FolderBrowserDialog

            ' Set the dialog's description text
            objCommonDialog.Description = "Select a folder to store the converted image(s)."

            ' Set the initial path displayed in the dialog
            objCommonDialog.SelectedPath = txtOutputDirectory.Text

            ' Show the dialog
            If objCommonDialog.ShowDialog = DialogResult.OK And objCommonDialog.SelectedPath <> String.Empty Then
                SetOutputDirectory(objCommonDialog.SelectedPath)
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    Private Sub btnStartConversion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartConversion.Click
        ConvertFilesFromRaw()
    End Sub

    ''' <summary>
    ''' Changes made before Load sets blnReady leave the field at its True default. When the box is
    ''' checked, results go to the input folder, so browsing for an output folder is turned off.
    ''' </summary>
    Private Sub chkRipImagesToInputDirectory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRipImagesToInputDirectory.CheckedChanged
        Try
            If blnReady Then
                m_ripImagesToInputDirectory = chkRipImagesToInputDirectory.Checked
                btnBrowseOutputDirectory.Enabled = Not m_ripImagesToInputDirectory
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling stops the default help-cursor behaviour. A fixed topic in a compiled help file at
    ''' a fixed install path is opened instead.
    ''' </summary>
    Private Sub frmMain_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
        e.Cancel = True

        Help.ShowHelp(Me, _
             "C:\Program Files\Northwind\Scope Suite\Documentation\ScopeSuite.chm", _
            "image-block-ripping-utility.html")
    End Sub

    ''' <summary>
    ''' The form is handed to clsFrmComm and blnReady is set before the queued command-line
    ''' arguments are processed. Any handlers those arguments trigger then see a ready form.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            clsFrmComm.FrmMain = Me

            blnReady = True

            ' Process any stored command line arguments
            clsCmdLineInterfaceController.ProcessQueuedCommandLineArguments()
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' One-shot: the timer disables itself, so each enable produces one return to "Status: Idle".
    ''' Errors here are ignored.
    ''' </summary>
    Private Sub tmrStatus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStatus.Tick
        Try
            tmrStatus.Enabled = False
            UpdateStatusBar("Status: Idle")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Serialises appends from the form's thread and the worker thread. A Mutex is owned per
    ''' thread, so each WaitOne is paired with a ReleaseMutex on the same thread.
    ''' </summary>
    Private exceptionErrorMutex As New Mutex()

    ''' <summary>
    ''' Each entry is a timestamp, the message, the base exception, one extracted stack frame (index
    ''' 3 of the passed trace), the target site and a blank line. Any failure while writing,
    ''' including a Nothing TargetSite, is swallowed and ends that entry.
    ''' </summary>
    Public Sub LogExceptionError(ByVal exceptionMsg As Exception, ByVal strStackTrace As String)
        Try
            exceptionErrorMutex.WaitOne()

            ' AppendText creates the log file beside the executable if it is missing, and
            ' otherwise adds to its end.
            Using objStreamWriter As StreamWriter = File.AppendText(System.Windows.Forms.Application.StartupPath & "\diag_rawImageConverterException.txt")
                objStreamWriter.WriteLine("TimeStamp: " & Date.Now)
                objStreamWriter.WriteLine("  Exception: " & exceptionMsg.Message)
                objStreamWriter.WriteLine("  BaseException:  " & exceptionMsg.GetBaseException.ToString)
                objStreamWriter.WriteLine("  StackTrace: " & ExtractStackTraceLine(3, strStackTrace))
                objStreamWriter.WriteLine("  TargetSite: " & exceptionMsg.TargetSite.ToString)
                objStreamWriter.WriteLine("")
                objStreamWriter.Flush()
                objStreamWriter.Close()
            End Using
        Catch ex As Exception
        Finally
            ' Released even when the log can't be written, so the other thread's entry is not blocked.
            exceptionErrorMutex.ReleaseMutex()
        End Try
    End Sub

    Private Sub btnClearFileList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearFileList.Click
        ClearFileList()
    End Sub

    ''' <summary>
    ''' Recursion is depth-first, and a folder's subfolders are searched before its own files. A
    ''' match is any *.txt file whose full path contains "Filelist", so a folder name containing it
    ''' also counts. intLast is read after the recursive calls, so the status count covers only this
    ''' folder's own new lists.
    ''' </summary>
    Private Sub SearchForFileLists(ByVal strDirectoryPath As String)
        Try

            Dim aryDirectories() As String = Directory.GetDirectories(strDirectoryPath)
            Dim intDirectories As Integer = aryDirectories.Length
            Dim i As Integer

            Dim aryFiles() As String
            Dim intLast As Integer

            If m_includeSubfolders And intDirectories > 0 Then
                ' Subdirectories are present
                For i = 1 To intDirectories
                    SearchForFileLists(aryDirectories(i - 1))
                Next
            End If

            aryFiles = Directory.GetFiles(strDirectoryPath, "*.txt")
            intLast = strFileListFiles.Count

            For i = 0 To aryFiles.Length - 1
                ' Check that the filename does not appear more than once (from including subfolders)
                If (aryFiles(i).IndexOf("Filelist") <> -1) AndAlso (lstBlockFileLists.Items.Contains(aryFiles(i)) = False) Then

                    ' strCurrentOutputDirectory is empty in the case the first file is a 'Cycle00000_VR.txt'.
                    ' Fix this to support this kind of filename, created by VR mode.
                    If (strCurrentOutputDirectory.Length = 0) Then
                        ' The output directory defaults to the parent of the folder holding the
                        ' first list found. For "D:\exp\run1\Cycle00001_Filelist.txt", the output
                        ' directory becomes "D:\exp".
                        SetOutputDirectory(Directory.GetParent(Path.GetDirectoryName(aryFiles(i))).FullName)
                    End If

                    strFileListFiles.Add(aryFiles(i))
                    lstBlockFileLists.Items.Add(aryFiles(i))
                End If
            Next

            ' The decision uses the whole list, including lists added by earlier searches, not
            ' only this folder's.
            If strFileListFiles.Count = 0 Then
                ' Disable conversion controls
                EnableControls(2)
            Else
                ' Resume conversion controls
                EnableControls(3)
            End If
            UpdateStatusBar("Status: Found " & (strFileListFiles.Count - intLast).ToString & " File List(s)")
            tmrStatus.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Both flags are copied from their check boxes by the CheckedChanged handlers. Rip-to-input
    ''' starts True, so results go beside the raw data until the user turns it off.
    ''' </summary>
    Dim m_includeSubfolders As Boolean = False
    Dim m_ripImagesToInputDirectory As Boolean = True

    ''' <summary>
    ''' Pinning stops the garbage collector from moving the array while native code holds its
    ''' address. Each handle must be freed, as StartConversion does after the native call returns.
    ''' </summary>
    Private Shared Function GetHandle(ByVal objObject As Object) As GCHandle
        Return GCHandle.Alloc(objObject, GCHandleType.Pinned)
    End Function

    ''' <summary>
    ''' For a pinned array, this is the address of element 0.
    ''' </summary>
    Private Shared Function GetIntegerPointer(ByVal Handle As GCHandle) As IntPtr
        Return Handle.AddrOfPinnedObject
    End Function

    ''' <summary>
    ''' Produces an array exactly as long as the string, with no terminating zero. Each character
    ''' must be 255 or less, the same rule as ConvertString2ByteArray.
    ''' </summary>
    Private Shared Function StringToBytes(ByVal message As String) As Byte()
        Dim data(message.Length - 1) As Byte

        For I As Integer = 0 To data.Length - 1
            data(I) = Convert.ToByte(message(I))
        Next

        Return data
    End Function


    ''' <summary>
    ''' Runs on the worker thread. For each list it builds the input and output path bytes, takes
    ''' the cycle number, calls the native converter and frees the pins. On success it moves the
    ''' results into the output folder. Result 1 stops the whole run. Other failures show a message
    ''' and go on to the next list.
    ''' </summary>
    Private Sub StartConversion()
        ' Starts True, so an empty list reports "Conversion complete". If the delete box is
        ' checked, an empty list also clears the list.
        Dim boolSuccess As Boolean = True

        Try
            For fileCount As Integer = 0 To strFileListFiles.Count - 1
                ' The folder holding the file list is the input folder passed to the native side.
                Dim strDirectoryPath As String = Path.GetDirectoryName(strFileListFiles(fileCount))
                ' A bound of 256 gives 257 bytes. A path of up to 256 characters keeps at least
                ' one trailing zero from the clear, which terminates the string for the native
                ' side. A longer path fails inside ConvertString2ByteArray, which stops the run.
                Dim inputDirectoryPath_bytes(256) As Byte

                ConvertString2ByteArray(strDirectoryPath, inputDirectoryPath_bytes)

                Dim outputDirectoryPath As String
                'treat additional entries as cycle folder since that should always be present if the raw image came from raster scanning at least
                'On the other hand, voltage recording should also be exported to original location when ripping


                If (m_ripImagesToInputDirectory = True) Then
                    outputDirectoryPath = strDirectoryPath
                Else
                    ' For input "D:\exp\run1" and output "E:\out", results go to "E:\out\run1",
                    ' which is created when missing.
                    outputDirectoryPath = Path.Combine(strCurrentOutputDirectory, (New DirectoryInfo(strDirectoryPath)).Name)
                    If (Directory.Exists(outputDirectoryPath) = False) Then
                        Directory.CreateDirectory(outputDirectoryPath)
                    End If
                End If

                Dim outputDirectoryPath_bytes(256) As Byte
                ' The output path has the same 257-byte limit as the input path.
                ConvertString2ByteArray(outputDirectoryPath, outputDirectoryPath_bytes)

                ' trim the located's ending point to the beginning of the 'Cycle' filename bit
                Dim Index As Integer = strFileListFiles(fileCount).LastIndexOf(Path.DirectorySeparatorChar)
                ' Index points at the last directory separator, and the +6 skips that separator and
                ' the five letters of "Cycle". For "...\Cycle00012_Filelist.txt" the five digits "00012"
                ' are taken. This relies on every file-list name starting with "Cycle" followed by
                ' exactly five digits.
                Dim cycleNumber As String = strFileListFiles(fileCount).Substring(Index + 6, 5)

                ' Invoke is synchronous. The worker waits until the form's thread has updated the
                ' status.
                Me.Invoke(New Invoker1(AddressOf DelegateUpdateStatusBar), "Status: Converting File List " & (fileCount + 1) & " of " & strFileListFiles.Count)

                Dim inputDirHandle As GCHandle = GetHandle(inputDirectoryPath_bytes)
                Dim outputDirHandle As GCHandle = GetHandle(outputDirectoryPath_bytes)

                Dim intSaveRaw As Integer = 0
                If chkRipRawImages.Checked Then intSaveRaw = 1

                Dim intDeleteImageBlocks As Integer = 1
                If chkDeleteImageBlocks.Checked = False Then intDeleteImageBlocks = 0

                Dim result As Integer
                ' A path without "VRFilelist" is ripped as images. The String cycle number is
                ' converted implicitly for the Integer parameter, so "00012" becomes 12. With
                ' deinterlacing, the first pass only collects information (1, 0) and the second
                ' applies it (0, 1). result is overwritten, so only the second pass's code counts.
                If -1 = strFileListFiles(fileCount).IndexOf("VRFilelist") Then
                    If cbDeinterlace.Checked = False Then
                        result = RipRawImages(GetIntegerPointer(inputDirHandle), GetIntegerPointer(outputDirHandle), cycleNumber, intSaveRaw, intDeleteImageBlocks, 0, 0, If(chkPerformMIP.Checked, 1, 0))
                    Else
                        Me.Invoke(New Invoker1(AddressOf DelegateUpdateStatusBar), "Status: Converting File List " & (fileCount + 1) & " of " & strFileListFiles.Count & ", Deinterlacing Pass 1/2")
                        result = RipRawImages(GetIntegerPointer(inputDirHandle), GetIntegerPointer(outputDirHandle), cycleNumber, intSaveRaw, intDeleteImageBlocks, 1, 0, If(chkPerformMIP.Checked, 1, 0))
                        Me.Invoke(New Invoker1(AddressOf DelegateUpdateStatusBar), "Status: Converting File List " & (fileCount + 1) & " of " & strFileListFiles.Count & ", Deinterlacing Pass 2/2")
                        result = RipRawImages(GetIntegerPointer(inputDirHandle), GetIntegerPointer(outputDirHandle), cycleNumber, intSaveRaw, intDeleteImageBlocks, 0, 1, If(chkPerformMIP.Checked, 1, 0))
                    End If
                Else
                    ' The pinned arrays are not used on this path; the strings are marshalled
                    ' directly. The Integer delete flag becomes a Boolean, so 1 passes True.
                    result = PerformCSVConversion(strFileListFiles.Item(fileCount), strDirectoryPath, outputDirectoryPath, intDeleteImageBlocks)
                End If

                ' Frees the pins for this file list as soon as the library has returned.
                inputDirHandle.Free()
                outputDirHandle.Free()

                ' Reset for each list, so any non-zero code marks failure. boolSuccess therefore
                ' reflects only the last list handled: a failed list followed by a good one still
                ' ends "Conversion complete".
                boolSuccess = False

                Select Case result
                    Case 0
                        boolSuccess = True

                        ' Runs only when results go elsewhere. Files in each subfolder move to a
                        ' folder with the same name under the output, and emptied subfolders are
                        ' deleted. Top-level files then move, and the input folder is deleted if
                        ' nothing is left.
                        If strDirectoryPath <> outputDirectoryPath Then

                            'move all files from subfolders to parent folder
                            For Each subDirectory As String In Directory.GetDirectories(strDirectoryPath)
                                Dim directoryNameOnly = (New DirectoryInfo(subDirectory)).Name
                                Dim directoryPath As String = Path.Combine(outputDirectoryPath, directoryNameOnly)
                                Directory.CreateDirectory(directoryPath)

                                For Each filePath As String In Directory.GetFiles(subDirectory)
                                    Try
                                        ' File.Move throws when the target already exists. The
                                        ' Catch leaves the source file in place, which also keeps
                                        ' its subfolder from being deleted.
                                        File.Move(filePath, Path.Combine(directoryPath, Path.GetFileName(filePath)))
                                    Catch

                                    End Try
                                Next

                                'remove subfolder when empty
                                If (Directory.EnumerateFileSystemEntries(subDirectory).GetEnumerator.MoveNext = False) Then
                                    Directory.Delete(subDirectory)
                                End If
                            Next

                            'move all files from parent folder to subfolder (or parent folder if reaping happens in input directory)
                            For Each filePath As String In Directory.GetFiles(strDirectoryPath)
                                ' Files without an extension and the file lists themselves stay in
                                ' the input folder.
                                If ((Path.GetExtension(filePath).Length <> 0) AndAlso (filePath.EndsWith("Filelist.txt") <> True)) Then
                                    Try
                                        File.Move(filePath, Path.Combine(outputDirectoryPath, Path.GetFileName(filePath)))
                                    Catch

                                    End Try
                                End If
                            Next

                            'Remove empty rip source directory
                            If (Directory.EnumerateFileSystemEntries(strDirectoryPath).GetEnumerator.MoveNext = False) Then
                                Directory.Delete(strDirectoryPath)
                            End If
                        End If


                    Case 1
                        MsgBox("There is insufficient memory to be able to successfully convert the images!" & vbLf & vbLf & _
                                  "It is recommended that you exit the program and reboot the computer." & vbLf & _
                                  "Then try running 'Image-Block Ripping Utility.exe' again to convert" & vbLf & _
                                  "the images from raw format to TIFF format.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "File Conversion Manager")
                        ' Ends the loop, so later lists are not converted and the run reports "not
                        ' completed".
                        Exit For
                    Case 2
                        MsgBox("An error occurred while reading the raw data files!", MsgBoxStyle.OkOnly)
                    Case 3
                        ' The name is rebuilt from the digits. CInt("00012").ToString("00000")
                        ' gives "Cycle00012_Filelist.txt".
                        MsgBox("The descriptor file (" & "Cycle" & CInt(cycleNumber).ToString("00000") & "_Filelist.txt) could not be opened!" & ControlChars.CrLf & _
                               "It may be missing or locked by another process.", MsgBoxStyle.OkOnly)
                    Case 4
                        MsgBox("DLL Version does not match the version that the data was generated with!" & ControlChars.CrLf & _
                               "Raw data can only be safely converted with the same version of daq_int.dll that generated it." & ControlChars.CrLf, MsgBoxStyle.OkOnly)
                    Case Else
                        MsgBox("An unknown error occurred!", MsgBoxStyle.OkOnly)
                End Select
            Next

            ' The final status depends on the last list handled or on the list where the run
            ' stopped.
            If boolSuccess = False Then
                Me.Invoke(New Invoker1(AddressOf DelegateUpdateStatusBar), "Status: Conversion not completed")
            Else
                Me.Invoke(New Invoker1(AddressOf DelegateUpdateStatusBar), "Status: Conversion complete")
                boolSuccess = True
            End If

        Catch ex As ThreadAbortException
            ' Aborted by StopConversionThread, whose Join holds the form's thread: an Invoke here
            ' would never return. The abort ends the thread at the end of this block.
        Catch ex As Exception
            boolSuccess = False

            ' Update status bar with error condition
            Me.Invoke(New Invoker1(AddressOf DelegateUpdateStatusBar), "Status: Conversion failed")

            LogExceptionError(ex, System.Environment.StackTrace)
        End Try

        ' Replace 'Abort' button with 'Start' button
        Me.Invoke(New Invoker1(AddressOf DelegateSetConversionButtonText), "Start Conversion")

        ' Re-arms the timer so the final status returns to Idle after one tick.
        Me.Invoke(New Invoker1(AddressOf DelegateEnableStatusTimer), True)

        ' Mode 1 re-enables the folder and option controls. The Start button's enabled state is
        ' not changed.
        Me.Invoke(New Invoker1(AddressOf DelegateEnableControls), 1)

        ' Runs on the worker thread, so ClearFileList posts itself to the form's thread with
        ' BeginInvoke.
        If chkDeleteImageBlocks.Checked And (boolSuccess = True) Then
            ClearFileList()
        End If

    End Sub

    ''' <summary>
    ''' The index starts at -1 and the array starts empty. Each start increments the index and
    ''' resizes the array without Preserve, so only the newest thread stays reachable from here.
    ''' </summary>
    Private intThreadIndex As Integer = -1
    Private threadArray() As Thread = New Thread(-1) {}

    ''' <summary>
    ''' Returns as soon as the thread starts. Errors creating or starting it are ignored.
    ''' </summary>
    Public Sub StartConversionThread()
        Try
            intThreadIndex += 1

            ReDim threadArray(intThreadIndex)

            threadArray(intThreadIndex) = New Thread(AddressOf StartConversion)
            threadArray(intThreadIndex).Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Abort raises ThreadAbortException in the worker. If the worker is inside a native call, the
    ''' abort waits until the call returns, so Join may block the form's thread that long. When no
    ''' thread has been started, the index of -1 throws, and the Catch ignores it.
    ''' </summary>
    Public Sub StopConversionThread()
        Try
            threadArray(intThreadIndex).Abort()
            threadArray(intThreadIndex).Join()
            threadArray(intThreadIndex) = Nothing
        Catch

        End Try
    End Sub

    Private maxValue As Integer = 4095

    ''' <summary>
    ''' Set only in Load. It keeps early CheckedChanged events from changing the rip-to-input
    ''' setting.
    ''' </summary>
    Private blnReady As Boolean = False


    ''' <summary>
    ''' Holds the same paths in the same order as the list box, and the conversion walks this list.
    ''' </summary>
    Dim strFileListFiles As New List(Of String)
    ''' <summary>
    ''' Starts empty. SearchForFileLists fills it from the first list found while it is still empty.
    ''' </summary>
    Dim strCurrentOutputDirectory As String = ""

    ''' <summary>
    ''' Must run on the form's thread. The worker reaches it through DelegateUpdateStatusBar with
    ''' Invoke.
    ''' </summary>
    Private Sub UpdateStatusBar(ByVal strData As String)
        Try
            sbrStatus.Panels(0).Text = strData
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
            LogExceptionError(ex, System.Environment.StackTrace)
        End Try
    End Sub

End Class
