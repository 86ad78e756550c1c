' Holds one group of BrinerenFile sources and their directory strings, used as a File item in the
' setup config's Files list. XmlElement on both collections writes each entry as a repeated Source
' or Dir element with no wrapper. The ShouldSerialize methods leave out either group when it is
' null or empty.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization

<Serializable, XmlRoot("File")>
Public Class BrinerenFilesConfig
    Inherits BindableBase
    Private m_Files As New ObservableCollection(Of BrinerenFile)
    Private m_Dir As New ObservableCollection(Of String)

    <XmlElement("Source")>
    Public Property Files() As ObservableCollection(Of BrinerenFile)
        Get
            Return m_Files
        End Get
        Set(value As ObservableCollection(Of BrinerenFile))
            m_Files = value
            Notify("Files")
        End Set
    End Property
    <XmlElement("Dir")>
    Public Property Dir() As ObservableCollection(Of String)
        Get
            Return m_Dir
        End Get
        Set(value As ObservableCollection(Of String))
            m_Dir = value
            Notify("Dir")
        End Set
    End Property
    Function ShouldSerializeDir() As Boolean
        Return Dir IsNot Nothing AndAlso Dir.Count > 0
    End Function
    Function ShouldSerializeFiles() As Boolean
        Return Files IsNot Nothing AndAlso Files.Count > 0
    End Function
End Class
