' Describes one entry of the setup config's Services list. Name is the element text, FilePath and
' five Boolean flags are attributes, and each setter passes the property name to Notify. Install
' and Uninstall have ShouldSerialize methods that return their own value, so they appear only when
' True and read back as False when absent. BeforeInstallStop, AfterInstallStart and UnInstallStop
' have no such method, so they are written as true or false in every case.
Imports System.Xml.Serialization
<Serializable, XmlRoot("Services")>
Public Class BrinerenFileService
    Inherits BindableBase

    Private m_BeforeInstallStop As Boolean
    <XmlAttribute()>
    Public Property BeforeInstallStop() As Boolean
        Get
            Return m_BeforeInstallStop
        End Get
        Set(value As Boolean)
            m_BeforeInstallStop = value
            Notify("BeforeInstallStop")
        End Set
    End Property
    Private m_AfterInstallStart As Boolean
    <XmlAttribute()>
    Public Property AfterInstallStart() As Boolean
        Get
            Return m_AfterInstallStart
        End Get
        Set(value As Boolean)
            m_AfterInstallStart = value
            Notify("AfterInstallStart")
        End Set
    End Property
    Private m_UnInstallStop As Boolean
    <XmlAttribute()>
    Public Property UnInstallStop() As Boolean
        Get
            Return m_UnInstallStop
        End Get
        Set(value As Boolean)
            m_UnInstallStop = value
            Notify("UnInstallStop")
        End Set
    End Property
    Private m_Name As String
    <XmlText()>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            Notify("Name")
        End Set
    End Property
    Private m_FilePath As String
    <XmlAttribute()>
    Public Property FilePath() As String
        Get
            Return m_FilePath
        End Get
        Set(value As String)
            m_FilePath = value
            Notify("FilePath")
        End Set
    End Property
    Private m_Install As Boolean
    <XmlAttribute()>
    Public Property Install() As Boolean
        Get
            Return m_Install
        End Get
        Set(value As Boolean)
            m_Install = value
            Notify("Install")
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer finds this method by its ShouldSerializeInstall name. For example, Install =
    ''' False writes no Install attribute, and reading that element back leaves the field at its
    ''' default False, so the value survives the round trip.
    ''' </summary>
    Public Function ShouldSerializeInstall() As Boolean
        Return Install
    End Function
    Private m_Uninstall As Boolean
    <XmlAttribute()>
    Public Property Uninstall() As Boolean
        Get
            Return m_Uninstall
        End Get
        Set(value As Boolean)
            m_Uninstall = value
            Notify("Uninstall")
        End Set
    End Property
    Public Function ShouldSerializeUninstall() As Boolean
        Return Uninstall
    End Function
End Class
