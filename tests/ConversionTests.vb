''' <summary>
''' Runs whole conversions through the main form. Each test builds a temporary series folder with
''' raw blocks and a block file list, loads it with SetInputDirectory and clicks Start Conversion.
''' It then pumps messages until the worker's last call on the form, so no call reaches a disposed
''' form. The checks cover the tif files, the raw blocks left or deleted, files moved to a
''' redirected output folder and the CSV written from a voltage recording. The abort test clicks
''' twice without pumping, so the second click lands while the worker runs.
''' </summary>
Public Class ConversionTests
    <Fact>
    Public Sub StartConversionRipsBesideTheBlocksAndDeletesThem()
        Dim series As String = NewFolder("TSeries-001")
        ' Each block holds its own name as text, so each tif can be matched to its block by its
        ' content.
        WriteBlockList(series, "Cycle00001_Filelist.txt", "RAWDATA_000000", "RAWDATA_000001")
        Dim form As frmMain = ShowMainForm()
        form.SetInputDirectory(series)

        form.btnStartConversion.PerformClick()
        PumpUntilConversionEnds(form)

        Assert.Equal("RAWDATA_000000", File.ReadAllText(Path.Combine(series, "RAWDATA_000000.tif")))
        Assert.Equal("RAWDATA_000001", File.ReadAllText(Path.Combine(series, "RAWDATA_000001.tif")))
        ' Delete image blocks starts ticked, so a plain run removes the raw blocks after ripping.
        Assert.False(File.Exists(Path.Combine(series, "RAWDATA_000000")))
        Assert.False(File.Exists(Path.Combine(series, "RAWDATA_000001")))
        Assert.Equal("Start Conversion", form.btnStartConversion.Text)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub RedirectedOutputMovesTheResultsIntoAFolderNamedAfterTheInput()
        Dim series As String = NewFolder("in", "TSeries-001")
        Dim listPath As String = WriteBlockList(series, "Cycle00001_Filelist.txt", "RAWDATA_000000")
        ' A settings file and a References subfolder sit beside the blocks to show that the whole
        ' folder is moved, not just the tifs.
        File.WriteAllText(Path.Combine(series, "TSeries-001.xml"), "settings")
        Directory.CreateDirectory(Path.Combine(series, "References"))
        File.WriteAllText(Path.Combine(series, "References", "reference.tif"), "reference")
        Dim output As String = NewFolder("out")
        Dim form As frmMain = ShowMainForm()
        form.SetInputDirectory(series)
        ' Rip to input is unticked before the output folder is set, matching the order a user must
        ' follow, since browsing is enabled only then. Delete is unticked so the raw block
        ' survives.
        form.chkRipImagesToInputDirectory.Checked = False
        form.chkDeleteImageBlocks.Checked = False
        form.SetOutputDirectory(output)

        form.btnStartConversion.PerformClick()
        PumpUntilConversionEnds(form)

        ' The output holds a folder named after the input folder, "TSeries-001", and the results
        ' land there.
        Dim moved As String = Path.Combine(output, "TSeries-001")
        Assert.True(File.Exists(Path.Combine(moved, "RAWDATA_000000.tif")))
        Assert.True(File.Exists(Path.Combine(moved, "TSeries-001.xml")))
        Assert.True(File.Exists(Path.Combine(moved, "References", "reference.tif")))
        ' The list and raw block stay in the input folder, but References is gone from it, so it
        ' was moved rather than copied.
        Assert.True(File.Exists(listPath))
        Assert.True(File.Exists(Path.Combine(series, "RAWDATA_000000")))
        Assert.False(Directory.Exists(Path.Combine(series, "References")))
        ' With delete unticked the list keeps its one entry; PumpUntilConversionEnds waits for an
        ' empty list only when delete is ticked.
        Assert.Single(form.lstBlockFileLists.Items)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub VoltageRecordingListIsConvertedToCsv()
        Dim series As String = NewFolder("TSeries-002")
        ' BinaryWriter stores each Short as two little-endian bytes, so the block is six bytes,
        ' and the CSV expects one decimal value per line.
        Dim samples() As Short = {1, -2, 300}
        Using writer As New BinaryWriter(File.Create(Path.Combine(series, "VoltageRecording_001")))
            For Each sample As Short In samples
                writer.Write(sample)
            Next
        End Using
        ' A "VRFilelist" name marks a voltage recording list rather than an image block list.
        File.WriteAllLines(Path.Combine(series, "Cycle00001_VRFilelist.txt"), {"VoltageRecording_001"})
        Dim form As frmMain = ShowMainForm()
        form.SetInputDirectory(series)

        form.btnStartConversion.PerformClick()
        PumpUntilConversionEnds(form)

        Assert.Equal(New String() {"1", "-2", "300"}, File.ReadAllLines(Path.Combine(series, "VoltageRecording_001.csv")))
        Assert.False(File.Exists(Path.Combine(series, "VoltageRecording_001")))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AbortStopsTheRunAndRestoresTheInputs()
        Dim series As String = NewFolder("TSeries-003")
        WriteBlockList(series, "Cycle00001_Filelist.txt", "RAWDATA_000000")
        Dim form As frmMain = ShowMainForm()
        form.SetInputDirectory(series)

        form.btnStartConversion.PerformClick()
        ' While the worker runs, the start button reads "Abort Conversion" and clearing the list
        ' is disabled.
        Assert.Equal("Abort Conversion", form.btnStartConversion.Text)
        Assert.False(form.btnClearFileList.Enabled)
        ' A second click on the same button aborts the run.
        form.btnStartConversion.PerformClick()

        Assert.Equal("Start Conversion", form.btnStartConversion.Text)
        Assert.True(form.btnClearFileList.Enabled)
        Assert.True(form.chkRipImagesToInputDirectory.Enabled)
        Assert.Equal("Status: Conversion process aborted", StatusText(form))
        ' The raw block is still there, so the abort came before any deletion.
        Assert.True(File.Exists(Path.Combine(series, "RAWDATA_000000")))
        ' Runs what the aborted worker had already sent to the form, while the form is there.
        Application.DoEvents()
        form.Dispose()
    End Sub
End Class
