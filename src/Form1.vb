''' <summary>
''' On load, the form checks whether the native processor is 64-bit and which Windows release is
''' running, then launches the matching .msu package stored beside the executable. IsPlatformX64
''' asks kernel32 for native system info, so a 32-bit process on 64-bit Windows still reports
''' 64-bit. GetOSVersion maps the platform ID and the major and minor version numbers to a name
''' string. The load handler compares that result against the exact strings "Windows Vista" and
''' "Windows 7". The application then ends whether or not a package was started.
''' </summary>
Public Class Form1
    Private Const PROCESSOR_ARCHITECTURE_INTEL = 0
    Private Const PROCESSOR_ARCHITECTURE_IA64 = 6
    Private Const PROCESSOR_ARCHITECTURE_AMD64 = 9
    Private Const PROCESSOR_ARCHITECTURE_UNKNOWN = &HFFFF

    ''' <summary>
    ''' This is the executable's folder with a trailing backslash; the load handler appends a
    ''' package file name, so the packages must sit next to the .exe.
    ''' </summary>
    Private PATH As String = My.Application.Info.DirectoryPath + "\"

    ''' <summary>
    ''' The fields must keep this order and these sizes because the structure is marshalled
    ''' sequentially into the native buffer; only wProcessorArchitecture is read.
    ''' </summary>
    Public Structure SYSTEM_INFO
        Public wProcessorArchitecture As Short
        Public wReserved As Short
        Dim dwPageSize As Integer
        Dim lpMinimumApplicationAddress As IntPtr
        Dim lpMaximumApplicationAddress As IntPtr
        Dim dwActiveProcessorMask As IntPtr
        Dim dwNumberOfProcessors As Integer
        Dim dwProcessorType As Integer
        Dim dwAllocationGranularity As Integer
        Dim wProcessorLevel As Short
        Dim wProcessorRevision As Short
    End Structure
    Declare Auto Sub GetNativeSystemInfo Lib "kernel32.dll" (ByRef lpSystemInfo As SYSTEM_INFO)

    Public Shared Function IsPlatformX64() As Boolean
        Dim is64Bit As Boolean = False
        Dim version As OperatingSystem = Environment.OSVersion
        Dim systemInfo As SYSTEM_INFO

        ' The native call is made only on version 5.1 or later; older systems skip it and report
        ' False.
        If (version.Version.Major > 5) Or (version.Version.Major = 5 And version.Version.Minor >= 1) Then
            GetNativeSystemInfo(systemInfo)
            ' Only IA64 (6) and AMD64 (9) count as 64-bit; Intel (0), unknown and any other value
            ' leave the result False.
            Select Case systemInfo.wProcessorArchitecture
                Case PROCESSOR_ARCHITECTURE_IA64
                    is64Bit = True
                Case PROCESSOR_ARCHITECTURE_AMD64
                    is64Bit = True
            End Select
        End If

        Return is64Bit
    End Function

    Public Function GetOSVersion() As String
        Dim OSVar As String
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                OSVar = "Win 3.1"
            Case PlatformID.Win32Windows
                ' Win9x releases differ only by minor version: 0, 10 and 90.
                Dim win9xNumber As Integer = Environment.OSVersion.Version.Minor
                If win9xNumber = 0 Then
                    OSVar = "Win95"
                Else
                    If win9xNumber = 10 Then
                        OSVar = "Win98"
                    Else
                        If win9xNumber = 90 Then
                            OSVar = "WinME"
                        Else
                            OSVar = "Unknown"
                        End If
                    End If
                End If
            Case PlatformID.Win32NT
                ' For example, major 6 with minor 1 yields "Windows 7", and any major version
                ' above 6 yields "Unknown".
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        OSVar = "NT 3.51"
                    Case 4
                        OSVar = "NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                OSVar = "Win2000"
                            Case 1
                                OSVar = "WinXP"
                            Case 2
                                OSVar = "Win2003"
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                OSVar = "Windows Vista"
                            Case 1
                                OSVar = "Windows 7"
                        End Select
                    Case Else
                        OSVar = "Unknown"
                End Select
            Case PlatformID.WinCE
                OSVar = "Win CE"
        End Select
        Return OSVar
    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Architecture picks the x64 or x86 file. Version 6.0 and 6.1 are exclusive, so at most
        ' one Process.Start runs and PATH is appended once. Any other version starts nothing.
        If IsPlatformX64() = True Then
            If GetOSVersion() = "Windows Vista" Then
                PATH += "Windows6.0-KB917607-x64.msu"
                Process.Start(PATH)
            End If
            If GetOSVersion() = "Windows 7" Then
                PATH += "Windows6.1-KB917607-x64.msu"
                Process.Start(PATH)
            End If
        Else
            If GetOSVersion() = "Windows Vista" Then
                PATH += "Windows6.0-KB917607-x86.msu"
                Process.Start(PATH)
            End If
            If GetOSVersion() = "Windows 7" Then
                PATH += "Windows6.1-KB917607-x86.msu"
                Process.Start(PATH)
            End If
        End If
        End
    End Sub

End Class
