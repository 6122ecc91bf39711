''' <summary>
''' Checks that command-line switches set the main form the way the matching controls would.
''' RunSwitches shows a form and then processes the switches on the test's own thread, which is the
''' form's thread. FormState flattens the list entries, the output folder and four control states
''' into one pipe-joined string, so one assert can check all of them and two forms can be compared.
''' Two tests instead queue switches before any form exists, so the form applies them as it loads.
''' One of them pumps until a conversion ends; the other pumps for a fixed second.
''' </summary>
Public Class CommandLineTests
    ''' <summary>
    ''' Runs the switches on the form's own thread, as frmMain_Load's queued run does on the form.
    ''' </summary>
    Private Shared Function RunSwitches(ByVal ParamArray args() As String) As frmMain
        Dim form As frmMain = ShowMainForm()
        clsCmdLineInterfaceController.ProcessCommandLineArguments(args, "UI:commandLine")
        Return form
    End Function

    Private Shared Function FormState(ByVal form As frmMain) As String
        ' Booleans concatenate as "True" or "False", so two lists a and b with output o give
        ' "a|b|o|include True|rip to input False|browse True|delete False".
        Return String.Join("|", form.lstBlockFileLists.Items.Cast(Of String)()) & "|" & form.txtOutputDirectory.Text &
            "|include " & form.chkIncludeSubfolders.Checked & "|rip to input " & form.chkRipImagesToInputDirectory.Checked &
            "|browse " & form.btnBrowseOutputDirectory.Enabled & "|delete " & form.chkDeleteImageBlocks.Checked
    End Function

    <Fact>
    Public Sub SwitchesSetTheFormInOrderAndLongNamesActLikeShortOnes()
        Dim series As String = NewFolder("data", "TSeries-001")
        Dim nested As String = Path.Combine(series, "nested")
        Directory.CreateDirectory(nested)
        Dim topList As String = WriteBlockList(series, "Cycle00001_Filelist.txt")
        Dim nestedList As String = WriteBlockList(nested, "Cycle00002_Filelist.txt")
        Dim output As String = NewFolder("out")

        ' "-isf" comes before "-arfwsf", so the folder search already includes subfolders, and
        ' "-kr" leaves delete image blocks unticked.
        Dim shortForm As frmMain = RunSwitches("-cfl", "-isf", "-arfwsf", series, "-dnrtid", "-sod", output, "-kr")

        ' The expected string lists the nested block file list before the top-level one, and shows
        ' the browse button enabled once rip-to-input is off.
        Assert.Equal(nestedList & "|" & topList & "|" & output & "|include True|rip to input False|browse True|delete False", FormState(shortForm))
        ' The same switches in mixed case, in long form and with a "/" prefix, must leave an
        ' identical form.
        Dim longForm As frmMain = RunSwitches("-ClearFileList", "-INCLUDESUBFOLDERS", "-addRawFileWithSubFolders", series,
                                              "-DoNotRipToInputDirectory", "/SetOutputDirectory", output, "-keepraw")
        Assert.Equal(FormState(shortForm), FormState(longForm))
        shortForm.Dispose()
        longForm.Dispose()
    End Sub

    <Fact>
    Public Sub AddRawFileTakesOnlyBlockFileLists()
        Dim series As String = NewFolder("TSeries-001")
        Dim listPath As String = WriteBlockList(series, "Cycle00001_Filelist.txt")
        Dim notesPath As String = Path.Combine(series, "notes.txt")
        File.WriteAllText(notesPath, "not a list")

        ' The second "-arf" names a text file that is not a block file list, so only the first
        ' path is added.
        Dim form As frmMain = RunSwitches("-arf", listPath, "-arf", notesPath)

        Assert.Equal(New Object() {listPath}, form.lstBlockFileLists.Items.Cast(Of Object)().ToArray())
        ' One accepted list is enough to enable Start Conversion.
        Assert.True(form.btnStartConversion.Enabled)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ValuesAndUnknownSwitchesAreSkippedAndTheRestStillRun()
        ' Leading numbers, "-coarse"-style words and unknown switches do not stop the switches
        ' after them. Rip to input stays ticked, its starting state.
        Dim form As frmMain = RunSwitches("-25", "-coarse", "-Medium", "-fine", "-noSuchSwitch", "-isf", "-kr", "-s")

        Assert.True(form.chkIncludeSubfolders.Checked)
        Assert.False(form.chkDeleteImageBlocks.Checked)
        Assert.True(form.chkRipImagesToInputDirectory.Checked)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub QueuedSwitchesConvertWithoutAClick()
        Dim series As String = NewFolder("TSeries-001")
        WriteBlockList(series, "Cycle00001_Filelist.txt", "RAWDATA_000000")
        ' Queued before the form is shown, so these switches, "-cnv" included, run from the form's
        ' load with no click.
        clsCmdLineInterfaceController.QueueCommandLineArguments({"-arfwsf", series, "-kr", "-cnv"})

        Dim form As frmMain = ShowMainForm()
        PumpUntilConversionEnds(form)

        Assert.Equal("RAWDATA_000000", File.ReadAllText(Path.Combine(series, "RAWDATA_000000.tif")))
        ' "-kr" keeps the raw block after its tif is written.
        Assert.True(File.Exists(Path.Combine(series, "RAWDATA_000000")))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub HelpSwitchRunsNoOtherSwitch()
        Dim workingFolder As String = Environment.CurrentDirectory
        ' Swaps the working folder for an empty temporary one only while help is queued. Finally
        ' restores it, so later tests keep the original even if the call throws.
        Environment.CurrentDirectory = NewFolder()
        Try
            ' "-HELP" comes last, yet "-isf" before it must not be applied.
            clsCmdLineInterfaceController.QueueCommandLineArguments({"-isf", "-rtid", "-HELP"})
        Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode <> 2
            ' Mono finds the page beside the program but can't open a document; 2 is "file not found".
        Finally
            Environment.CurrentDirectory = workingFolder
        End Try

        Dim form As frmMain = ShowMainForm()
        ' No completion state can be waited for, so messages are pumped for one second to let any
        ' queued switch reach the form.
        Dim deadline As Date = Date.Now.AddSeconds(1)
        Do While Date.Now < deadline
            Application.DoEvents()
        Loop

        Assert.False(form.chkIncludeSubfolders.Checked)
        form.Dispose()
    End Sub
End Class
