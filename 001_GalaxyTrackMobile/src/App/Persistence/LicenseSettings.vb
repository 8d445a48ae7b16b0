Imports System.Text
Imports System.Xml

Namespace App.Persistence
''' <summary>
''' Holds the licence values and the reader and host settings in one object, persisted together as
''' one XML file. With m_autoSave False, its starting value, the licence setters only change the
''' field, so callers must call Save to write the file.
''' </summary>
<CLSCompliant(False)>
Friend NotInheritable Class LicenseSettings
    Public Const EmptyMarker As String = Nothing
    Public Const Placeholder As String = "XX"
    Public Const PrimaryDays As Double = 28
    Public Const SecondaryDays As Double = 18
    Public Const ServerAddress As String = "192.168.5.21"
    Public Const ServerPort As Integer = 14221

    Private m_appDataFolder As String
    Private m_licenseFilePath As String
    Private m_namespace As String

    Private m_autoSave As Boolean = False
    Private m_licenseKey As String = Nothing
    ''' <summary>
    ''' These defaults come from embedded data at fixed offsets. The fallback in ParseSettings reads
    ''' the licensee from the same offset but the day counts from other offsets (124 and 132), so a
    ''' failed parse need not restore these starting values.
    ''' </summary>
    Private m_licensee As String = EmbeddedStrings.ReadString(608)
    Private m_daysUsed As Double = EmbeddedData.ReadDouble(156)
    Private m_daysAllowed As Double = EmbeddedData.ReadDouble(164)
    Private m_supportInfo As String = "COM4:"
    Private m_launchCount As Integer = 10

    ''' <summary>
    ''' Created once when the type is initialized, so the constructor's path lookups run then;
    ''' Instance and the Settings module property both hand out this object.
    ''' </summary>
    Private Shared s_instance As LicenseSettings = New LicenseSettings

    Public Sub New()
        ' These properties are read-only for the user
        ' so we set them here in the constructor
        Me.m_namespace = Me.GetType().Namespace
        Me.m_appDataFolder = PathHolder.AppPaths.PersistentAppDataDirectory
        ' The file is named after the assembly, so an assembly named App would use
        ' AppDataDirectory\App.config; any other instance built with New points at the same file.
        Me.m_licenseFilePath = IO.Path.Combine(Me.m_appDataFolder, (PathHolder.AppPaths.Info.AssemblyName & ".config"))
    End Sub

    Public Shared ReadOnly Property Instance() As LicenseSettings
        Get
            Return LicenseSettings.s_instance
        End Get
    End Property

    ' Typically these properties should be considered 
    ' read-only at runtime, which is why they only 
    ' have Get accessors

    Public ReadOnly Property [Namespace]() As String
        Get
            Return Me.m_namespace
        End Get
    End Property

    Public ReadOnly Property AppDataFolder() As String
        Get
            Return Me.m_appDataFolder
        End Get
    End Property

    Public ReadOnly Property LicenseFilePath() As String
        Get
            Return Me.m_licenseFilePath
        End Get
    End Property

    Public ReadOnly Property LicenseUri As Uri
        Get
            ' New Uri throws UriFormatException if the joined string below is not an absolute URI,
            ' for example when SupportInfo holds characters that break it.
            Return New Uri(Me.LicenseUrl)
        End Get
    End Property

    Public ReadOnly Property LicenseUrl() As String
        Get
            ' The URL is rebuilt on every read from embedded pieces around SupportInfo and
            ' LaunchCount, so the default LaunchCount of 10 puts the text "10" between the second
            ' and third piece.
            Return EmbeddedStrings.ReadString(351) + Me.SupportInfo + EmbeddedStrings.ReadString(366) + Me.LaunchCount.ToString() + EmbeddedStrings.ReadString(369)
        End Get
    End Property

    Public Property LicenseKey() As String
        Get
            Return Me.m_licenseKey
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing the key from
            ' Nothing to "" counts as no change and neither assigns nor saves.
            If (Me.m_licenseKey <> value) = True Then
                Me.m_licenseKey = value
                If Me.m_autoSave = True Then
                    ' The save result is dropped; a write failure leaves the new value in memory
                    ' while the file keeps the old one.
                    Dim saved As Boolean = Me.SaveLicense()
                End If
            End If
        End Set
    End Property

    Public Property Licensee() As String
        Get
            Return Me.m_licensee
        End Get
        Set(ByVal value As String)
            If (Me.m_licensee <> value) = True Then
                Me.m_licensee = value
                If Me.m_autoSave = True Then
                    Me.SaveLicense()
                End If
            End If
        End Set
    End Property

    Public Property DaysUsed() As Double
        Get
            Return Me.m_daysUsed
        End Get
        Set(ByVal value As Double)
            ' Doubles compare exactly here, so any tiny difference counts as a change and triggers
            ' a save when auto-save is on.
            If Me.m_daysUsed <> value Then
                Me.m_daysUsed = value
                If Me.m_autoSave = True Then
                    Dim saved As Boolean = Me.SaveLicense()
                End If
            End If
        End Set
    End Property

    Public Property DaysAllowed() As Double
        Get
            Return Me.m_daysAllowed
        End Get
        Set(ByVal value As Double)
            If Me.m_daysAllowed <> value Then
                Me.m_daysAllowed = value
                If Me.m_autoSave = True Then
                    Dim saved As Boolean = Me.SaveLicense()
                End If
            End If
        End Set
    End Property

    Public Property SupportInfo As String
        Get
            Return Me.m_supportInfo
        End Get
        Set(value As String)
            If (Me.m_supportInfo <> value) = True Then
                Me.m_supportInfo = value
                If Me.m_autoSave = True Then
                    Me.SaveLicense()
                End If
            End If
        End Set
    End Property

    Public Property LaunchCount() As Integer
        Get
            Return Me.m_launchCount
        End Get
        Set(ByVal value As Integer)
            If Me.m_launchCount <> value Then
                Me.m_launchCount = value
                If Me.m_autoSave = True Then
                    Me.SaveLicense()
                End If
            End If
        End Set
    End Property

    ' Reader and host settings, saved in the licence file beside the licence values.
    Public Property EnabledAntennas As String = "1000000000000000"
    ''' <summary>
    ''' Unlike the licence properties above, these auto-properties never save on set; they reach the
    ''' file only when Save runs.
    ''' </summary>
    Public Property PowerLevelInventory As Double = 300
    Public Property PowerLevelInitialize As Double = 300
    Public Property HostIPAddress As String = "127.0.0.1"

    ''' <summary>
    ''' This and the next four read-only properties are aliases; LocationString and Context both
    ''' return HostIPAddress, so changing HostIPAddress changes both.
    ''' </summary>
    Public ReadOnly Property InventoryAntennaMask As String
        Get
            Return Me.EnabledAntennas
        End Get
    End Property

    Public ReadOnly Property InventoryTxPwr As Double
        Get
            Return Me.PowerLevelInventory
        End Get
    End Property

    Public ReadOnly Property InitAntennaPower As Double
        Get
            Return Me.PowerLevelInitialize
        End Get
    End Property

    Public ReadOnly Property LocationString As String
        Get
            Return Me.HostIPAddress
        End Get
    End Property

    Public ReadOnly Property Context As String
        Get
            Return Me.HostIPAddress
        End Get
    End Property

    ''' <summary>The GalaxyTrack service on HostIPAddress, at the path of the client's default endpoint.</summary>
    Public ReadOnly Property HostAppId As Uri
        Get
            Return New Uri("http://" & Me.HostIPAddress & Global.RenleTro.GalaxyTrack.IxreLia.Core.GalaxyTrackDataClient.EndpointAddress.Uri.AbsolutePath)
        End Get
    End Property

    Public ReadOnly Property CoreFacility As Uri
        Get
            Return Me.HostAppId
        End Get
    End Property

    Public ReadOnly Property AppId As Uri
        Get
            Return Me.HostAppId
        End Get
    End Property

    Public Sub EnableWlan()
        Global.Symbol.Device.WlanRadio.SwitchOn()
    End Sub

    ''' <summary>
    ''' Same result as SaveLicense, writing the licence values and the reader settings together.
    ''' </summary>
    Public Function Save() As Boolean
        Return Me.SaveLicense()
    End Function

    Public Function SaveLicense() As Boolean
        ' Save to a temp file (XmlFileFormat) 
        ' followed by a "Safe" move/copy operation.

        Dim tempFile As String
        ' GetTempFileName creates an empty file in the temp folder, which the writer then
        ' overwrites.
        tempFile = IO.Path.GetTempFileName()

        ' Writing the whole temp file first means a failed write returns False with the existing
        ' licence file untouched.
        If Me.WriteSettingsFile(tempFile) = True Then
            If IO.File.Exists(Me.m_licenseFilePath) Then
                ' File.Move throws if the target exists, so the old file is deleted first; between
                ' this delete and the move no licence file exists.
                IO.File.Delete(Me.m_licenseFilePath)
            End If
            Dim dirName As String = IO.Path.GetDirectoryName(Me.m_licenseFilePath)
            If Not IO.Directory.Exists(dirName) Then
                Dim dirInfo As IO.DirectoryInfo = IO.Directory.CreateDirectory(dirName)
            End If
            IO.File.Move(tempFile, Me.m_licenseFilePath)
            Return True
        Else
            ' Only a write failure gives False; exceptions from the delete, directory creation or
            ' move reach the caller.
            Return False
        End If
    End Function

    ''' <summary>
    ''' The result only says whether the file exists and its root element could be read; it does not
    ''' compare DaysUsed with DaysAllowed. Loading also overwrites the in-memory values with those
    ''' from the file.
    ''' </summary>
    Public Function IsLicenseValid() As Boolean
        Dim loaded As Boolean
        loaded = Me.ReadSettingsFile(Me.m_licenseFilePath)
        Return loaded
    End Function

    Private Function WriteSettingsFile(ByVal fileName As String) As Boolean
        Try
            Dim writer As New XmlTextWriter(fileName, System.Text.Encoding.UTF8)
            writer.WriteStartDocument()
            ' The root element is named after the class namespace, the same name ParseSettings
            ' looks up, so moving the class to another namespace leaves existing files unreadable.
            writer.WriteStartElement(Me.m_namespace)
            writer.WriteElementString(EmbeddedStrings.ReadString(440), Me.m_licenseKey)
            writer.WriteElementString(EmbeddedStrings.ReadString(461), Me.m_licensee)
            ' The day counts use the current culture here and in Double.Parse on load, so 2.5 in a
            ' culture with a decimal comma is written "2,5"; files read back correctly only under
            ' a matching culture.
            writer.WriteElementString(EmbeddedStrings.ReadString(492), Me.m_daysUsed.ToString())
            writer.WriteElementString(EmbeddedStrings.ReadString(533), Me.m_daysAllowed.ToString())
            writer.WriteElementString(EmbeddedStrings.ReadString(564), Me.m_supportInfo)
            writer.WriteElementString(EmbeddedStrings.ReadString(591), Me.m_launchCount.ToString())
            writer.WriteElementString("EnabledAntennas", Me.EnabledAntennas)
            ' Invariant culture keeps these portable: 12.5 is always written and parsed as "12.5".
            writer.WriteElementString("PowerLevelInventory", Me.PowerLevelInventory.ToString(Globalization.CultureInfo.InvariantCulture))
            writer.WriteElementString("PowerLevelInitialize", Me.PowerLevelInitialize.ToString(Globalization.CultureInfo.InvariantCulture))
            writer.WriteElementString("HostIPAddress", Me.HostIPAddress)
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ReadSettingsFile(ByVal fileName As String) As Boolean
        ' A missing file leaves every in-memory value as it was.
        If IO.File.Exists(fileName) = False Then
            Return False
        End If
        Try
            Dim document As New XmlDocument()
            document.Load(fileName)
            Return Me.ParseSettings(document)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ParseSettings(ByVal document As XmlDocument) As Boolean
        Try
            ' Item returns Nothing when no root of that name exists; root.Item below then throws,
            ' the inner catch sets the fallbacks, and the check at the HostIPAddress test throws
            ' again into the outer catch, giving False.
            Dim root As XmlElement = document.Item(Me.m_namespace)
            Try
                Me.m_licenseKey = root.Item(EmbeddedStrings.ReadString(440)).InnerText
                Me.m_licensee = root.Item(EmbeddedStrings.ReadString(461)).InnerText
                Me.m_daysUsed = Double.Parse(root.Item(EmbeddedStrings.ReadString(492)).InnerText)
                Me.m_daysAllowed = Double.Parse(root.Item(EmbeddedStrings.ReadString(533)).InnerText)
                Me.m_supportInfo = root.Item(EmbeddedStrings.ReadString(564)).InnerText
                Me.m_launchCount = Integer.Parse(root.Item(EmbeddedStrings.ReadString(591)).InnerText)
            Catch ex As Exception
                ' Zero out properties -- if you need to deal 
                ' with optional elements, code that here also.

                Me.m_licenseKey = Nothing
                ' One missing element or unparsable number resets all six licence values,
                ' including those already read, and the method still returns True.
                Me.m_licensee = EmbeddedStrings.ReadString(608)
                Me.m_daysUsed = EmbeddedData.ReadDouble(124)
                Me.m_daysAllowed = EmbeddedData.ReadDouble(132)
                Me.m_supportInfo = "COM4:"
                Me.m_launchCount = 10
            End Try
            ' HostIPAddress gates all four reader settings, so files without it keep the current
            ' values; if it is present but another of the four is missing, the outer catch returns
            ' False after the licence values and any earlier reader settings were already
            ' assigned.
            If root.Item("HostIPAddress") IsNot Nothing Then
                Me.EnabledAntennas = root.Item("EnabledAntennas").InnerText
                Me.PowerLevelInventory = Double.Parse(root.Item("PowerLevelInventory").InnerText, Globalization.CultureInfo.InvariantCulture)
                Me.PowerLevelInitialize = Double.Parse(root.Item("PowerLevelInitialize").InnerText, Globalization.CultureInfo.InvariantCulture)
                Me.HostIPAddress = root.Item("HostIPAddress").InnerText
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

End Namespace
