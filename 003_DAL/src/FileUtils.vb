Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices.ComTypes

Imports System.Management
Imports System.Reflection

Imports System.Text
Imports System.Text.RegularExpressions
Imports DAL.Models
Imports System.Diagnostics.FileVersionInfo
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports Microsoft.Win32

Imports Encryption


Public Module FileUtils
	''' <summary>
	''' A process using a file or folder
	''' </summary>
	Public Class ProcessObj
		Public Property Process As Process
		Public Property Path As String
		Public Property CommandLine As String
	End Class


    Public Function WhoIsLocking(ByVal path As String) As List(Of Process)
        Const ERROR_MORE_DATA As Integer = 234
        Dim key As UInt32 = 0
        Dim key_str As String = Guid.NewGuid().ToString()
	    Dim processes As New List(Of Process)

	    ' Each call gets a new GUID as its session key, so calls running at the same time never
	    ' share a session.
	    Dim res As Integer = RmStartSession(key, 0, key_str)
	    If (res <> 0) Then Throw New Exception("Could not begin restart session.  Unable to determine file locker.")

	    Try
		    Dim pnProcInfoNeeded  As UInt32 = 0
		    Dim pnProcInfo As UInt32 = 0
		    Dim lpdwRebootReasons As UInt32 = RmRebootReasonNone

		    Dim resources() As String = New String() {path}	   	' just check the one resource

		    res = RmRegisterResources(key, CType(resources.Length, UInt32), resources, 0, Nothing, 0, Nothing)
		    If (res <> 0) Then Throw New Exception("Could not register resource.")

		    'Note: there's a race condition here -- the first call to RmGetList() returns
		    '      the total number of process. However, when we call RmGetList() again to get
		    '      the actual processes this number may have increased.
		    res = RmGetList(key, pnProcInfoNeeded, pnProcInfo, Nothing, lpdwRebootReasons)

		    If (res = ERROR_MORE_DATA) Then

			    ' The array is sized to the count from the first call. If more processes lock the
			    ' file by now, the second call fails with ERROR_MORE_DATA and the exception below
			    ' is thrown.
			    Dim processInfo(CInt(pnProcInfoNeeded - 1)) As RM_PROCESS_INFO
			    pnProcInfo = pnProcInfoNeeded

				res = RmGetList(key, pnProcInfoNeeded, pnProcInfo, processInfo, lpdwRebootReasons)
				If (res = 0) Then
					processes = New List(Of Process)(CType(pnProcInfo, Integer))

					For i As Integer = 0 To CInt(pnProcInfo) - 1
						Try
							' A process can exit between the list and this lookup, and
							' GetProcessById then throws. Such entries are skipped, so the result
							' can be shorter than pnProcInfo.
							processes.Add(Process.GetProcessById(processInfo(i).Process.dwProcessId))
						Catch
						End Try
					Next
				Else
					Throw New Exception("Could not list processes locking resource.")
				End If
			ElseIf (res <> 0) Then
				Throw New Exception("Could not list processes locking resource. Failed to get size of result.")
			End If
		Finally
			' The session is ended whether the listing succeeds or throws, so no Restart Manager
			' session is left open.
			RmEndSession(key)
		End Try

		Return processes
	End Function


    ''' <summary>
    ''' Return the path of the file in the current dir
    ''' </summary>
    Public Function FileInCurrentDir(filename As String) As String

	    ' Find app dir
	    Dim fldr As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
	    Return Path.Combine(fldr, filename)
    End Function

    ''' <summary>
    ''' Delete a file if it exists
    ''' </summary>
    Public Function DeleteFile(ByVal strFile As String) As Boolean
        Try
            If File.Exists(strFile) Then
                ' File.Delete throws on a read-only file, so it is made Normal first. A missing
                ' file also counts as success.
                File.SetAttributes(strFile, FileAttributes.Normal)
                File.Delete(strFile)
            End If
            Return True
        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Is file in use: it can't be opened exclusively. A missing file is not in use.
    ''' </summary>
    Public Function IsFileInUse(filename As String) As Boolean

        Try
            File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.None).Dispose()
            Return False
        Catch ex As FileNotFoundException
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Rename a file 
    ''' </summary>
    Public Function RenameFile(origName As String, newName As String) As Boolean

        Try
            If File.Exists(origName) Then
                File.SetAttributes(origName, FileAttributes.Normal)
                ' newName must be a bare file name. The file keeps its folder. A missing source
                ' returns True.
                My.Computer.FileSystem.RenameFile(origName, newName)
            End If
            Return True
        Catch

        End Try

        Return False
    End Function

    ''' <summary>
    ''' If the file is readonly, make it writable
    ''' </summary>
    Public Function EnsureNotReadonly(filename As String) As Boolean

        Try
            If File.Exists(filename) Then
                File.SetAttributes(filename, FileAttributes.Normal)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Take a string and clean it up to make it a valid filename
    ''' </summary>
    Function CleanFileName(filenameNoPath As String) As String

        ' Make sure it only contains legal filename chars
        Dim invalids As String = New String(Path.GetInvalidFileNameChars()) & New String(Path.GetInvalidPathChars())

        For Each c As Char In invalids
            ' Each invalid character is removed rather than replaced, so the result can be empty.
            filenameNoPath = filenameNoPath.Replace(c.ToString(), "")
        Next

        Return filenameNoPath.Trim()

    End Function


    ''' <summary>
    ''' Return the lowercase 32 hex Md5 checksum of a file
    ''' </summary>
    Public Function GetFileMd5(ByVal filename As String) As String

        ' Use input string to calculate MD5 hash
        Using inputStream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)

            ' FileStream opened for reading only allows other readers. A file another process
            ' holds open for writing makes this throw.
            Using md5 = New MD5CryptoServiceProvider()

                Dim hashBytes = md5.ComputeHash(inputStream)
                Return FileUtils.ByteArrayToString(hashBytes)

            End Using
        End Using

    End Function

    Public Sub CopyWithRetries(source As String, destination As String)

        Retries.Retry(Sub()
                          ' File.Copy carries the source attributes over, so a read-only source
                          ' would leave a read-only copy without the next line.
                          File.Copy(source, destination, True)
                          ' Remove read-only attribute if we copied database files over
                          File.SetAttributes(destination, FileAttributes.Normal)
                      End Sub, "is being used", 1000, 5, 1.5)

    End Sub

    ''' <summary>
    ''' Does the path to our file exist? Don't throw exceptions
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    Public Function DirectoryExists(filename As String) As Boolean
        Try
            ' This tests the folder holding filename, not filename itself. A root path has no
            ' parent, so it gives False.
            Dim filenameDir As String = Path.GetDirectoryName(filename)
            Return Directory.Exists(filenameDir)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If the directory for a given file doesn't exist, create it
    ''' </summary>
    Public Sub EnsureDirectoryExistsForFile(filename As String)
        ' A bare file name has an empty parent, which CreateDirectory rejects by throwing.
        Dim filenameDir As String = Path.GetDirectoryName(filename)

        If Directory.Exists(filenameDir) Then Return

        Directory.CreateDirectory(filenameDir)
    End Sub


    ''' <summary>
    ''' Return locations of special dirs we use
    ''' </summary>
    Public Function GetSpecialDir(dirEnum As SpecialDir, ParamArray paths() As String) As String
        Dim specDir As String = Nothing

        Dim SubDirs As List(Of String) = paths.ToList()

        Select Case dirEnum
            Case SpecialDir.Desktop
                specDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Case SpecialDir.TempStorage
                specDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Ixmenex")
            Case SpecialDir.Ixmenex
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
            Case SpecialDir.IxmenexDocuments
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
                SubDirs.Insert(0, "Documents")
            Case SpecialDir.IxmenexInstallation
                ' Note FileIO.SpecialDirectories.ProgramFiles can return the *wrong* path for 32bit processes running
                ' on 64 bit machines. (Ie. 32bit will always say Program Files (x86)
                Return Path.Combine(FileIO.SpecialDirectories.ProgramFiles, "Ixmenex")

            Case SpecialDir.IxmenexSounds
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
                SubDirs.Insert(0, "Sounds")

            Case SpecialDir.AppointmentTypeSounds
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
                ' Must be last
                SubDirs.Insert(0, "AppointmentTypes")
                SubDirs.Insert(0, "Sounds")

            Case SpecialDir.Images
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
                SubDirs.Insert(0, "Images")

            Case SpecialDir.SystemImages
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
                SubDirs.Insert(0, "SystemImages")

            Case SpecialDir.Updates
                Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
                specDir = DataSettings.DataStoragePath
                SubDirs.Insert(0, "Updates")

        End Select

        ' The caller's paths follow the fixed subfolder. With no paths, the base folder itself is
        ' returned.
        For Each subdir In SubDirs
            specDir = Path.Combine(specDir, subdir)
        Next

        '' Ensure the directory exists
        EnsurePathExists(specDir)

        Return specDir
    End Function

    Private Sub EnsurePathExists(p As String)
        ' A last segment with an extension is taken as a file name. Nothing is created for it, but
        ' its parent folders are also not created.
        If Path.GetExtension(p) = "" Then
            ' Lets assume it is a dir
            Directory.CreateDirectory(p)
        End If
    End Sub

    Public Sub DeleteDirContents(directoryPath As String)
        ' If the database dir doesn't exist, we're done!
        If Not Directory.Exists(directoryPath) Then Return

        ' Might have read-only attributes
        FixAttributesDeep(directoryPath)

        ' ... and files from root dir

        Dim files As List(Of String) = Directory.GetFiles(directoryPath).ToList()
        files.ForEach(Sub(f) File.Delete(f))

        ' ... And Subdirectories recursively
        Dim subdirs As List(Of String) = Directory.GetDirectories(directoryPath).ToList()
        subdirs.ForEach(Sub(dir) Directory.Delete(dir, True))


    End Sub

    Public Sub DeleteDirDeep(directoryPath As String)
        ' If the database dir doesn't exist, we're done!
        If Not Directory.Exists(directoryPath) Then Return

        ' Might have read-only attributes - or certainly will later anyway
        FixAttributesDeep(directoryPath)

        ' ... And Subdirectories recursively
        Dim subDirs As List(Of String) = Directory.GetDirectories(directoryPath).ToList()
        ' Children are removed first, each with its own attribute pass, before the root is
        ' deleted.
        subDirs.ForEach(Sub(subDir) FileUtils.DeleteDirDeep(subDir))

        ' ... And then delete the root directory
        Directory.Delete(directoryPath, True)
    End Sub

    Public Sub FixAttributesDeep(directoryPath As String)
        ' Make sure all the directories and files are *not* read-only.
        If Not Directory.Exists(directoryPath) Then Return

        ' Recurse into subdirectories first
        Dim subDirs As List(Of String) = Directory.GetDirectories(directoryPath).ToList()
        ' Only file attributes are reset. Folder attributes are left as they are.
        subDirs.ForEach(Sub(subDir) FileUtils.FixAttributesDeep(subDir))

        ' ... and files from root dir
        Dim files As List(Of String) = Directory.GetFiles(directoryPath).ToList()
        files.ForEach(Sub(f) File.SetAttributes(f, FileAttributes.Normal))

    End Sub

	Public Function GetExecutingAssemblyName() As AssemblyName
		Dim a As Assembly = Assembly.GetExecutingAssembly
		Dim n As AssemblyName = a.GetName
		Return n
	End Function


	Public Function ExecHiddenProcess(startInfo As ProcessStartInfo, Optional captureOutput As Boolean = False, Optional maxWaitMs As Long = 10000, Optional shellCommand As String = Nothing) As String
		With startInfo
			' Enforce invisibility / redirection settings
			.CreateNoWindow = True
			.WindowStyle = ProcessWindowStyle.Hidden
			' Redirecting streams requires UseShellExecute = False, and CreateNoWindow only takes
			' effect with it.
			.UseShellExecute = False
			.RedirectStandardOutput = captureOutput
			.RedirectStandardInput = Not shellCommand Is Nothing
		End With

		' Launch process
		Dim output$ = String.Empty
		Using p As Process = Process.Start(startInfo)

			' Send the command to the shell, if desired
			' (good for those programs that don't handle parameters well)
			If Not shellCommand Is Nothing Then
				With p.StandardInput
					.WriteLine(shellCommand)
					.Flush()
					' Closing stdin signals end of input. A shell that reads commands then runs
					' the line and exits instead of waiting for more.
					.Close()
				End With
			End If

			' Get output from the process as it comes, so the wait below still ends a process that hangs
			Dim reading = If(captureOutput, p.StandardOutput.ReadToEndAsync(), Nothing)

			' Enforce max wait time
			If Not p.WaitForExit(CInt(maxWaitMs)) Then
				p.Kill()
				Throw New Exception("Process timed out")
			End If
			If captureOutput Then output = reading.Result

		End Using

		' Inform the caller of the program's output
		Return output

	End Function

	''' <summary>
	''' Test if a process is running
	''' </summary>
	''' <param name="processName">The name of the process, in general just the file name without the file extension</param>
	''' <returns>true if process is running</returns>
	Public Function IsProcessRunning(processName As String) As Boolean
		Dim pName() As Process = Process.GetProcessesByName(processName)
		' UBound of an empty array is -1, so no match gives False.
		Return UBound(pName) >= 0
	End Function


	Public Sub StartProcessUsingShell(name As String)

		Dim startInfo As New ProcessStartInfo
		With startInfo
			' Enforce invisibility / redirection settings
			.FileName = name
			.UseShellExecute = True
			.CreateNoWindow = True
			.WindowStyle = ProcessWindowStyle.Hidden
		End With

		' Launch process
		Process.Start(startInfo)

	End Sub

    Public Sub KillProcessesByName(name As String)
        Dim processes As List(Of Process) = Process.GetProcessesByName(name).ToList()
        processes.ForEach(Sub(p) p.Kill())
    End Sub

    ''' <summary>
    ''' This is probably not allowed in 64bit windows! See GetLongPathName in System32pa
    ''' </summary>
    Public Function GetAllProcesses() As List(Of ProcessObj)

        ' Use WMI to get all processes and details. It's a lot faster, but to get the pointer, we need the rest from Process
        Const query As String = "SELECT ProcessId, ExecutablePath, CommandLine FROM Win32_Process"

        Using searcher As New Management.ManagementObjectSearcher(query)

            Using moc As ManagementObjectCollection = searcher.Get()

                Dim processes As Process() = Process.GetProcesses()

                ' The join drops any process found in only one of the two snapshots, such as one
                ' that started or exited between them. Path and CommandLine can be Nothing for
                ' processes WMI cannot inspect.
                Dim results = From p In processes
                    Join mo In moc.Cast(Of ManagementObject)() _
                    On p.Id Equals CType(Math.Truncate(mo.Item("ProcessId")), UInteger)
                    Select New ProcessObj With {.Process = p,
                                                .Path = CType(mo("ExecutablePath"), String),
                                                .CommandLine = CType(mo("CommandLine"), String)}

                ' Convert to list 
                Return results.ToList()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Format a byte count with its unit
    ''' </summary>
    Public Function BytesToString(b As Long) As String
        Dim order As Integer = 0
        Dim size As Double = b
        ' Uses > and not >=, so exactly 1024 stays "1024.0 Bytes". Example: 1536 gives order 1
        ' and "1.5 KB". An order above 4 gets no unit.
        While size > 1024
            order += 1
            size = b / Math.Pow(1024, order)
        End While

        Dim suffix As String = ""
        Select Case order
            Case 0
                suffix = "Bytes"
            Case 1
                suffix = "KB"
            Case 2
                suffix = "MB"
            Case 3
                suffix = "GB"
            Case 4
                suffix = "TB"
        End Select

        Return String.Format("{0:F1} {1}", size, suffix)
    End Function


    ''' <summary>
    ''' Determine if the current process has the Administrator role
    ''' </summary>
    ''' <remarks>On Windows XP machines, role isn't supported so defaults to True</remarks>
    ''' <returns>True if either admin role is not supported, or User has admin role</returns>
    Public Function HaveAdminRole() As Boolean

        ' Pre Vista, all were admins
        If Environment.OSVersion.Version.Major < 6 Then Return True

        ' Newer versions of windows, we properly enforce the admin role
        Dim windowsId As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim windowsPrincipal As WindowsPrincipal = New WindowsPrincipal(windowsId)
        ' Under UAC, an administrator running without elevation is not in this role here.
        Return windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator)

    End Function

    ''' <summary>
    ''' If the installation was set up initially on the same folder structure as to that of our development machine, 
    ''' AND we don't actually have the fileshare, then we need to mount our directory on the network share.
    ''' </summary>
    ''' <remarks>This is really only for our development and testing purposes</remarks>
    Public Sub InitDataStoragePathFileshare()
        ' If this is the development machine AND the root fileshare directory doesn't exist,
        ' then we know we need should try to mount the development fileshare
        Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)

        ' If the session DataStoragePath exists, we're good.
        If Directory.Exists(DataSettings.DataStoragePath) Then Return

        ' Only this one machine gets its path overwritten and saved. Every other machine keeps the
        ' missing path.
        If Environment.MachineName = "WORKSTATION-7" Then

            ' Development only!
            DataSettings.DataStoragePath = "C:\Ixmenex\Dev\Databases\Dirs\ixmenex_dev"
            DataSettings.Save(True)

        End If

    End Sub


    ''' <summary>
    ''' If our system setting is not in a usable state, notify the user
    ''' </summary>
    ''' <returns></returns>
    Public Function DataStoragePathValid() As Boolean
        Try
            Dim DataSettings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
            Return Directory.Exists(DataSettings.DataStoragePath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetDataStoragePathError(path As String) As String

        If Not Directory.Exists(path) Then
            Return $"Path '{path}' does not exist or you do not have access permissions"
        End If

        ' Every one of these folders must exist and pass the write, read and delete test. The
        ' first failure found is the message returned.
        Dim dirs$() = {"DICOM", "Documents", "Images", "Sounds", "SystemImages", "Templates", "Updates"}

        ' Test that our required base directories exist and we can access them
        For Each dir As String In dirs
            Dim dirpath = IO.Path.Combine(path, dir)
            If Not Directory.Exists(dirpath) Then
                Return $"Missing required directory '{dirpath}'"
            Else
                Dim writeError = GetPathAuthorizationError(dirpath)
                If writeError IsNot Nothing Then Return writeError ' Exit
            End If
        Next

        ' It's good
        Return Nothing
    End Function


    ''' <summary>
    ''' Validate that we can read and write to the folder
    ''' </summary>
    Private Function GetPathAuthorizationError(path As String) As String
        ' An existing TestFile.txt is truncated by File.Create and then deleted.
        Dim testfile = IO.Path.Combine(path, "TestFile.txt")

        ' Can write?
        Try
            File.Create(testfile).Dispose()
        Catch ex As Exception
            Return $"Cannot write to '{path}'"
        End Try

        ' Can read?
        Try
            File.OpenRead(testfile).Dispose()
        Catch ex As Exception
            Return $"Cannot read from '{path}'"
        End Try

        ' Can delete?
        Try
            File.Delete(testfile)
        Catch ex As Exception
            Return $"Cannot delete from '{path}'"
        End Try

        Return Nothing ' Success!
    End Function

    ''' <summary>
    ''' Use the registry to find the exe path of a service
    ''' </summary>
    ''' <remarks>This whole function requires NO admin role!</remarks>
    Public Function GetExecutablePathForService(serviceName As String) As String
        Const hive = RegistryHive.LocalMachine
        ' The 32-bit registry view is always read, whatever the process bitness.
        Const view = RegistryView.Registry32 ' Even on 64 bit windows!
        Dim keyName = "SYSTEM\CurrentControlSet\Services\" & serviceName

        Dim k = RegistryKey.OpenBaseKey(hive, view).OpenSubKey(keyName)

        ' An unknown service has no key, and the function gives Nothing.
        If k Is Nothing Then Return Nothing
        Dim exepath As String = k.GetValue("ImagePath")?.ToString()
        k.Close()
        ' A service without an ImagePath value names no executable either.
        If exepath Is Nothing Then Return Nothing

        ' If `exepath` was quoted, Unquote it. The exit the command line args.
        If exepath.StartsWith("""") Then
            ' Keeps only the text inside the first pair of quotes, which drops any arguments after
            ' it. An unquoted ImagePath keeps its arguments.
            exepath = Regex.Match(exepath, """([^""]+)""").Groups(1).Value
        End If
        ' Expand any %env_variable%s
        exepath = Environment.ExpandEnvironmentVariables(exepath)

        Return exepath

    End Function


#Region "Comparing Versions"

    ''' <summary>
    ''' Return true if the file verison of `file1` is greater than that of `file2`
    ''' </summary>
    ''' <remarks>A directory or Wildcard is not allowed - a file name</remarks>
    Public Function FileVersionGreater(file1 As String, file2 As String) As Boolean

        ' Test for file version first
        Return If(Not File.Exists(file1) OrElse Not File.Exists(file2), False, VersionGreater(GetVersionInfo(file1).FileVersion, GetVersionInfo(file2).FileVersion))

    End Function


    ''' <summary>
    ''' Return true if version v1 is greater than version v2
    ''' </summary>
    Public Function VersionGreater(v1 As String, v2 As String) As Boolean

        Dim ov1 = VersionToInt(v1)
        Dim ov2 = VersionToInt(v2)

        Return ov1 > ov2
    End Function

    Public Function VersionGreater(v1 As Version, v2 As Version) As Boolean
        ' True only when v1 sorts strictly after v2. Equal versions give False.
        Return v1.CompareTo(v2) = 1
    End Function

    Private Function VersionToInt(version As String) As Long
        ' A missing version, or one with no dot, counts as 0. It is never greater than any other
        ' version. Missing parts count as 0, text after a part's number is ignored, and each part
        ' may reach 65535, as in a file version.
        If String.IsNullOrWhiteSpace(version) Then
            Return 0
        ElseIf Not version.Contains(".") Then
            Return 0
        End If

        Dim ver As String() = version.Split(CChar("."))

        Dim intVer As Long = 0
        For v = 0 To 3
            intVer += CType(If(v < ver.Length, Val(ver(v)), 0) * (65536 ^ (3 - v)), Long)
        Next

        Return intVer
    End Function

#End Region

    Private Const RmRebootReasonNone As Integer = 0
    Private Const CCH_RM_MAX_APP_NAME As Integer = 255
    Private Const CCH_RM_MAX_SVC_NAME As Integer = 63

    Enum RM_APP_TYPE
        RmUnknownApp = 0
        RmMainWindow = 1
        RmOtherWindow = 2
        RmService = 3
        RmExplorer = 4
        RmConsole = 5
        RmCritical = 1000
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RM_UNIQUE_PROCESS
        Public dwProcessId As Integer
        Public ProcessStartTime As System.Runtime.InteropServices.ComTypes.FILETIME
    End Structure

    ''' <summary>
    ''' The layout must match the native struct. The string sizes add 1 for the terminating null.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure RM_PROCESS_INFO
        Public Process As RM_UNIQUE_PROCESS

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=CCH_RM_MAX_APP_NAME + 1)>
        Public strAppName As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=CCH_RM_MAX_SVC_NAME + 1)>
        Public strServiceShortName As String

        Public ApplicationType As RM_APP_TYPE
        Public AppStatus As UInt32
        Public TSSessionId As UInt32

        <MarshalAs(UnmanagedType.Bool)>
        Public bRestartable As Boolean
    End Structure

    Public Enum SpecialDir
        Desktop = 0
        TempStorage = 1
        Ixmenex = 2
        IxmenexDocuments = 3
        IxmenexInstallation = 4
        IxmenexSounds = 5
        AppointmentTypeSounds = 6
        Images = 7
        SystemImages = 8
        Updates = 9
    End Enum

    Private Declare Unicode Function RmRegisterResources Lib "rstrtmgr.dll" (pSessionHandle As UInt32, nFiles As UInt32, rgsFilenames() As String, nApplications As UInt32, rgApplications() As RM_UNIQUE_PROCESS, nServices As UInt32, rgsServiceNames() As String) As Integer

    Private Declare Unicode Function RmStartSession Lib "rstrtmgr.dll" (ByRef pSessionHandle As UInt32, dwSessionFlags As Int32, strSessionKey As String) As Integer

    Private Declare Function RmEndSession Lib "rstrtmgr.dll" (pSessionHandle As UInt32) As Integer

    ''' <summary>
    ''' The array is In/Out so the entries filled in natively are copied back.
    ''' </summary>
    Private Declare Function RmGetList Lib "rstrtmgr.dll" (dwSessionHandle As UInt32, ByRef pnProcInfoNeeded As UInt32, ByRef pnProcInfo As UInt32, <[In](), Out()> rgAffectedApps() As RM_PROCESS_INFO, ByRef lpdwRebootReasons As UInt32) As Integer

    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String

        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        ' Example: byte 0xAB becomes "ab". A 16-byte MD5 gives 32 characters.
        Return sb.ToString().ToLower

    End Function

End Module
