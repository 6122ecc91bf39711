Imports System.Threading

''' <summary>
''' Shows the main window as Main does, and pumps its messages while a worker runs: the
''' worker's Invoke calls wait for the form's thread.
''' </summary>
Friend Module TestSupport
    Function ShowMainForm() As frmMain
        Dim form As New frmMain()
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

    Function StatusText(ByVal form As frmMain) As String
        Return form.sbrStatus.Panels(0).Text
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
