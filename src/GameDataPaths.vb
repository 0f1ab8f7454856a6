' Resolves every data directory and file path from two roots, a per-user data directory and the
' install directory, both fixed at construction. Most paths are built from the user data root with
' Path.Combine, while Messages, Sounds, Textures and construction prefer the install directory
' when that folder exists there. Nothing is cached: each property recomputes its path, and the
' fallback ones check the disk on every call, so results follow the disk state at call time.
' CreateSubdirectories builds the tree, and the shared GetDataPath picks the user data root from
' the registry.
Imports System.IO

Public Class GameDataPaths

    ''' <summary>
    ''' Set only by the constructor; every path property dereferences one of these, so both must be
    ''' non-Nothing.
    ''' </summary>
    Private _userDataDir As DirectoryInfo
    Private _installDir As DirectoryInfo

    Public ReadOnly Property RootInstallPath As String
        Get
            Return _installDir.FullName
        End Get
    End Property

    Public ReadOnly Property UserDataDirPath As String
        Get
            Return _userDataDir.FullName
        End Get
    End Property

    ''' <summary>
    ''' INI files live directly in the user data root, so this equals UserDataDirPath and its backup
    ''' folder is &lt;userdata&gt;\backup.
    ''' </summary>
    Public ReadOnly Property INIDirPath As String
        Get
            Return UserDataDirPath
        End Get
    End Property

    Public ReadOnly Property INIBackupDirPath As String
        Get
            Return Path.Combine(INIDirPath, "backup")
        End Get
    End Property

    Public ReadOnly Property TSARDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "TSARs")
        End Get
    End Property

    Public ReadOnly Property TSARBackupDirPath As String
        Get
            Return Path.Combine(TSARDirPath, "backup")
        End Get
    End Property

    ''' <summary>
    ''' TSARs, IMAutorackDB, connections and the other plain folders sit directly under the user
    ''' data root, and each has fixed subfolders built on it.
    ''' </summary>
    Public ReadOnly Property IMAutoDBDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "IMAutorackDB")
        End Get
    End Property

    Public ReadOnly Property IMAutoDBBackupDirPath As String
        Get
            Return Path.Combine(IMAutoDBDirPath, "backup")
        End Get
    End Property

    Public ReadOnly Property ConnMapDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "connections")
        End Get
    End Property

    Public ReadOnly Property ConnMapTexturesDirPath As String
        Get
            Return Path.Combine(ConnMapDirPath, "textures")
        End Get
    End Property

    ''' <summary>
    ''' Rechecked on every call: if &lt;install&gt;\Messages exists it wins, otherwise
    ''' &lt;userdata&gt;\Messages, so the answer changes if that install folder appears or
    ''' disappears.
    ''' </summary>
    Public ReadOnly Property MessagesDirPath As String
        Get
            Dim installMessages = Path.Combine(RootInstallPath, "Messages")
            If IO.Directory.Exists(installMessages) Then
                Return installMessages
            End If
            ' fallback to user data
            Return Path.Combine(UserDataDirPath, "Messages")
        End Get
    End Property

    Public ReadOnly Property LogDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "Log")
        End Get
    End Property

    Public ReadOnly Property YardsDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "yards")
        End Get
    End Property

    Public ReadOnly Property YardsBackupDirPath As String
        Get
            Return Path.Combine(YardsDirPath, "backup")
        End Get
    End Property

    Public ReadOnly Property YardsTexturesDirPath As String
        Get
            Return Path.Combine(YardsDirPath, "textures")
        End Get
    End Property

    Public ReadOnly Property YardsNotesDirPath As String
        Get
            Return Path.Combine(YardsDirPath, "yardnotes")
        End Get
    End Property

    Public ReadOnly Property YardsWagBackupDirPath As String
        Get
            Return Path.Combine(YardsDirPath, "wagbackup")
        End Get
    End Property

    Public ReadOnly Property TrainsDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "trains")
        End Get
    End Property

    Public ReadOnly Property TrainsBackupDirPath As String
        Get
            Return Path.Combine(TrainsDirPath, "backup")
        End Get
    End Property

    Public ReadOnly Property TrainsTransferDirPath As String
        Get
            Return Path.Combine(TrainsDirPath, "transfer")
        End Get
    End Property

    Public ReadOnly Property TrainsExtractedDirPath As String
        Get
            Return Path.Combine(TrainsDirPath, "trainsextracted")
        End Get
    End Property

    Public ReadOnly Property OpsFilesDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "FYMOpFiles")
        End Get
    End Property

    Public ReadOnly Property TrainTrackerDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "TrainTracker")
        End Get
    End Property

    Public ReadOnly Property CarMarksDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "CarMarks")
        End Get
    End Property

    Public ReadOnly Property ColorFilesDirPath As String
        Get
            Return Path.Combine(UserDataDirPath, "ColourFiles")
        End Get
    End Property

    ''' <summary>
    ''' Kept under the trains folder as LTMonitor, a name unlike the property's;
    ''' GetTrainMonitorFilepath builds on it.
    ''' </summary>
    Public ReadOnly Property TrainsRunMonitorDirPath As String
        Get
            Return Path.Combine(TrainsDirPath, "LTMonitor")
        End Get
    End Property

    ''' <summary>
    ''' Also under trains, named Monitor; GetYardMonitorDirectory adds a per-yard folder beneath it.
    ''' </summary>
    Public ReadOnly Property AuxMonitorDirPath As String
        Get
            Return Path.Combine(TrainsDirPath, "Monitor")
        End Get
    End Property

    Public ReadOnly Property SoundsDirPath As String
        Get
            Dim installSounds = Path.Combine(RootInstallPath, "Sounds")
            If IO.Directory.Exists(installSounds) Then
                Return installSounds
            End If
            ' fallback to user data
            Return Path.Combine(UserDataDirPath, "Sounds")
        End Get
    End Property

    ''' <summary>
    ''' Unlike Messages and Sounds, the fallback is the user data root itself, not a Textures
    ''' subfolder: with no &lt;install&gt;\Textures, texture files are read straight from
    ''' &lt;userdata&gt;.
    ''' </summary>
    Public ReadOnly Property TexturesDirPath As String
        Get
            Dim texDir = Path.Combine(RootInstallPath, "Textures")
            If Not IO.Directory.Exists(texDir) Then
                ' fallback to user data
                texDir = UserDataDirPath
            End If
            Return texDir
        End Get
    End Property

    Public ReadOnly Property CRSDirPath As String
        Get
            Return Path.Combine(YardsDirPath, "CRS")
        End Get
    End Property

    ''' <summary>
    ''' Same install-first rule as Messages; the construction textures and backup folders below
    ''' follow whichever root wins, so they can sit inside the install directory.
    ''' </summary>
    Public ReadOnly Property ConstructionDirPath As String
        Get
            Dim installCon = Path.Combine(RootInstallPath, "construction")
            If IO.Directory.Exists(installCon) Then
                Return installCon
            End If
            ' fallback to user data
            Return Path.Combine(UserDataDirPath, "construction")
        End Get
    End Property

    Public ReadOnly Property ConstructionTexturesDirPath As String
        Get
            Return Path.Combine(ConstructionDirPath, "textures")
        End Get
    End Property

    Public ReadOnly Property ConstructionBackupDirPath As String
        Get
            Return Path.Combine(ConstructionDirPath, "backup")
        End Get
    End Property

    Public Sub New(ByVal userDataDir As DirectoryInfo, ByVal installDir As DirectoryInfo)
        _userDataDir = userDataDir
        _installDir = installDir
    End Sub

    ''' <summary>
    ''' Directory.CreateDirectory creates missing parents and does nothing for folders that exist,
    ''' so list order does not matter and the repeated root entry from INIDirPath is harmless.
    ''' Sounds and Textures are not listed, while Messages and the three construction paths may
    ''' resolve into the install directory, where the construction textures and backup folders then
    ''' get created.
    ''' </summary>
    Public Sub CreateSubdirectories()
        Dim userDataDirectories = {UserDataDirPath,
                                   INIDirPath,
                                   INIBackupDirPath,
                                   TSARDirPath,
                                   TSARBackupDirPath,
                                   IMAutoDBDirPath,
                                   IMAutoDBBackupDirPath,
                                   ConnMapDirPath,
                                   ConnMapTexturesDirPath,
                                   LogDirPath,
                                   MessagesDirPath,
                                   YardsDirPath,
                                   YardsTexturesDirPath,
                                   YardsNotesDirPath,
                                   TrainsDirPath,
                                   TrainsBackupDirPath,
                                   OpsFilesDirPath,
                                   TrainTrackerDirPath,
                                   CarMarksDirPath,
                                   ColorFilesDirPath,
                                   TrainsRunMonitorDirPath,
                                   TrainsTransferDirPath,
                                   YardsWagBackupDirPath,
                                   AuxMonitorDirPath,
                                   TrainsExtractedDirPath,
                                   CRSDirPath,
                                   ConstructionDirPath,
                                   ConstructionTexturesDirPath,
                                   ConstructionBackupDirPath,
                                   YardsBackupDirPath}

        For Each d In userDataDirectories
            CreateDirectory(d)
        Next
    End Sub

    ''' <summary>
    ''' Thin wrapper over Directory.CreateDirectory, used by the per-yard getters below so their
    ''' folders exist before the path is returned.
    ''' </summary>
    Public Sub CreateDirectory(ByVal dirpath As String)
        Directory.CreateDirectory(dirpath)
    End Sub

    Public Function GetINIFilepath(ByVal iniFilename As String) As String
        Return Path.Combine(INIDirPath, iniFilename)
    End Function

    ''' <summary>
    ''' Texture and sound paths inherit the install-or-user fallback of their directories, so the
    ''' same file name can map to different folders between calls if those install folders change.
    ''' </summary>
    Public Function GetTextureFilepath(ByVal textureFilename As String) As String
        Return Path.Combine(TexturesDirPath, textureFilename)
    End Function

    Public Function GetSoundFilepath(ByVal soundFilename As String) As String
        Return Path.Combine(SoundsDirPath, soundFilename)
    End Function

    Public Function GetColorsFilepath(ByVal colorsFilename As String) As String
        Return Path.Combine(ColorFilesDirPath, colorsFilename)
    End Function

    Public Function GetTrainMonitorFilepath(ByVal monitorFilename As String) As String
        Return Path.Combine(TrainsRunMonitorDirPath, monitorFilename)
    End Function

    ''' <summary>
    ''' Builds '&lt;yardID&gt;.&lt;extension&gt;' with the dot added here, so the extension is
    ''' passed without one: yard 42 with 'dat' gives '42.dat'.
    ''' </summary>
    Private Function GetYardDataFilename(ByVal yardID As Integer, ByVal extension As String) As String
        Return String.Format("{0}.{1}", yardID, extension)
    End Function

    Public Function GetYardDataFilepath(ByVal yardID As Integer, ByVal extension As String) As String
        Return Path.Combine(YardsDirPath, GetYardDataFilename(yardID, extension))
    End Function

    ''' <summary>
    ''' Same file name as the live yard file, placed in yards\backup.
    ''' </summary>
    Public Function GetYardDataBackupFilepath(ByVal yardID As Integer, ByVal extension As String) As String
        Return Path.Combine(YardsBackupDirPath, GetYardDataFilename(yardID, extension))
    End Function

    ''' <summary>
    ''' Creates the folder as a side effect on each call, e.g. yard 7 gives
    ''' &lt;userdata&gt;\yards\textures\7, so callers can write into it at once.
    ''' </summary>
    Public Function GetYardTextureDirFilepath(ByVal yardID As Integer) As String
        Dim dir = Path.Combine(YardsTexturesDirPath, CStr(yardID))
        CreateDirectory(dir)
        Return dir
    End Function

    Public Function GetTrainFilepath(ByVal filename As String) As String
        Return Path.Combine(TrainsDirPath, filename)
    End Function

    Public Function GetTrainBackupFilepath(ByVal filename As String) As String
        Return Path.Combine(TrainsBackupDirPath, filename)
    End Function

    Public Function GetYardMonitorDirectory(ByVal yardID As Integer) As String
        Dim dir = Path.Combine(AuxMonitorDirPath, CStr(yardID))
        CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Uses the yard file naming inside ConstructionDirPath, which may be the install directory
    ''' rather than user data.
    ''' </summary>
    Public Function GetConstructionDataFilepath(ByVal yardID As Integer, ByVal extension As String) As String
        Return Path.Combine(ConstructionDirPath, GetYardDataFilename(yardID, extension))
    End Function

    ''' <summary>
    ''' Chooses the data root in three steps: the registry value, then &lt;appPath&gt;\server1 if it
    ''' holds FYMOptions.zip, then a fixed folder under the roaming application data folder, which
    ''' is created. The registry is written only when the first step found nothing, so a stored path
    ''' is returned as is, even if that folder is gone.
    ''' </summary>
    Public Shared Function GetDataPath(ByVal appPath As String) As String
        Dim writeToReg = False
        ' Check the registry for application data path
        Dim datapath As String = ReadDataPathFromRegistry()
        ' If the datapath was not found, then either this is the first
        ' startup or the user deleted the registry.
        ' Check for server1 subfolder right here in the same directory
        ' as the executable
        If datapath Is Nothing Then
            ' Set before the server1 check so the chosen path is stored whichever later branch
            ' supplies it.
            writeToReg = True
            If File.Exists(Path.Combine(appPath, "server1", "FYMOptions.zip")) Then
                datapath = Path.Combine(appPath, "server1")
            End If
        End If

        ' Make sure we have a good data path; this is the intended case for a 'normal' installation.
        If datapath Is Nothing Then
            writeToReg = True
            ' Reached when neither the registry nor server1 gave a path; CreateDirectory makes
            ' sure the folder exists before it is returned.
            datapath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Freight Yard Manager")
            Directory.CreateDirectory(datapath)
        End If

        If writeToReg Then
            WriteDataPathToRegistry(datapath)
        End If

        Return datapath
    End Function

    ''' <summary>
    ''' Reads DataPath from HKEY_CURRENT_USER\SOFTWARE\FYM; returns Nothing when the FYM key or the
    ''' value is missing, as CStr leaves Nothing unchanged.
    ''' </summary>
    Private Shared Function ReadDataPathFromRegistry() As String
        Dim hkcu = My.Computer.Registry.CurrentUser
        Dim sw = hkcu.OpenSubKey("SOFTWARE", False)
        Dim fymsub = sw.OpenSubKey("FYM", False)
        Dim data As String = Nothing
        If fymsub IsNot Nothing Then
            data = CStr(fymsub.GetValue("DataPath", Nothing))
            fymsub.Close()
        End If
        sw.Close()
        Return data
    End Function

    ''' <summary>
    ''' Stores the data root under HKEY_CURRENT_USER\SOFTWARE\FYM, overwriting any earlier DataPath
    ''' value.
    ''' </summary>
    Public Shared Sub WriteDataPathToRegistry(ByVal dataPath As String)
        Dim hkcu = My.Computer.Registry.CurrentUser
        Dim sw = hkcu.OpenSubKey("SOFTWARE", False)
        ' Opening FYM writable works through the read-only SOFTWARE handle; only creating the key
        ' needs SOFTWARE itself opened for writing, as done just below.
        Dim fymsub = sw.OpenSubKey("FYM", True)
        If fymsub Is Nothing Then
            Using swWritable = hkcu.OpenSubKey("SOFTWARE", True)
                ' CreateSubKey returns a writable key, which SetValue needs.
                fymsub = swWritable.CreateSubKey("FYM")
            End Using
        End If
        fymsub.SetValue("DataPath", dataPath)
        fymsub.Close()
        sw.Close()
    End Sub

End Class
