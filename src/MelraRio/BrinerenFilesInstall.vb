' Describes one Zip item listed under the setup config's InstallFiles. File is written as the N
' attribute and Dirs as the element text, and each setter passes the property name to Notify.
Imports System.Xml.Serialization
<Serializable, XmlRoot("Zip")>
Public Class BrinerenFilesInstall
    Inherits BindableBase

    Private m_File As String
    <XmlAttribute("N")>
    Public Property File() As String
        Get
            Return m_File
        End Get
        Set(value As String)
            m_File = value
            Notify("File")
        End Set
    End Property
    Private m_Dirs As String
    <XmlText()>
    Public Property Dirs() As String
        Get
            Return m_Dirs
        End Get
        Set(value As String)
            m_Dirs = value
            Notify("Dirs")
        End Set
    End Property
End Class
