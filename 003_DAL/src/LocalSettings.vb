' Stores per-module settings as indented JSON in a Settings.json file under a per-module folder of
' the temp storage directory, and checks whether finger scanning is both switched on and backed by
' a running Windows service. GetWorkstationSettings reads the file through GetSettings, or builds
' a new instance when no file exists, then lets the object fill its own gaps through
' CheckSettings; Save writes it back through SaveSettings. GetFilename creates the module folder
' before any read or write.
Imports System.IO
Imports System.ServiceProcess
Imports DAL.Models
Imports Newtonsoft.Json

Public Module LocalSettings

    ''' <summary>
    ''' Each member's ToString becomes a folder name, so renaming a member moves where its settings
    ''' file is looked for.
    ''' </summary>
    Private Enum ModuleTypes
        Workstation
        Checkout
        Arrivals
        Calling
        ZeroTouch
    End Enum

    Public Class WorkstationSettings
        Implements ISettings

        ''' <summary>
        ''' Contains is case-sensitive, so only a lowercase "server" in the machine name turns
        ''' remote shutdown off. Json.NET also runs this constructor before applying stored values,
        ''' so a value saved in the file overrides this default.
        ''' </summary>
        Public Sub New()
            EnableRemoteShutdown = Not Environment.MachineName.Contains("server")
        End Sub

        Property DicomMediaDeleteAfterImport As Boolean
        Property DicomMediaPath As String
        Property EnableRemoteShutdown As Boolean
        Property PrinterDotMatrix As String
        Property PrinterFax As String
        Property PrinterGeneral As String
        Property PrinterLabel As String
        Property PrinterReceipt As String
        Property ImageEditingProgram As String
        Property MagnifierX As Integer
        Property MagnifierY As Integer

        Public Sub CheckSettings() Implements ISettings.CheckSettings
            ' Only Nothing triggers the fallback; an empty string stays as it is, and if the file
            ' is missing no program is set at all.
            If ImageEditingProgram Is Nothing Then
                Dim msPaint = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "mspaint.exe")
                If File.Exists(msPaint) Then ImageEditingProgram = msPaint
            End If
        End Sub

        Public Sub Save() Implements ISettings.Save
            SaveSettings(Of WorkstationSettings)(Me, ModuleTypes.Workstation)
        End Sub
    End Class

    Public Function GetWorkstationSettings() As WorkstationSettings
        Return GetSettings(Of WorkstationSettings)(ModuleTypes.Workstation)
    End Function

    Private Function GetFilename(moduleType As ModuleTypes) As String
        ' For example, the Workstation module resolves to TempStorage\Workstation\Settings.json.
        Dim dataPath = Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage), moduleType.ToString)
        CreateMissingDir(dataPath)
        Return Path.Combine(dataPath, "Settings.json")
    End Function

    Private Sub CreateMissingDir(dataPath As String)
        If Directory.Exists(dataPath) Then Exit Sub
        Directory.CreateDirectory(dataPath)
    End Sub

    ''' <summary>
    ''' T must implement ISettings and have a parameterless constructor, but nothing constrains it,
    ''' so a wrong T fails with a cast error only at run time.
    ''' </summary>
    Private Function GetSettings(Of T)(moduleType As ModuleTypes) As T
        Dim filename = GetFilename(moduleType)
        Dim result As ISettings
        If File.Exists(filename) Then
            Dim json = My.Computer.FileSystem.ReadAllText(filename)
            result = CType(JsonConvert.DeserializeObject(Of T)(json), ISettings)
        Else
            result = CType(Activator.CreateInstance(GetType(T)), ISettings)
        End If
        ' Runs for both loaded and newly built objects, so files saved before a property existed
        ' still get its default.
        result.CheckSettings()
        Return CType(result, T)
    End Function

    Private Sub SaveSettings(Of T)(settings As T, moduleType As ModuleTypes)
        Dim filename = GetFilename(moduleType)
        Dim json = JsonConvert.SerializeObject(settings, Formatting.Indented)
        ' False overwrites the whole file rather than appending.
        My.Computer.FileSystem.WriteAllText(filename, json, False)
    End Sub

    Public Function FingerScannerWantedAndInstalled() As Boolean

        Dim settings = SystemSettings.GetCachedSystemSettings(10)
        ' When the feature is off, the service list is never queried.
        If Not settings.UseFingerScanners Then Return False

        Using controller = GetController("Neurotechnology")
            ' AndAlso keeps Status from being read when no service matched; Using accepts Nothing
            ' and then disposes nothing.
            Return controller IsNot Nothing AndAlso
                controller.Status = ServiceControllerStatus.Running
        End Using
    End Function

    Private Function GetController(serviceName As String) As ServiceController
        ' The name match is an exact, case-sensitive comparison of ServiceName.
        Dim services = ServiceController.GetServices().ToList()
        Dim controller = services.FirstOrDefault(Function(s) s.ServiceName = serviceName)
        ' Only the returned controller is kept; the caller disposes it.
        services.Where(Function(s) s IsNot controller).ToList().ForEach(Sub(s) s.Dispose())
        Return controller
    End Function

    ''' <summary>
    ''' GetSettings casts to this interface so it can call CheckSettings on any settings type.
    ''' </summary>
    Friend Interface ISettings
        Sub CheckSettings()
        Sub Save()
    End Interface

End Module
