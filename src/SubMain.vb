' Applies a downloaded update by waiting until the target process (URCalendar, or the first
' command-line argument) has exited. It then renames every "~"-suffixed file under the startup
' folder and its subfolders over the original file. Finally it restarts the target executable if
' that file exists.
Imports System.IO
Imports System.Threading
Imports System.Diagnostics
Module SubMain
    Sub Main()
        Thread.Sleep(3000)
        Dim processName As String = "URCalendar"
        If System.Environment.GetCommandLineArgs.Length > 1 Then
            processName = System.Environment.GetCommandLineArgs(1)
        End If
        ' Checks again after each OK, while Cancel exits before any file is replaced.
        While Process.GetProcessesByName(processName).Length > 0
            If MsgBox("检测到" & processName & "未关闭，请关闭后重试。" & vbCrLf & vbCrLf & "Please close URCalendar first.", MsgBoxStyle.Critical + vbOKCancel, "未更新成功") = MsgBoxResult.Cancel Then
                End
            End If
        End While
        更新下载成功的文件(Application.StartupPath)
        If File.Exists(Application.StartupPath & "\" & processName & ".exe") Then
            Process.Start(Application.StartupPath & "\" & processName & ".exe")
        End If
    End Sub
    Private Sub 更新下载成功的文件(ByVal Path As String)
        Dim di As New System.IO.DirectoryInfo(Path)
        Dim d1 As System.IO.DirectoryInfo
        Dim f1 As System.IO.FileInfo
        For Each f1 In di.GetFiles()
            ' For example "a.dll~" replaces "a.dll", and the old file is deleted first because
            ' File.Move throws when the destination exists.
            If Strings.Right(f1.Name, 1) = "~" Then
                If File.Exists(Left(f1.FullName, Len(f1.FullName) - 1)) Then
                    File.Delete(Left(f1.FullName, Len(f1.FullName) - 1))
                End If
                File.Move(f1.FullName, Left(f1.FullName, Len(f1.FullName) - 1))
            End If
        Next f1
        For Each d1 In di.GetDirectories()
            更新下载成功的文件(d1.FullName)
        Next d1
    End Sub

End Module
