''' <summary>
''' Drives the main form directly through SetInputDirectory, SetOutputDirectory, its check boxes and
''' its buttons, then checks the enabled buttons, the list entries, the status text and the output
''' folder. The last test checks that LogExceptionError appends to the exception log beside the
''' program, both while the log file is locked and from a thread other than the form's.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub WindowOpensWithConversionDisabledAndRippingToTheInputFolder()
        Dim form As frmMain = ShowMainForm()

        ' Showing the form registers it as clsFrmComm.FrmMain, which the support module reads for
        ' its timeout message.
        Assert.Same(form, clsFrmComm.FrmMain)
        Assert.Equal("Image-Block Ripping Utility", form.Text)
        Assert.False(form.btnStartConversion.Enabled)
        Assert.True(form.chkRipImagesToInputDirectory.Checked)
        Assert.False(form.btnBrowseOutputDirectory.Enabled)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AddFolderListsEachBlockFileListOnceAndDefaultsTheOutputFolder()
        Dim data As String = NewFolder("data")
        Dim series As String = Path.Combine(data, "TSeries-001")
        Directory.CreateDirectory(Path.Combine(series, "nested"))
        Dim topList As String = WriteBlockList(series, "Cycle00001_Filelist.txt")
        Dim nestedList As String = WriteBlockList(Path.Combine(series, "nested"), "Cycle00002_Filelist.txt")
        ' The notes file is skipped, so with subfolders unticked the status counts only the
        ' top-level list.
        File.WriteAllText(Path.Combine(series, "notes.txt"), "not a list")
        Dim form As frmMain = ShowMainForm()

        form.SetInputDirectory(series)

        Assert.Equal("Status: Found 1 File List(s)", StatusText(form))
        ' The output folder defaults to the parent of the input folder, here "data".
        Assert.Equal(data, form.txtOutputDirectory.Text)
        Assert.True(form.btnStartConversion.Enabled)

        form.chkIncludeSubfolders.Checked = True
        ' Searching the same folder again with subfolders adds only the nested list; the top-level
        ' list is not added twice, so it stays first.
        form.SetInputDirectory(series)

        Assert.Equal(New Object() {topList, nestedList}, form.lstBlockFileLists.Items.Cast(Of Object)().ToArray())

        ' A search that leaves the list empty disables Start Conversion again.
        form.btnClearFileList.PerformClick()
        ' A fresh empty folder yields no lists.
        form.SetInputDirectory(NewFolder())
        Assert.False(form.btnStartConversion.Enabled)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ClearListEmptiesTheList()
        Dim series As String = NewFolder("TSeries-001")
        WriteBlockList(series, "Cycle00001_Filelist.txt")
        Dim form As frmMain = ShowMainForm()
        form.SetInputDirectory(series)

        form.btnClearFileList.PerformClick()

        Assert.Empty(form.lstBlockFileLists.Items)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub UntickingRipToInputFolderEnablesTheOutputBrowseButton()
        Dim output As String = NewFolder("out")
        Dim form As frmMain = ShowMainForm()

        form.chkRipImagesToInputDirectory.Checked = False
        ' Unticking first enables browsing, and SetOutputDirectory then fills the text box.
        form.SetOutputDirectory(output)

        Assert.True(form.btnBrowseOutputDirectory.Enabled)
        Assert.Equal(output, form.txtOutputDirectory.Text)

        form.chkRipImagesToInputDirectory.Checked = True
        Assert.False(form.btnBrowseOutputDirectory.Enabled)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub LogExceptionErrorAppendsAnEntryBesideTheProgram()
        ' The log's length before the test marks where this test's entries begin, so older entries
        ' are not read.
        Dim before As Long = ExceptionLogLength()
        Dim form As frmMain = ShowMainForm()

        Try
            Throw New InvalidOperationException("probe for the exception log")
        Catch ex As InvalidOperationException
            ' While the log is held open elsewhere the entry is lost, but the worker's next one is written.
            Using held As New FileStream(ExceptionLogPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                ' The call must return without throwing while the file is locked, or the exception
                ' would fail the test.
                form.LogExceptionError(ex, Environment.StackTrace)
            End Using
            Dim worker As New System.Threading.Thread(Sub() form.LogExceptionError(ex, Environment.StackTrace))
            worker.IsBackground = True
            worker.Start()
            ' The test thread is blocked in Join and pumps no messages, so the worker's call must
            ' finish without waiting for the form's thread.
            Assert.True(worker.Join(10000))
        End Try

        Dim added As String = ExceptionLogAddedSince(before)
        Assert.StartsWith("TimeStamp: ", added)
        Assert.Contains("  Exception: probe for the exception log", added)
        Assert.Contains("InvalidOperationException", added)
        form.Dispose()
    End Sub
End Class
