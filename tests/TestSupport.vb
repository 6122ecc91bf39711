Imports System.Threading

''' <summary>
''' Shows the main window as Main does, and pumps its messages while a worker runs: the
''' worker's Invoke calls wait for the form's thread.
''' </summary>
Friend Module TestSupport
    Function ShowMainForm() As frmMain
        Dim form As New frmMain()
        ' Mono raises Load from inside the creation of a shown form's handle, before the form
        ' knows its thread, so until Show returns InvokeRequired is False on every thread and the
        ' queued switches could reach the form straight from their own. A handle made while the
        ' form is hidden leaves Load to Show, with the thread known.
        Dim handle As IntPtr = form.Handle
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Sub PumpUntil(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do Until condition()
            If Date.Now > deadline Then Throw New TimeoutException("The form did not reach the expected state; " & StatusText(clsFrmComm.FrmMain))
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Pumps until the worker has made its last call on the form: after the final status it
    ''' re-enables the inputs and, when it deletes the blocks, then empties the list. Calls left
    ''' over would reach the form after it is disposed, and restart its status timer there.
    ''' </summary>
    Sub PumpUntilConversionEnds(ByVal form As frmMain)
        PumpUntil(Function() StatusText(form) = "Status: Conversion complete")
        PumpUntil(Function() form.btnClearFileList.Enabled AndAlso
                      Not (form.chkDeleteImageBlocks.Checked AndAlso form.lstBlockFileLists.Items.Count > 0))
    End Sub

    Function StatusText(ByVal form As frmMain) As String
        Return form.sbrStatus.Panels(0).Text
    End Function

    ''' <summary>
    ''' The log that LogExceptionError appends to, beside the program that runs.
    ''' </summary>
    Public ReadOnly ExceptionLogPath As String = Path.Combine(Application.StartupPath, "diag_rawImageConverterException.txt")

    Function ExceptionLogLength() As Long
        Return If(File.Exists(ExceptionLogPath), New FileInfo(ExceptionLogPath).Length, 0)
    End Function

    Function ExceptionLogAddedSince(ByVal length As Long) As String
        Return File.ReadAllText(ExceptionLogPath).Substring(CInt(length))
    End Function

    Function NewFolder(ByVal ParamArray parts() As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each part As String In parts
            folder = Path.Combine(folder, part)
        Next
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A block file list in the folder naming the given raw blocks, each written with its own
    ''' name as its data.
    ''' </summary>
    Function WriteBlockList(ByVal folder As String, ByVal listName As String, ByVal ParamArray blocks() As String) As String
        For Each block As String In blocks
            File.WriteAllText(Path.Combine(folder, block), block)
        Next
        Dim listPath As String = Path.Combine(folder, listName)
        File.WriteAllLines(listPath, blocks)
        Return listPath
    End Function
End Module
