' Starts a command and returns only when the started process has ended, keeping the form
' responsive. Shell returns a process id, OpenProcess turns it into a handle, and the handle is
' polled once a second. Between polls, DoEvents lets the form process its messages. Any error
' returns False.
Imports System.Runtime.InteropServices
Module ModShellSynchrone
    Private Declare Function WaitForSingleObject _
        Lib "Kernel32" (ByVal hHandle As Integer, ByVal _
                        dwMilliseconds As Integer) As Integer
    Private Declare Function CloseHandle Lib "Kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function OpenProcess Lib "Kernel32" (ByVal dwDesiredAccess As Integer, _
        ByVal bInheritHandle As Integer, _
        ByVal dwProcessID As Integer) As Integer
    Private Declare Function SetEnvironmentVariable Lib "Kernel32" Alias "SetEnvironmentVariableA" (ByVal lpName As String, _
        ByVal lpValue As String) As Integer
    Private Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF
    Public Function ShellWait(ByVal vCommand As String,
             Optional ByRef vWinStyle As AppWinStyle = AppWinStyle.NormalFocus) As Boolean
        On Error GoTo MaLabel
        Dim lReturn As Integer
        Dim hProg As Integer
        ' With Wait set to False, Shell returns the process id at once.
        lReturn = Shell(vCommand, vWinStyle, False, -1)
        hProg = OpenProcess(PROCESS_ALL_ACCESS, 0, lReturn)
        Do
            ' 258 is WAIT_TIMEOUT. Any other result, whether the process ended or the wait failed,
            ' ends the loop with True.
            If WaitForSingleObject(hProg, 1000) <> 258 Then
                ShellWait = True
                Exit Do
            End If
            Application.DoEvents()
        Loop
        CloseHandle(hProg)
FinLabel:
        On Error GoTo 0
        Exit Function
MaLabel:
        ShellWait = False
        Resume FinLabel
    End Function

End Module
