' Converts two user-chosen ROM zip archives into one new ROM zip. The window's bound properties
' collect the inputs, the build button queues BuildRom on a thread-pool thread, and a modal
' ProgressWindow shows the steps. BuildRom runs the steps in a fixed order in a scratch folder
' under the temp path: find java.exe, unpack both ROMs, decode each services.jar with apktool.jar,
' patch the N1 copy with LiquidRom files and rebuild it, move N1 framework, apps and libraries
' into the LiquidRom tree, fix version strings, then zip and optionally sign. Each step reports to
' ProgressWindow, and a failed step ends the run through ConversionUnfinishedException.
Imports System.Windows
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Diagnostics
Imports System.Reflection
Imports Ionic.Zip

Public Class MainWindow
    Implements INotifyPropertyChanged

#Region "Properties"
    Private _LiquidRomFile As String
    ''' <summary>
    ''' Path of the LiquidRom zip. It is the tree that gets repacked, and its system files are
    ''' replaced by N1 ones. The setter also raises IsReady so bindings re-evaluate readiness. VB
    ''' string comparison treats Nothing and "" as equal, so setting "" on an unset field raises no
    ''' event.
    ''' </summary>
    Public Property LiquidRomFile As String
        Get
            Return _LiquidRomFile
        End Get
        Set(ByVal value As String)
            If value <> _LiquidRomFile Then
                _LiquidRomFile = value
                OnPropertyChanged("LiquidRomFile")
                OnPropertyChanged("IsReady")
            End If
        End Set
    End Property

    Private _N1RomFile As String
    ''' <summary>
    ''' Path of the N1 zip. Its framework, apps and libraries are copied into the LiquidRom tree.
    ''' The setter also notifies IsReady.
    ''' </summary>
    Public Property N1RomFile As String
        Get
            Return _N1RomFile
        End Get
        Set(ByVal value As String)
            If value <> _N1RomFile Then
                _N1RomFile = value
                OnPropertyChanged("N1RomFile")
                OnPropertyChanged("IsReady")
            End If
        End Set
    End Property

    Private _WorkingDirectory As String
    ''' <summary>
    ''' Scratch folder for the whole conversion. BuildRom deletes and recreates it on every run, so
    ''' nothing in it survives between builds.
    ''' </summary>
    Public Property WorkingDirectory As String
        Get
            Return _WorkingDirectory
        End Get
        Set(ByVal value As String)
            If value <> _WorkingDirectory Then
                _WorkingDirectory = value
                OnPropertyChanged("WorkingDirectory")
            End If
        End Set
    End Property

    Private _IsDeleteApps As Boolean
    ''' <summary>
    ''' When True, BuildRom runs the optional step that removes two apps from the LiquidRom tree.
    ''' Otherwise it calls SkipNextStep so the progress step count stays aligned.
    ''' </summary>
    Public Property IsDeleteApps As Boolean
        Get
            Return _IsDeleteApps
        End Get
        Set(ByVal value As Boolean)
            If value <> _IsDeleteApps Then
                _IsDeleteApps = value
                OnPropertyChanged("IsDeleteApps")
            End If
        End Set
    End Property

    Private _IsSignPackage As Boolean
    ''' <summary>
    ''' When True, the final zip goes through signapk.jar to OutputFile. Otherwise the unsigned zip
    ''' is moved there unchanged.
    ''' </summary>
    Public Property IsSignPackage As Boolean
        Get
            Return _IsSignPackage
        End Get
        Set(ByVal value As Boolean)
            If value <> _IsSignPackage Then
                _IsSignPackage = value
                OnPropertyChanged("IsSignPackage")
            End If
        End Set
    End Property

    Private _ExecutableDirectory As String
    ''' <summary>
    ''' Folder of the running assembly. The tool jars and key files are copied from here. It raises
    ''' no change notification and is set once in the constructor.
    ''' </summary>
    Public Property ExecutableDirectory As String
        Get
            Return _ExecutableDirectory
        End Get
        Set(ByVal value As String)
            _ExecutableDirectory = value
        End Set
    End Property

    Private _OutputFile As String
    ''' <summary>
    ''' Destination of the finished ROM. It takes part in IsReady, so the setter notifies that too.
    ''' </summary>
    Public Property OutputFile As String
        Get
            Return _OutputFile
        End Get
        Set(ByVal value As String)
            If value <> _OutputFile Then
                _OutputFile = value
                OnPropertyChanged("OutputFile")
                OnPropertyChanged("IsReady")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts True. ButtonClick_BuildROM sets it False, and BuildRom sets it back on success or on
    ''' a reported failure.
    ''' </summary>
    Private _IsIdle As Boolean = True
    Public Property IsIdle As Boolean
        Get
            Return _IsIdle
        End Get
        Set(ByVal value As Boolean)
            If value <> _IsIdle Then
                _IsIdle = value
                OnPropertyChanged("IsIdle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read, with no stored field. It is True only when all three paths are
    ''' non-blank and pairwise different. For example, picking the same file for OutputFile and
    ''' N1RomFile yields False. The setters of those three paths raise its change event.
    ''' </summary>
    Public ReadOnly Property IsReady As Boolean
        Get
            If String.IsNullOrWhiteSpace(OutputFile) OrElse String.IsNullOrWhiteSpace(N1RomFile) OrElse String.IsNullOrWhiteSpace(LiquidRomFile) Then
                Return False
            End If
            If OutputFile = N1RomFile OrElse OutputFile = LiquidRomFile OrElse N1RomFile = LiquidRomFile Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Created fresh for each build in ButtonClick_BuildROM before BuildRom is queued. BuildRom
    ''' drives it with a strict step sequence.
    ''' </summary>
    Private _ProgressWindow As ProgressWindow
    Public Property ProgressWindow As ProgressWindow
        Get
            Return _ProgressWindow
        End Get
        Set(ByVal value As ProgressWindow)
            _ProgressWindow = value
        End Set
    End Property

