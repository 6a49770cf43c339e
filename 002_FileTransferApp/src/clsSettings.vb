' Keeps the program's connection and transfer settings in a file managed by an IsoStoreSettings
' object, reached through one shared clsSettings instance. Instance builds that instance lazily,
' ForcedInstance always replaces it, and ClearInstance drops it so the next Instance call builds a
' fresh one. Each property reads one named key with a default, and each setter writes its key and
' flushes at once, so every assignment is persisted on its own.
Namespace FileTransferApp
Public Class clsSettings
    ''' <summary>
    ''' Shared across the process; the constructor call that last set it decides which settings file
    ''' all properties read and write.
    ''' </summary>
    Private Shared m_Instance As clsSettings

    Private m_SettingFile As IsoStoreSettings
    ''' <summary>
    ''' Default file name, kept when the parameterless constructor runs.
    ''' </summary>
    Private m_SettingFileName As String = "FileTransfer.Config"

    Protected Sub New()
        m_SettingFile = New IsoStoreSettings(m_SettingFileName)
    End Sub

    ''' <summary>
    ''' Constructor with path
    ''' </summary>
    ''' <param name="path">Path for the config file to save in.</param>
    Protected Sub New(ByVal path As String)
        m_SettingFileName = path
        m_SettingFile = New IsoStoreSettings(m_SettingFileName)
    End Sub

    ''' <summary>
    ''' Replaces the Singleton instance with a new one
    ''' </summary>
    Public Shared Function ForcedInstance(Optional ByVal path As String = "") As clsSettings
        ' An empty path selects the default file name; any other value becomes the file name for
        ' the new instance.
        If path = "" Then
            m_Instance = New clsSettings
        Else
            m_Instance = New clsSettings(path)
        End If
        Return m_Instance
    End Function


    ''' <summary>
    ''' Clears the Singleton instance
    ''' </summary>
    Public Shared Sub ClearInstance()
        ' After this, the next Instance call creates a new object, using whatever path that call
        ' passes.
        m_Instance = Nothing
    End Sub

    ''' <summary>
    ''' Returns the Singleton instance
    ''' </summary>
    Public Shared Function Instance(Optional ByVal path As String = "") As clsSettings
        ' The path only matters when no instance exists; once one does, it is returned unchanged
        ' and a different path is ignored.
        If m_Instance Is Nothing Then
            If path = "" Then
                m_Instance = New clsSettings
            Else
                m_Instance = New clsSettings(path)
            End If
        End If
        Return m_Instance
    End Function

    Public Property Host As String
        Get
            ' A missing key comes back as the empty string rather than Nothing.
            Return m_SettingFile.ReadSetting("Host", "")
        End Get
        Set(ByVal value As String)
            m_SettingFile.WriteSetting("Host", value)
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property Username As String
        Get
            Return m_SettingFile.ReadSetting("Username", "")
        End Get
        Set(ByVal value As String)
            m_SettingFile.WriteSetting("Username", value)
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property Password As String
        Get
            Return m_SettingFile.ReadSetting("Password", "")
        End Get
        Set(ByVal value As String)
            m_SettingFile.WriteSetting("Password", value)
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property BasicAuth As Boolean
        Get
            ' Stored under the key Basic as text; CStr(True) writes True, which CBool reads back,
            ' and a missing key yields False through the default. Text that is not a boolean word
            ' or number makes CBool throw.
            Return CBool(m_SettingFile.ReadSetting("Basic", "false"))
        End Get
        Set(ByVal value As Boolean)
            m_SettingFile.WriteSetting("Basic", CStr(value))
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property SingleFile As Boolean
        Get
            ' Stored under the key Single, with the same text round trip and False default as
            ' BasicAuth.
            Return CBool(m_SettingFile.ReadSetting("Single", "false"))
        End Get
        Set(ByVal value As Boolean)
            m_SettingFile.WriteSetting("Single", CStr(value))
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property Dir As String
        Get
            Return m_SettingFile.ReadSetting("Dir", "")
        End Get
        Set(ByVal value As String)
            m_SettingFile.WriteSetting("Dir", value)
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property Destination As String
        Get
            Return m_SettingFile.ReadSetting("Destination", "")
        End Get
        Set(ByVal value As String)
            m_SettingFile.WriteSetting("Destination", value)
            m_SettingFile.Flush()
        End Set
    End Property

    Public Property Filepath As String
        Get
            Return m_SettingFile.ReadSetting("Filepath", "")
        End Get
        Set(ByVal value As String)
            m_SettingFile.WriteSetting("Filepath", value)
            m_SettingFile.Flush()
        End Set
    End Property


End Class
End Namespace
