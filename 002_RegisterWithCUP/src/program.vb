' Registers or unregisters a component with the CUP program by reading both programs' locations
' from the registry and launching CUP with feature arguments. Main turns command-line letters into
' silent, unregister and check flags, then calls GetCUP for the executable, WARFolder for the
' component folder and version, and RunAndWait to run CUP and judge success by exit code. Only
' after a successful registration with the check flag does it start CUP once more in silent mode,
' unless a COCO installer process is found. Results go to the console, and also to message boxes
' unless silent is set.
Imports Microsoft.Win32

Module RegisterWithCUP

    Public Function WARFolder(ByRef folder As String, ByRef version As String) As Boolean

        ' Get the WAR installation folder and version from the registry
        version = Registry.GetValue("HKEY_CLASSES_ROOT\CLSID\{0BE9CCFD-29B4-4A42-B34E-76F5FE9B6BB4}\CapeDescription", "ComponentVersion", Nothing)
        ' Registry.GetValue returns the Nothing default when the key or value is absent; the
        ' version must be read first because it names the InprocServer32 subkey read next.
        If version Is Nothing Then Return False

        Dim path As String = Registry.GetValue("HKEY_CLASSES_ROOT\CLSID\{0BE9CCFD-29B4-4A42-B34E-76F5FE9B6BB4}\InprocServer32\" & version, "CodeBase", Nothing)
        If (path Is Nothing) Then Return False

        If path.Length > 7 Then
            ' Remove "file://" at beginning of path
            If String.Compare(path.Substring(0, 7), "file://", True) = 0 Then
                path = path.Substring(8)
            End If
        End If

        ' Remove subpaths, leaving only the installation folder
        folder = path.Replace("/", "\")
        ' InStrRev is 1-based, so Left(folder, p - 1) drops the last backslash and file name:
        ' "C:\x\y.dll" gives p = 5 and folder "C:\x". With no backslash the whole path is kept.
        Dim p As Integer = InStrRev(folder, "\")
        If p > 0 Then
            folder = Left(folder, p - 1)
        End If

        Return True
    End Function

    Public Function GetCUP(ByRef path As String) As Boolean

        ' Get the CUP executable path from the registry
        path = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\CUP", Nothing, Nothing)
        ' A Nothing value name reads the key's unnamed default value, which is expected to hold
        ' the executable path.
        Return Not (path Is Nothing)

    End Function

    ''' <summary>
    ''' Blocks until the program exits and succeeds only on exit code 0; errorMsg is set only when
    ''' starting throws, so a nonzero exit returns False with errorMsg unchanged.
    ''' </summary>
    Public Function RunAndWait(ByVal prog As String, ByVal args As String, ByRef errorMsg As String) As Boolean

        Dim start_info As New ProcessStartInfo(prog)
        start_info.UseShellExecute = False
        start_info.Arguments = args
        start_info.WindowStyle = ProcessWindowStyle.Normal
        start_info.WorkingDirectory = CurDir()
        start_info.CreateNoWindow = False
        start_info.RedirectStandardError = False
        Try
            Dim proc As Process = Process.Start(start_info)
            proc.WaitForExit()
            Return proc.ExitCode = 0
        Catch ex As Exception
            errorMsg = ex.Message
            Return False
        End Try

    End Function

    Sub Main()

        Dim silent As Boolean = False
        Dim unregister As Boolean = False
        Dim check As Boolean = False
        Dim option_pos As Integer
        Dim cup_path As String
        Dim msg As String
        Dim cup_error As String

        ' The command line includes the program path, quoted when it was launched with quotes, so
        ' the options start after that path.
        Dim cmdLine As String = Environment.CommandLine()

        ' Get the potential strings with command line options
        Dim options As String = Nothing
        If cmdLine(0) = """" Then
            ' Double quotes, look for the second one
            option_pos = InStr(2, cmdLine, """")
            If option_pos > 0 Then
                options = cmdLine.Substring(option_pos)
            End If
        Else
            ' No double quotes, look for the first space
            option_pos = InStr(2, cmdLine, " ")
            If option_pos > 0 Then
                options = cmdLine.Substring(option_pos)
            End If
        End If

        If Not options Is Nothing Then
            ' Replace any spaces and indicators (/ and - characters)
            options = options.Replace(" ", "")
            options = options.Replace(vbTab, "")
            options = options.Replace("/", "")
            options = options.Replace("-", "")

            ' Loop over all letters and interpret them as command options
            For option_pos = 0 To options.Length - 1
                Dim option_char As String = options.Substring(option_pos, 1)
                Select Case option_char
                    ' Help prints and returns before any registry access, so no registration
                    ' happens.
                    Case "h", "H", "?"
                        ' Show command line options
                        Console.WriteLine("RegisterWithCUP command line options:")
                        Console.WriteLine("-?  print this help and exit")
                        Console.WriteLine("-h  print this help and exit")
                        Console.WriteLine("-s  suppress error messages, silent")
                        Console.WriteLine("-u  unregister")
                        Console.WriteLine("-i  installation, will silently check for updates")
                        Return
                    Case "s", "S"
                        ' Silent
                        silent = True
                    Case "u", "U"
                        ' Unregister
                        unregister = True
                    Case "i", "I"
                        ' Installation, check for updates
                        check = True
                    ' Letters are handled in order, so silent only hides this box if "s" came
                    ' earlier: "-sx" prints only, "-xs" also shows the box.
                    Case Else
                        msg = "Unknown command line option: " & option_char
                        Console.WriteLine(msg)
                        If silent = False Then MsgBox(msg, MsgBoxStyle.Critical, "RegisterWithCup")
                        Return
                End Select
            Next
            ' Unregistering never triggers the update check, even with -i.
            If unregister Then
                check = False
            End If
        End If

        ' Get the data from the registry
        ' HKEY_CLASSES_ROOT\CLSID\{0BE9CCFD-29B4-4A42-B34E-76F5FE9B6BB4}\CapeDescription
        ' ComponentVersion		REG_SZ	2.0
        ' ComponentVersion		REG_SZ	2.2.0
        Dim war_folder As String = Nothing
        Dim warVersion As String = Nothing
        ' A missing CUP or WAR ends the run after reporting; nothing is launched.
        If Not GetCUP(cup_path) Then
            If silent = False Then
                MsgBox("CUP is not installed", MsgBoxStyle.Information, "Register with CUP:")
            End If
            Console.WriteLine("CUP is not installed")
        Else
            Console.WriteLine("Using CUP installation: " & cup_path)
            If Not WARFolder(war_folder, warVersion) Then
                If silent = False Then
                    MsgBox("WAR is not installed", MsgBoxStyle.Critical, "Register with CUP:")
                End If
                Console.WriteLine("WAR is not installed...")
            Else
                Console.WriteLine("WAR installation folder: " & war_folder)
                Console.WriteLine("WAR installation version: " & warVersion)
                Dim args As String
                If unregister Then
                    args = "/removefeature EPA"
                Else
                    ' The folder is quoted because it may contain spaces; the version read from
                    ' the registry is the last argument.
                    args = "/addfeature EPA """ + war_folder + """ www.updates.example:cup/epa " + warVersion
                End If
                cup_error = Nothing
                ' A failed run returns before the success message and the update check.
                If Not RunAndWait(cup_path, args, cup_error) Then
                    cup_error = "Failed to run CUP: " & cup_error
                    Console.WriteLine(cup_error)
                    If Not silent Then
                        MsgBox(cup_error, MsgBoxStyle.Critical, "RegisterWithCUP:")
                    End If
                    Return
                End If
                ' The prefix is joined with "egistration..." to form "Unregistration" or
                ' "Registration".
                If unregister Then
                    msg = "Unr"
                Else
                    msg = "R"
                End If
                msg = msg & "egistration with CUP succeeded"
                Console.WriteLine(msg)
                If check Then
                    Dim coco_is_installing As Boolean = False
                    Try
                        ' Reading MainModule can throw for processes that cannot be inspected; the
                        ' inner Catch skips those so the search continues, and the outer one
                        ' covers GetProcesses failing.
                        Dim p As Process() = Process.GetProcesses()
                        For option_pos = 0 To UBound(p)
                            Try
                                ' Any process whose main module name contains "COCOInstall_"
                                ' suppresses the update check.
                                If InStr(p(option_pos).MainModule.ModuleName, "COCOInstall_") > 0 Then
                                    Console.WriteLine("Not checking for updates: COCO installer is running")
                                    coco_is_installing = True
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next

                    Catch
                    End Try
                    If Not coco_is_installing Then
                        Console.WriteLine("Checking for updates...")

                        ' Run CUP with /silent to check for updates
                        Dim start_info As New ProcessStartInfo(cup_path)
                        start_info.UseShellExecute = False
                        start_info.Arguments = "/silent"
                        start_info.WindowStyle = ProcessWindowStyle.Normal
                        start_info.WorkingDirectory = CurDir()
                        start_info.CreateNoWindow = False
                        start_info.RedirectStandardError = False
                        Try
                            ' CUP is started without waiting and its exit code is not read, so
                            ' only a failure to start is reported.
                            Dim proc As Process = Process.Start(start_info)
                        Catch
                            Console.WriteLine("Failed to check for updates...")
                        End Try
                    End If
                End If
            End If
        End If
    End Sub
End Module
