' Root object of the setup configuration, serialized as a Config element, that gathers application
' metadata, file groups, services, icon entries, registry keys and run lists. The two XmlIgnore
' flags IsInInstallMode and IsInUnInstallMode decide what the ShouldSerialize methods let through,
' so one object yields three outputs. With neither flag set, it writes design-time members such as
' Files, AppIcon and OutPutFile. In install mode it adds SetupName, InstallFiles and FileCount. In
' uninstall mode it writes SetupName, UninstallFiles and UninstallFolders but drops publisher,
' version, password and Run data. The flags take effect only if set before serializing.
' CloneWithoutFileGroup makes a shallow copy that leaves Files out.
Imports System.Reflection
Imports System.Xml.Serialization

<Serializable, XmlRoot("Config")>
Public Class BrinerenSetupConfig
    Inherits BindableBase

    ''' <summary>
    ''' Neither flag is serialized, so a deserialized object starts with both False. They must be
    ''' set again before the object is written in install or uninstall form.
    ''' </summary>
    Private m_IsInInstallMode As Boolean
    Private m_IsInUnInstallMode As Boolean
    ''' <summary>
    ''' XmlSerializer runs the constructor before reading, so fields with initializers keep these
    ''' values when a file omits their element. For example, a file written in install mode has no
    ''' AutoIncrementSetupVersion element, so reading it back gives True whatever the design value
    ''' was.
    ''' </summary>
    Private m_AutoIncrementSetupVersion As Boolean = True
    Private m_RequiresFramewor_4_5 As Boolean = True
    Private m_RequiresDotNetCoreVersion As String = "0"
    Private m_CompanyName As String = "Jallavel"
    Private m_AppName As String = "Test AppName"
    Private m_AppVersion As String = "R3"
    Private m_RequiresAdministrator As Boolean = True
    Private m_RegisterApplication As Boolean
    Private m_AppIcon As String
    Private m_OutPutFile As String
    Private m_SetupName As String
    Private m_App As String
    Private m_Group As String
    ''' <summary>
    ''' Each new instance, including one created during deserialization or by CloneWithoutFileGroup,
    ''' first gets a fresh Guid that the read or copied value then replaces. A file without a Guid
    ''' element therefore reads back with a new random one.
    ''' </summary>
    Private m_Guid As Guid = Guid.NewGuid()
    Private m_PathLicence As String
    Private m_AppPublisher As String
    Private m_AppPublisherURL As String
    Private m_AppSupportURL As String
    Private m_AppUpdatesURL As String
    Private m_SetupVersion As String = "1.0.0.0"
    Private m_Password As String
    ''' <summary>
    ''' These two lists, like m_Run and m_UninstallRun, start as Nothing rather than empty, so
    ''' callers must create them before adding items. Their ShouldSerialize methods check for
    ''' Nothing first.
    ''' </summary>
    Private m_InstallDeleteFolder As List(Of String)
    Private m_InstallDeleteFiles As List(Of BrinerenFile)

    <XmlIgnore()> Public Property IsInInstallMode() As Boolean
        Get
            Return m_IsInInstallMode
        End Get
        Set(value As Boolean)
            m_IsInInstallMode = value
            Notify("IsInInstallMode")
        End Set
    End Property
    <XmlIgnore()> Public Property IsInUnInstallMode() As Boolean
        Get
            Return m_IsInUnInstallMode
        End Get
        Set(value As Boolean)
            m_IsInUnInstallMode = value
            Notify("IsInUnInstallMode")
        End Set
    End Property
    Public Property AutoIncrementSetupVersion() As Boolean
        Get
            Return m_AutoIncrementSetupVersion
        End Get
        Set(value As Boolean)
            m_AutoIncrementSetupVersion = value
            Notify("AutoIncrementSetupVersion")
        End Set
    End Property
    ''' <summary>
    ''' Design-only rule: this method and those for RequiresFramewor_4_5, AppIcon, OutPutFile,
    ''' PathLicence and Files return False as soon as either mode flag is set.
    ''' </summary>
    Public Function ShouldSerializeAutoIncrementSetupVersion() As Boolean
        Return Not IsInInstallMode AndAlso Not IsInUnInstallMode
    End Function
    Public Property RequiresFramewor_4_5() As Boolean
        Get
            Return m_RequiresFramewor_4_5
        End Get
        Set(value As Boolean)
            m_RequiresFramewor_4_5 = value
            Notify("RequiresFramewor_4_5")
        End Set
    End Property
    Public Property RequiresDotNetCoreVersion() As String
        Get
            Return m_RequiresDotNetCoreVersion
        End Get
        Set(value As String)
            m_RequiresDotNetCoreVersion = value
            Notify("RequiresDotNetCoreVersion")
        End Set
    End Property
    ''' <summary>
    ''' Unlike RequiresFramewor_4_5 below, RequiresDotNetCoreVersion stays in install-mode output
    ''' and is dropped only in uninstall mode.
    ''' </summary>
    Public Function ShouldSerializeRequiresDotNetCoreVersion() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Function ShouldSerializeRequiresFramewor_4_5() As Boolean
        Return Not IsInInstallMode AndAlso Not IsInUnInstallMode
    End Function
    Public Property CompanyName() As String
        Get
            Return m_CompanyName
        End Get
        Set(value As String)
            m_CompanyName = value
            Notify("CompanyName")
        End Set
    End Property
    Public Property AppName() As String
        Get
            Return m_AppName
        End Get
        Set(value As String)
            m_AppName = value
            Notify("AppName")
        End Set
    End Property
    Public Property AppVersion() As String
        Get
            Return m_AppVersion
        End Get
        Set(value As String)
            m_AppVersion = value
            Notify("AppVersion")
        End Set
    End Property
    Public Property RequiresAdministrator() As Boolean
        Get
            Return m_RequiresAdministrator
        End Get
        Set(value As Boolean)
            m_RequiresAdministrator = value
            Notify("RequiresAdministrator")
        End Set
    End Property
    Public Property RegisterApplication() As Boolean
        Get
            Return m_RegisterApplication
        End Get
        Set(value As Boolean)
            m_RegisterApplication = value
            Notify("RegisterApplication")
        End Set
    End Property
    Public Property AppIcon() As String
        Get
            Return m_AppIcon
        End Get
        Set(value As String)
            m_AppIcon = value
            Notify("AppIcon")
        End Set
    End Property
    Public Function ShouldSerializeAppIcon() As Boolean
        Return Not IsInInstallMode AndAlso Not IsInUnInstallMode
    End Function
    Public Property OutPutFile() As String
        Get
            Return m_OutPutFile
        End Get
        Set(value As String)
            m_OutPutFile = value
            Notify("OutPutFile")
        End Set
    End Property
    Public Function ShouldSerializeOutPutFile() As Boolean
        Return Not IsInInstallMode AndAlso Not IsInUnInstallMode
    End Function
    Public Property SetupName() As String
        Get
            Return m_SetupName
        End Get
        Set(value As String)
            m_SetupName = value
            Notify("SetupName")
        End Set
    End Property
    ''' <summary>
    ''' The reverse of the design-only members: SetupName is written only when a mode flag is set,
    ''' so the design-time file never stores it.
    ''' </summary>
    Public Function ShouldSerializeSetupName() As Boolean
        Return IsInInstallMode OrElse IsInUnInstallMode
    End Function
    ''' <summary>
    ''' App, Group, Guid, CompanyName, AppName, AppVersion, RequiresAdministrator and
    ''' RegisterApplication have no ShouldSerialize method and are written in all three outputs.
    ''' </summary>
    Public Property App() As String
        Get
            Return m_App
        End Get
        Set(value As String)
            m_App = value
            Notify("App")
        End Set
    End Property
    Public Property Group() As String
        Get
            Return m_Group
        End Get
        Set(value As String)
            m_Group = value
            Notify("Group")
        End Set
    End Property
    Public Property Guid() As Guid
        Get
            Return m_Guid
        End Get
        Set(value As Guid)
            m_Guid = value
            Notify("Guid")
        End Set
    End Property
    ''' <summary>
    ''' The element is named Licence, so reading a file fills PathLicence only from a Licence
    ''' element.
    ''' </summary>
    <XmlElement("Licence")>
    Public Property PathLicence() As String
        Get
            Return m_PathLicence
        End Get
        Set(value As String)
            m_PathLicence = value
            Notify("PathLicence")
        End Set
    End Property
    Public Function ShouldSerializePathLicence() As Boolean
        Return Not IsInInstallMode AndAlso Not IsInUnInstallMode
    End Function
    Public Property AppPublisher() As String
        Get
            Return m_AppPublisher
        End Get
        Set(value As String)
            m_AppPublisher = value
            Notify("AppPublisher")
        End Set
    End Property
    ''' <summary>
    ''' AppPublisher through Password share one rule: they are written in design and install mode
    ''' and omitted in uninstall mode.
    ''' </summary>
    Public Function ShouldSerializeAppPublisher() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Property AppPublisherURL() As String
        Get
            Return m_AppPublisherURL
        End Get
        Set(value As String)
            m_AppPublisherURL = value
            Notify("AppPublisherURL")
        End Set
    End Property
    Public Function ShouldSerializeAppPublisherURL() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Property AppSupportURL() As String
        Get
            Return m_AppSupportURL
        End Get
        Set(value As String)
            m_AppSupportURL = value
            Notify("AppSupportURL")
        End Set
    End Property
    Public Function ShouldSerializeAppSupportURL() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Property AppUpdatesURL() As String
        Get
            Return m_AppUpdatesURL
        End Get
        Set(value As String)
            m_AppUpdatesURL = value
            Notify("AppUpdatesURL")
        End Set
    End Property
    Public Function ShouldSerializeAppUpdatesURL() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Property SetupVersion() As String
        Get
            Return m_SetupVersion
        End Get
        Set(value As String)
            m_SetupVersion = value
            Notify("SetupVersion")
        End Set
    End Property
    Public Function ShouldSerializeSetupVersion() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(value As String)
            m_Password = value
            Notify("Password")
        End Set
    End Property
    Public Function ShouldSerializePassword() As Boolean
        Return Not IsInUnInstallMode
    End Function
    Public Property InstallDeleteFolder() As List(Of String)
        Get
            Return m_InstallDeleteFolder
        End Get
        Set(value As List(Of String))
            m_InstallDeleteFolder = value
            Notify("InstallDeleteFolder")
        End Set
    End Property
    ''' <summary>
    ''' InstallDeleteFolder has no XmlArrayItem, so its items use the serializer's default element
    ''' name for strings. Its InstallDeleteFiles neighbour names them File.
    ''' </summary>
    Public Function ShouldSerializeInstallDeleteFolder() As Boolean
        Return InstallDeleteFolder IsNot Nothing AndAlso InstallDeleteFolder.Count > 0
    End Function
    <XmlArrayItem(ElementName:="File", Type:=GetType(BrinerenFile))>
    Public Property InstallDeleteFiles() As List(Of BrinerenFile)
        Get
            Return m_InstallDeleteFiles
        End Get
        Set(value As List(Of BrinerenFile))
            m_InstallDeleteFiles = value
            Notify("InstallDeleteFiles")
        End Set
    End Property
    Public Function ShouldSerializeInstallDeleteFiles() As Boolean
        Return InstallDeleteFiles IsNot Nothing AndAlso InstallDeleteFiles.Count > 0
    End Function
    Private m_Files As New List(Of BrinerenFilesConfig)
    <XmlArrayItem(ElementName:="File", Type:=GetType(BrinerenFilesConfig))>
    Public Property Files() As List(Of BrinerenFilesConfig)
        Get
            Return m_Files
        End Get
        Set(value As List(Of BrinerenFilesConfig))
            m_Files = value
            Notify("Files")
        End Set
    End Property
    Public Function ShouldSerializeFiles() As Boolean
        ' Worked case: in design mode with two groups this returns True. The same object in
        ' install mode returns False even with items, so install output carries InstallFiles in
        ' their place.
        Return Not IsInInstallMode AndAlso Not IsInUnInstallMode AndAlso Files IsNot Nothing AndAlso Files.Count > 0
    End Function
    Private m_InstallFiles As New List(Of BrinerenFilesInstall)
    <XmlArrayItem(ElementName:="Zip", Type:=GetType(BrinerenFilesInstall))>
    Public Property InstallFiles() As List(Of BrinerenFilesInstall)
        Get
            Return m_InstallFiles
        End Get
        Set(value As List(Of BrinerenFilesInstall))
            m_InstallFiles = value
            Notify("InstallFiles")
        End Set
    End Property
    Private m_FileCount As Long
    Public Property FileCount() As Long
        Get
            Return m_FileCount
        End Get
        Set(value As Long)
            m_FileCount = value
            Notify("FileCount")
        End Set
    End Property
    Function ShouldSerializeInstallFiles() As Boolean
        Return IsInInstallMode AndAlso InstallFiles IsNot Nothing AndAlso InstallFiles.Count > 0
    End Function
    ''' <summary>
    ''' FileCount reuses the InstallFiles test instead of checking its own value. A count is written
    ''' only in install mode with at least one Zip entry, and it is written even when zero.
    ''' </summary>
    Function ShouldSerializeFileCount() As Boolean
        Return IsInInstallMode AndAlso InstallFiles IsNot Nothing AndAlso InstallFiles.Count > 0
    End Function
    ''' <summary>
    ''' Copies every public property except Files into a new instance through reflection. The copy
    ''' is shallow: lists, Registry and the other reference values are shared with this object, so
    ''' changing a list in the clone changes it here too. The clone keeps its own new, empty Files
    ''' list. The mode flags are copied as well. The inner loop matches names against
    ''' BrinerenSetupConfig's own properties, so any property found only on a derived type is skipped.
    ''' </summary>
    Function CloneWithoutFileGroup() As BrinerenSetupConfig
        Dim oClone As New BrinerenSetupConfig
        ' Me.GetType gives the runtime type, while the inner loop lists BrinerenSetupConfig's
        ' properties. Matching by name pairs each readable property here with its setter on the
        ' clone, scanning the full list once per property.
        Dim aProperties As PropertyInfo() = Me.GetType.GetProperties()
        For Each p As PropertyInfo In aProperties
            If p.Name <> "Files" Then
                For Each s As PropertyInfo In GetType(BrinerenSetupConfig).GetProperties()
                    If p.Name = s.Name Then
                        ' Each assignment goes through the clone's setter, so Notify runs on the
                        ' clone once per copied property. Guid is copied too, so the clone carries
                        ' this object's identifier instead of the fresh one from New.
                        s.SetValue(oClone, p.GetValue(Me))
                    End If
                Next
            End If
        Next
        Return oClone
    End Function
    ''' <summary>
    ''' Services has no ShouldSerialize method, so its wrapper is written in every mode, even when
    ''' the list is empty.
    ''' </summary>
    Private m_Services As New List(Of BrinerenFileService)
    <XmlArrayItem(ElementName:="Service", Type:=GetType(BrinerenFileService))>
    Public Property Services() As List(Of BrinerenFileService)
        Get
            Return m_Services
        End Get
        Set(value As List(Of BrinerenFileService))
            m_Services = value
            Notify("Services")
        End Set
    End Property
    Private m_UninstallFiles As New List(Of String)
    Public Property UninstallFiles() As List(Of String)
        Get
            Return m_UninstallFiles
        End Get
        Set(value As List(Of String))
            m_UninstallFiles = value
            Notify("UninstallFiles")
        End Set
    End Property
    ''' <summary>
    ''' UninstallFiles and UninstallFolders appear only in uninstall output. For example, install
    ''' mode with three UninstallFiles entries still returns False here.
    ''' </summary>
    Function ShouldSerializeUninstallFiles() As Boolean
        Return IsInUnInstallMode AndAlso UninstallFiles IsNot Nothing AndAlso UninstallFiles.Count > 0
    End Function
    Private m_UninstallFolders As New List(Of String)
    Public Property UninstallFolders() As List(Of String)
        Get
            Return m_UninstallFolders
        End Get
        Set(value As List(Of String))
            m_UninstallFolders = value
            Notify("UninstallFolders")
        End Set
    End Property
    Function ShouldSerializeUninstallFolders() As Boolean
        Return IsInUnInstallMode AndAlso UninstallFolders IsNot Nothing AndAlso UninstallFolders.Count > 0
    End Function
    Private m_COMRegister As New List(Of String)
    <XmlArrayItem(ElementName:="File", Type:=GetType(String))>
    Public Property COMRegister() As List(Of String)
        Get
            Return m_COMRegister
        End Get
        Set(value As List(Of String))
            m_COMRegister = value
            Notify("COMRegister")
        End Set
    End Property
    ''' <summary>
    ''' COMRegister and GACRegister go into install and uninstall output but never into the
    ''' design-time file. With both flags False this returns False even when the list has items.
    ''' </summary>
    Function ShouldSerializeCOMRegister() As Boolean
        If (IsInUnInstallMode OrElse IsInInstallMode) AndAlso COMRegister IsNot Nothing Then
            Return COMRegister.Count > 0
        End If
        Return False
    End Function
    Private m_GACRegister As New List(Of String)
    <XmlArrayItem(ElementName:="File", Type:=GetType(String))>
    Public Property GACRegister() As List(Of String)
        Get
            Return m_GACRegister
        End Get
        Set(value As List(Of String))
            m_GACRegister = value
            Notify("GACRegister")
        End Set
    End Property
    Function ShouldSerializeGACRegister() As Boolean
        If (IsInUnInstallMode OrElse IsInInstallMode) AndAlso GACRegister IsNot Nothing Then
            Return GACRegister.Count > 0
        End If
        Return False
    End Function
    ''' <summary>
    ''' Icons and Create hold the same BrinerenAtalho type but use the item names Icon and File.
    ''' </summary>
    Private m_Icons As New List(Of BrinerenAtalho)
    <XmlArrayItem(ElementName:="Icon", Type:=GetType(BrinerenAtalho))>
    Public Property Icons() As List(Of BrinerenAtalho)
        Get
            Return m_Icons
        End Get
        Set(value As List(Of BrinerenAtalho))
            m_Icons = value
            Notify("Icons")
        End Set
    End Property
    Private m_Create As New List(Of BrinerenAtalho)
    <XmlArrayItem(ElementName:="File", Type:=GetType(BrinerenAtalho))>
    Public Property Create() As List(Of BrinerenAtalho)
        Get
            Return m_Create
        End Get
        Set(value As List(Of BrinerenAtalho))
            m_Create = value
            Notify("Create")
        End Set
    End Property
    ''' <summary>
    ''' Create and Icons have no mode check, so they appear in all three outputs whenever they hold
    ''' at least one item.
    ''' </summary>
    Function ShouldSerializeCreate() As Boolean
        Return Create IsNot Nothing AndAlso Create.Count > 0
    End Function
    Function ShouldSerializeIcons() As Boolean
        Return Icons IsNot Nothing AndAlso Icons.Count > 0
    End Function
    Private m_Registry As New BrinerenRegistry
    Public Property Registry() As BrinerenRegistry
        Get
            Return m_Registry
        End Get
        Set(value As BrinerenRegistry)
            m_Registry = value
            Notify("Registry")
        End Set
    End Property
    Function ShouldSerializeRegistry() As Boolean
        ' True when either LocalMachine or LocalUser holds a key. For example, an empty
        ' LocalMachine and one LocalUser key give True, while two empty lists drop the whole
        ' Registry element.
        Return Registry IsNot Nothing AndAlso ((Registry.LocalMachine IsNot Nothing AndAlso Registry.LocalMachine.Count > 0) OrElse (Registry IsNot Nothing AndAlso Registry.LocalUser.Count > 0))
    End Function
    Private m_Run As List(Of BrinerenFileRun)
    <XmlArrayItem(ElementName:="File", Type:=GetType(BrinerenFileRun))>
    Public Property Run() As List(Of BrinerenFileRun)
        Get
            Return m_Run
        End Get
        Set(value As List(Of BrinerenFileRun))
            m_Run = value
            Notify("Run")
        End Set
    End Property
    ''' <summary>
    ''' Run is kept in design and install output but dropped in uninstall mode. UninstallRun below
    ''' has no mode check and appears in every output whenever it is non-empty.
    ''' </summary>
    Function ShouldSerializeRun() As Boolean
        Return Not IsInUnInstallMode AndAlso Run IsNot Nothing AndAlso Run.Count > 0
    End Function
    Private m_UninstallRun As List(Of BrinerenFileRun)
    <XmlArrayItem(ElementName:="File", Type:=GetType(BrinerenFileRun))>
    Public Property UninstallRun() As List(Of BrinerenFileRun)
        Get
            Return m_UninstallRun
        End Get
        Set(value As List(Of BrinerenFileRun))
            m_UninstallRun = value
            Notify("UninstallRun")
        End Set
    End Property
    Function ShouldSerializeUninstallRun() As Boolean
        Return UninstallRun IsNot Nothing AndAlso UninstallRun.Count > 0
    End Function
End Class

'Classe para uso interno da organização (não é serializada nas configurações)
Public Class FileOrganizer
    ''' <summary>
    ''' Public fields with no property setters, so changes here make no Notify calls.
    ''' </summary>
    Public Source As New List(Of String)
    Public Dirs As New List(Of String)
End Class