#End Region

    Public Sub New()
        InitializeComponent()
        ' GetTempPath already ends with a separator, so simple concatenation gives a valid folder
        ' path.
        Me.WorkingDirectory = IO.Path.GetTempPath() & "com.galdato.autolimpot"
        Dim filepath As String = Reflection.Assembly.GetExecutingAssembly().Location
        ' Keeps everything before the last backslash. For example, "C:\Tools\app.exe" becomes
        ' "C:\Tools".
        Me.ExecutableDirectory = filepath.Substring(0, filepath.LastIndexOf("\"))
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, and sender is not used. Every step follows the same pattern:
    ''' StartNextStep, work, FinishCurrentStep. On error, CurrentStepFailed reports the step and
    ''' ConversionUnfinishedException ends the run. The number and order of Start/Skip calls must
    ''' match the steps ProgressWindow expects, so adding or removing a step here means changing
    ''' both sides.
    ''' </summary>
    Private Sub BuildRom(ByVal sender As Object)
        Try
            Me.ProgressWindow.StartNextStep()

            Dim java As String = "" 'Declare java so it stays there for all steps

            'Find java 
            Try
                ' Any exception from the automatic lookup is treated like a missing java.exe, and
                ' the code falls through to the manual prompt.
                java = UtilityClass.GetJavaInstallationPath & "\bin\java.exe"
            Catch ex As Exception
                java = String.Empty
            End Try

            ' If the user picks No, or the manual pick still points to no existing file, the step
            ' fails and the build stops. Every later step needs this java path.
            If String.IsNullOrWhiteSpace(java) OrElse Not System.IO.File.Exists(java) Then
                Select Case System.Windows.MessageBox.Show("I was not able to find Java automatically." & vbCrLf & vbCrLf & "This may be because you don't have java installed or because of a bug in the detection system. If you're SURE you have Java installed, click ""Yes"" and navigate manually to java.exe" & vbCrLf & "If you do NOT have Java installed, click ""No"", close the program, install Java (www.java.com) and try again." & vbCrLf & vbCrLf & "Search manually for java.exe?", "Java not found", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    Case MessageBoxResult.Yes
                        java = UtilityClass.GetJavaManually()
                End Select

                If Not System.IO.File.Exists(java) Then
                    Me.ProgressWindow.CurrentStepFailed("Java is not installed on this machine. Please install the Java Runtime Enviroment (www.java.com) and try again", "Unknown Error")
                    Throw New ConversionUnfinishedException
                End If
            End If
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Init temp directory
            Try
                ' Deletes the folder recursively first so files from a previous run cannot mix
                ' into this one. The later File.Copy calls without overwrite rely on the folder
                ' being empty.
                If IO.Directory.Exists(Me.WorkingDirectory) Then IO.Directory.Delete(Me.WorkingDirectory, True)
                IO.Directory.CreateDirectory(Me.WorkingDirectory)
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("I cannot get write access to the TEMP folder. Make sure you have persmission to write to the TEMP folder, that no other process is locking it and that you have enough free disk space", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Unzip N1 rom
            Try
                Using zip As ZipFile = ZipFile.Read(Me.N1RomFile)
                    ' N1 contents land in "n1rom" and LiquidRom contents in "LiquidRom". All later
                    ' paths are built by swapping these two folder names.
                    zip.ExtractAll(Me.WorkingDirectory & "\n1rom")
                End Using
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while extracting N1 Rom. The file may be damaged, or another disk related error might have appened.", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Unzip LiquidRom
            Try
                Using zip As ZipFile = ZipFile.Read(Me.LiquidRomFile)
                    zip.ExtractAll(Me.WorkingDirectory & "\LiquidRom")
                End Using
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while extracting Liquid Rom. The file may be damaged, or another disk related error might have appened.", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Copy tools to folders
            Try
                ' These copies do not overwrite, and they succeed only because the working folder
                ' was just recreated empty.
                File.Copy(Me.ExecutableDirectory & "\apktool.jar", Me.WorkingDirectory & "\apktool.jar")
                File.Copy(Me.ExecutableDirectory & "\SignApk\signapk.jar", Me.WorkingDirectory & "\signapk.jar")
                File.Copy(Me.ExecutableDirectory & "\SignApk\testkey.pk8", Me.WorkingDirectory & "\testkey.pk8")
                File.Copy(Me.ExecutableDirectory & "\SignApk\testkey.x509.pem", Me.WorkingDirectory & "\testkey.x509.pem")
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while copying tools to working directory. May be related to write permissions, missing tools in application folder or not enough disk space", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Decompile services.jar 
            Dim pi As ProcessStartInfo 'Apk tools runtime info
            Dim apkp As Process
            Dim s As System.IO.StreamReader
            Try
                pi = New ProcessStartInfo(java)
                pi.WorkingDirectory = Me.WorkingDirectory & "\LiquidRom\system\framework"
                pi.RedirectStandardOutput = True
                pi.WindowStyle = ProcessWindowStyle.Hidden
                pi.UseShellExecute = False
                pi.CreateNoWindow = True

                ' Installs framework-res.apk as the apktool framework ("if") before decoding ("d")
                ' services.jar, which needs those resources. Decoding writes services.jar.out into
                ' the process working directory, the framework folder, so later steps look for it
                ' there.
                pi.Arguments = "-jar """ & Me.WorkingDirectory & "\apktool.jar"" if """ & Me.WorkingDirectory & "\LiquidRom\system\framework\framework-res.apk"""
                apkp = Process.Start(pi)
                s = apkp.StandardOutput
                ' Stdout is redirected, so it is read to the end before WaitForExit. A full pipe
                ' buffer would otherwise block the child process and the wait. Exit codes of these
                ' decode runs are not checked, so a failed decode shows up only when a later step
                ' misses its files.
                s.ReadToEnd()
                apkp.WaitForExit()
                apkp.Dispose()
                pi.Arguments = "-jar """ & Me.WorkingDirectory & "\apktool.jar"" d """ & Me.WorkingDirectory & "\LiquidRom\system\framework\services.jar"""
                apkp = Process.Start(pi)
                s = apkp.StandardOutput
                s.ReadToEnd()
                apkp.WaitForExit()
                apkp.Dispose()
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while decompiling LiquidRom's services.jar", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Decompile n1 services.jar
            Try
                ' Same two-pass decode as above, run against the N1 tree. It creates
                ' n1rom\system\framework\services.jar.out.
                pi = New ProcessStartInfo(java)
                pi.WorkingDirectory = Me.WorkingDirectory & "\n1rom\system\framework"
                pi.RedirectStandardOutput = True
                pi.WindowStyle = ProcessWindowStyle.Hidden
                pi.UseShellExecute = False
                pi.CreateNoWindow = True

                pi.Arguments = "-jar """ & Me.WorkingDirectory & "\apktool.jar"" if """ & Me.WorkingDirectory & "\n1rom\system\framework\framework-res.apk"""
                apkp = Process.Start(pi)
                s = apkp.StandardOutput
                s.ReadToEnd()
                apkp.WaitForExit()
                apkp.Dispose()
                pi.Arguments = "-jar """ & Me.WorkingDirectory & "\apktool.jar"" d """ & Me.WorkingDirectory & "\n1rom\system\framework\services.jar"""
                apkp = Process.Start(pi)
                s = apkp.StandardOutput
                s.ReadToEnd()
                apkp.WaitForExit()
                apkp.Dispose()
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while decompiling N1's services.jar", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Patch proximity sensor
            Try
                Dim proximdata As String
                Using proxim As New StreamReader(Me.WorkingDirectory & "\n1rom\system\framework\services.jar.out\smali\com\android\server\PowerManagerService$13.smali")
                    proximdata = proxim.ReadToEnd
                    proxim.Close()
                End Using

                ' String.Replace changes every occurrence of the substring in the whole smali
                ' file, not only the first, so any other "3e8" text in that class is also
                ' rewritten.
                proximdata = proximdata.Replace("3e8", "0") '3E8 = 1000. PMS waits 1000ms before setting proximity sensors status(?)
                ' The second argument False truncates the file, so the patched text fully replaces
                ' the old contents.
                Using proxim As New StreamWriter(Me.WorkingDirectory & "\n1rom\system\framework\services.jar.out\smali\com\android\server\PowerManagerService$13.smali", False)
                    proxim.Write(proximdata)
                    proxim.Close()
                End Using
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while patching proximity sensor file", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'LED notifications
            Try
                ' Overwrite is True because the N1 tree already has its own decoded copy of this
                ' class.
                File.Copy(Me.WorkingDirectory & "\LiquidRom\system\framework\services.jar.out\smali\com\android\server\NotificationManagerService.smali", Me.WorkingDirectory & "\n1rom\system\framework\services.jar.out\smali\com\android\server\NotificationManagerService.smali", True)
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while patching LED notification file", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'USB (debugging)
            Try
                ' Removes every N1 file whose name starts with UsbService, including nested-class
                ' files such as UsbService$1.smali. The loop below then copies the LiquidRom set
                ' of the same prefix into the place the deleted files left.
                For Each d As String In Directory.GetFiles(Me.WorkingDirectory & "\n1rom\system\framework\services.jar.out\smali\com\android\server\usb")
                    If d.Split("\"c).Last.StartsWith("UsbService") Then File.Delete(d)
                Next
                For Each d As String In Directory.GetFiles(Me.WorkingDirectory & "\LiquidRom\system\framework\services.jar.out\smali\com\android\server\usb")
                    ' The path is mapped by swapping the root folder name. The copy does not
                    ' overwrite, which works only because the matching N1 files were deleted just
                    ' above.
                    If d.Split("\"c).Last.StartsWith("UsbService") Then File.Copy(d, d.Replace("\LiquidRom\", "\n1rom\"))
                Next
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while patching USB debugging link", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Build service.jar, finish patching
            Try
                ' The unmodified jar is removed so that apktool's build output becomes the only
                ' services.jar in the N1 framework folder.
                File.Delete(Me.WorkingDirectory & "\n1rom\system\framework\services.jar") 'Delete original file
                pi = New ProcessStartInfo(java)
                pi.WorkingDirectory = Me.WorkingDirectory & "\n1rom\system\framework"
                pi.RedirectStandardOutput = True
                pi.WindowStyle = ProcessWindowStyle.Hidden
                pi.UseShellExecute = False
                pi.CreateNoWindow = True
                pi.Arguments = "-jar """ & Me.WorkingDirectory & "\apktool.jar"" b """ & Me.WorkingDirectory & "\n1rom\system\framework\services.jar.out"" """ & Me.WorkingDirectory & "\n1rom\system\framework\services.jar"""
                apkp = Process.Start(pi)
                s = apkp.StandardOutput
                s.ReadToEnd()
                apkp.WaitForExit()
                ' This build, unlike the decodes, checks the exit code. A non-zero code is turned
                ' into an exception and reported as a failed step.
                If apkp.ExitCode <> 0 Then Throw New Exception("apktool exited with code " & apkp.ExitCode)
                apkp.Dispose()
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while Rebuilding service.jar", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Finally replace apps and libs
            Try
                ' The decoded folder is removed before the LiquidRom framework is emptied.
                ' Directory.GetFiles returns only top-level files, so the later copy loops never
                ' pick up the N1 services.jar.out folder.
                Directory.Delete(Me.WorkingDirectory & "\LiquidRom\system\framework\services.jar.out", True)
                ' All top-level LiquidRom framework and app files are deleted so the N1 copies
                ' below can use File.Copy without overwrite. Subfolders are left in place.
                For Each f As String In Directory.GetFiles(Me.WorkingDirectory & "\LiquidRom\system\framework")
                    File.Delete(f)
                Next
                For Each f As String In Directory.GetFiles(Me.WorkingDirectory & "\LiquidRom\system\app")
                    File.Delete(f)
                Next
                For Each f As String In Directory.GetFiles(Me.WorkingDirectory & "\n1rom\system\framework")
                    File.Copy(f, f.Replace("n1rom", "LiquidRom"))
                Next
                For Each f As String In Directory.GetFiles(Me.WorkingDirectory & "\n1rom\system\app")
                    File.Copy(f, f.Replace("n1rom", "LiquidRom"))
                Next
                ' Unlike framework and app, these four folders are merged, not replaced. An N1
                ' file is copied only if LiquidRom has no file of the same name, so LiquidRom
                ' keeps its own versions. Only top-level files of each folder are considered.
                For Each folder As String In {Me.WorkingDirectory & "\n1rom\system\lib", Me.WorkingDirectory & "\n1rom\system\bin", Me.WorkingDirectory & "\n1rom\system\xbin", Me.WorkingDirectory & "\n1rom\system\etc"}
                    For Each libfile As String In Directory.GetFiles(folder)
                        If Not File.Exists(libfile.Replace("n1rom", "LiquidRom")) Then File.Copy(libfile, libfile.Replace("n1rom", "LiquidRom"))
                    Next
                Next
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while replacing apps/libs.", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()

            'Remove Torch.apk and F.M.apk from LiquidRom   IF   values are checked
            If Me.IsDeleteApps Then
                Me.ProgressWindow.StartNextStep()
                Try
                    For Each f As String In New String() {Me.WorkingDirectory & "\LiquidRom\system\app\Torch.apk", Me.WorkingDirectory & "\LiquidRom\system\app\FM.apk"}
                        File.Delete(f)
                    Next
                Catch ex As Exception
                    Me.ProgressWindow.CurrentStepFailed("Error while deleting apps", ex.Message)
                    Throw New ConversionUnfinishedException
                End Try
                Me.ProgressWindow.FinishCurrentStep()
            Else
                ' Keeps the progress window's step index in line with the skipped optional step
                ' before the build.prop step starts.
                Me.ProgressWindow.SkipNextStep()
            End If
            Me.ProgressWindow.StartNextStep()

            'Update build.prop
            Try
                Dim incremental_N1 As String = ""
                Using build As New StreamReader(Me.WorkingDirectory & "\n1rom\system\build.prop")
                    Dim line As String
                    Do Until build.EndOfStream
                        line = build.ReadLine
                        ' Takes the text between the first and second "=". For example,
                        ' "ro.build.version.incremental=2.3.4" gives "2.3.4". If the key appears
                        ' more than once, the last match wins.
                        If line.StartsWith("ro.build.version.incremental") Then incremental_N1 = line.Split("="c)(1)
                    Loop
                    build.Close()
                End Using
                Dim incremental_LRom As String = ""
                Using build As New StreamReader(Me.WorkingDirectory & "\LiquidRom\system\build.prop")
                    Dim line As String
                    Do Until build.EndOfStream
                        line = build.ReadLine
                        If line.StartsWith("ro.build.version.incremental") Then incremental_LRom = line.Split("="c)(1)
                    Loop
                    build.Close()
                End Using

                Rem Update version string in build.prop
                Dim buildprop As String
                Using build As New StreamReader(Me.WorkingDirectory & "\LiquidRom\system\build.prop")
                    buildprop = build.ReadToEnd() : build.Close()
                End Using
                ' Swaps every occurrence of the LiquidRom version text for the N1 one, anywhere in
                ' the file. If the key was missing, incremental_LRom stays "", String.Replace
                ' throws on an empty search string, and the step is reported as failed.
                buildprop = buildprop.Replace(incremental_LRom, incremental_N1)

                Using build As New StreamWriter(Me.WorkingDirectory & "\LiquidRom\system\build.prop", False)
                    build.Write(buildprop)
                    build.Close()
                End Using

                Rem Update version string and packager string in updater-script
                Dim oldpackager_LRom As String = ""
                Dim oldversion_LRom As String = ""
                Using build As New StreamReader(Me.WorkingDirectory & "\LiquidRom\META-INF\com\google\android\updater-script")
                    Dim line As String
                    ' Scanning stops at the first line containing "PACKAGER:". A version line is
                    ' recorded only if it appears before that, and the last such line wins.
                    Do Until build.EndOfStream
                        line = build.ReadLine
                        If line.Contains("PACKAGER:") Then
                            oldpackager_LRom = line
                            Exit Do
                        Else
                            If line.Contains("M I U I - v") Then oldversion_LRom = line
                        End If
                    Loop
                    build.Close()
                End Using
                ' The script is rewritten only when at least one marker line was found. Each
                ' replacement swaps the whole recorded line for a new ui_print line, and the
                ' version line carries the N1 incremental value.
                If Not String.IsNullOrWhiteSpace(oldpackager_LRom) OrElse Not String.IsNullOrWhiteSpace(oldversion_LRom) Then
                    Dim buildscript As String
                    Using build As New StreamReader(Me.WorkingDirectory & "\LiquidRom\META-INF\com\google\android\updater-script")
                        buildscript = build.ReadToEnd() : build.Close()
                    End Using
                    If Not String.IsNullOrEmpty(oldpackager_LRom) Then buildscript = buildscript.Replace(oldpackager_LRom, "ui_print("" DEVICE: Liquid       PACKAGER: Auto-LiMPoT"");")
                    If Not String.IsNullOrEmpty(oldversion_LRom) Then buildscript = buildscript.Replace(oldversion_LRom, "ui_print(""          M I U I - v " & incremental_N1 & """);")
                    Using build As New StreamWriter(Me.WorkingDirectory & "\LiquidRom\META-INF\com\google\android\updater-script", False)
                        build.Write(buildscript)
                        build.Close()
                    End Using
                End If
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while updating build.prop", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()
            Me.ProgressWindow.StartNextStep()

            'Build the zip file
            Try
                Using z As New ZipFile()
                    ' The contents of the LiquidRom folder, now holding the N1 framework and apps,
                    ' are packed into unsigned.zip next to the tool files in the working folder.
                    z.AddDirectory(Me.WorkingDirectory & "\LiquidRom")
                    z.Save(Me.WorkingDirectory & "\unsigned.zip")
                End Using
            Catch ex As Exception
                Me.ProgressWindow.CurrentStepFailed("Error while building the new ROM zip file. May be caused by missing write permissions or not enough free space on disk", ex.Message)
                Throw New ConversionUnfinishedException
            End Try
            Me.ProgressWindow.FinishCurrentStep()

            If Me.IsSignPackage Then
                Me.ProgressWindow.StartNextStep()

                Try
                    pi = New ProcessStartInfo(java)
                    ' Java runs in the working folder, so the relative names for signapk.jar, the
                    ' two key files and unsigned.zip all resolve there. The signed output is
                    ' written straight to OutputFile.
                    pi.WorkingDirectory = Me.WorkingDirectory
                    pi.RedirectStandardOutput = True
                    pi.WindowStyle = ProcessWindowStyle.Hidden
                    pi.UseShellExecute = False
                    pi.CreateNoWindow = True
                    pi.Arguments = "-jar signapk.jar testkey.x509.pem testkey.pk8 unsigned.zip """ & Me.OutputFile & """"
                    apkp = Process.Start(pi)
                    s = apkp.StandardOutput
                    s.ReadToEnd()
                    apkp.WaitForExit()
                    If apkp.ExitCode <> 0 Then Throw New Exception("signapk exited with code " & apkp.ExitCode)
                    apkp.Dispose()
                    ' FinishCurrentStep sits inside the Try here, unlike the other steps, so it
                    ' runs only after signing returned exit code 0.
                    Me.ProgressWindow.FinishCurrentStep()
                Catch ex As Exception
                    Me.ProgressWindow.CurrentStepFailed("Error while signing ROM file. May be caused by missing write permissions or not enough free space on disk", ex.Message)
                    Throw New ConversionUnfinishedException
                End Try
            Else
                ' The signing step is skipped first so the progress step count matches before the
                ' file move.
                Me.ProgressWindow.SkipNextStep()
                Try
                    ' File.Move fails when the destination exists, so an existing output file is
                    ' deleted first.
                    If File.Exists(Me.OutputFile) Then File.Delete(Me.OutputFile)
                    File.Move(Me.WorkingDirectory & "\unsigned.zip", Me.OutputFile)
                Catch ex As Exception
                    Me.ProgressWindow.CurrentStepFailed("Error while writing final ROM file to disk. May be caused by missing write permissions or not enough free space on disk", ex.Message)
                    Throw New ConversionUnfinishedException
                End Try
            End If
            ' Reached only after every step, including the optional ones, has finished or been
            ' skipped.
            Me.ProgressWindow.Success()
            Me.IsIdle = True

        Catch cue As ConversionUnfinishedException
            Me.IsIdle = True
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for bound controls. Setters call it only when the value really
    ''' changes, which avoids redundant binding updates.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Sub ButtonClick_SelectLiquidRom(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim openfd As New OpenFileDialog()
        ' These are Windows Forms dialogs, so their DialogResult is checked, and either OK or Yes
        ' counts as a confirmed choice. Cancelling leaves the current path unchanged.
        Select Case openfd.ShowDialog()
            Case System.Windows.Forms.DialogResult.OK, System.Windows.Forms.DialogResult.Yes
                Me.LiquidRomFile = openfd.FileName
        End Select
        e.Handled = True
    End Sub

    Private Sub ButtonClick_SelectN1Rom(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim openfd As New OpenFileDialog()
        Select Case openfd.ShowDialog()
            Case System.Windows.Forms.DialogResult.OK, System.Windows.Forms.DialogResult.Yes
                Me.N1RomFile = openfd.FileName
        End Select
        e.Handled = True
    End Sub

    Private Sub ButtonClick_SelectOutputPath(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim savefd As New SaveFileDialog()
        ' Same handling as the open dialogs, but it picks the destination path. The file is not
        ' created until BuildRom finishes.
        Select Case savefd.ShowDialog()
            Case System.Windows.Forms.DialogResult.OK, System.Windows.Forms.DialogResult.Yes
                Me.OutputFile = savefd.FileName
        End Select
        e.Handled = True
    End Sub

    Private Sub ButtonClick_Exit(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' IsIdle is cleared and the ProgressWindow created before the work item is queued, so BuildRom
    ''' always finds a window to report to. ShowDialog then keeps this window modal while the
    ''' background conversion runs.
    ''' </summary>
    Private Sub ButtonClick_BuildROM(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.IsIdle = False
        Me.ProgressWindow = New ProgressWindow
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Me.BuildRom), sender)
        Me.ProgressWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the about dialog modally and does not touch the build state.
    ''' </summary>
    Private Sub ButtonAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim about As New AboutWindow
        about.ShowDialog()
    End Sub
End Class
