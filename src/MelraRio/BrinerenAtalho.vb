' Serializable item kept in the setup config's Icons and Create lists. Name, ToPath (written as
' the To attribute) and IsReadOnly become attributes, and Source becomes the element text. Each
' setter stores its value and passes the property name to the inherited Notify. There are no
' ShouldSerialize methods, so IsReadOnly is written even when False, while null strings are left
' out.
Imports System.Xml.Serialization

Public Class BrinerenAtalho
    Inherits BindableBase

    Private m_Name As String
    <XmlAttribute("Name")>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            Notify("Name")
        End Set
    End Property
    Private m_Source As String
    <XmlText()>
    Public Property Source() As String
        Get
            Return m_Source
        End Get
        Set(value As String)
            m_Source = value
            Notify("Source")
        End Set
    End Property
    Private m_ToPath As String
    <XmlAttribute("To")>
    Public Property ToPath() As String
        Get
            Return m_ToPath
        End Get
        Set(value As String)
            m_ToPath = value
            Notify("ToPath")
        End Set
    End Property
    Private m_IsReadOnly As Boolean
    <XmlAttribute("IsReadOnly")>
    Public Property IsReadOnly() As Boolean
        Get
            Return m_IsReadOnly
        End Get
        Set(value As Boolean)
            m_IsReadOnly = value
            Notify("IsReadOnly")
        End Set
    End Property
End Class
