Namespace Global.Heuristics
    ''' <summary>
    ''' Process facts that AsyncQuarantine reads through Windows calls. Where a call is missing
    ''' (Mono) it throws, and the caller's Catch takes its fallback.
    ''' </summary>
    Public Module ProcessHeuristics
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure PROCESS_BASIC_INFORMATION
            Public ExitStatus As IntPtr
            Public PebBaseAddress As IntPtr
            Public AffinityMask As IntPtr
            Public BasePriority As IntPtr
            Public UniqueProcessId As IntPtr
            Public InheritedFromUniqueProcessId As IntPtr
        End Structure

        <Runtime.InteropServices.DllImport("ntdll.dll")>
        Private Function NtQueryInformationProcess(processHandle As IntPtr, processInformationClass As Integer, ByRef processInformation As PROCESS_BASIC_INFORMATION, processInformationLength As Integer, ByRef returnLength As Integer) As Integer
        End Function

        <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
        Private Function QueryFullProcessImageName(hProcess As IntPtr, dwFlags As Integer, lpExeName As Text.StringBuilder, ByRef lpdwSize As Integer) As Boolean
        End Function

        <Runtime.CompilerServices.Extension()>
        Public Function Parent(process As Process) As Process
            Dim pbi As New PROCESS_BASIC_INFORMATION
            Dim returnLength As Integer
            Dim status As Integer = NtQueryInformationProcess(process.Handle, 0, pbi, Runtime.InteropServices.Marshal.SizeOf(pbi), returnLength)
            If status <> 0 Then Throw New ComponentModel.Win32Exception(status)
            Return Process.GetProcessById(pbi.InheritedFromUniqueProcessId.ToInt32())
        End Function

        Public Function GetMainModuleFileName(process As Process, Optional buffer As Integer = 1024) As String
            Dim fileName As New Text.StringBuilder(buffer)
            Dim size As Integer = buffer
            If Not QueryFullProcessImageName(process.Handle, 0, fileName, size) Then
                Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error())
            End If
            Return fileName.ToString()
        End Function

        ''' <summary>
        ''' True when the file carries an Authenticode signature that can be read.
        ''' </summary>
        Public Function IsSigned(path As String) As Boolean
            Try
                Return Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(path) IsNot Nothing
            Catch
                Return False
            End Try
        End Function
    End Module
End Namespace
