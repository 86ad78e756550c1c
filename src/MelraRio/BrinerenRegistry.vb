' Models the registry part of a setup config in three levels. BrinerenRegistry holds LocalMachine
' and LocalUser lists of KeyRegistry. Each KeyRegistry names a SubKey with an optional Condition
' and a list of KeyRegistryValue, and each value carries a Name, a RegistryValueKind and its Data
' as text. Every list is written as a wrapper element named after the property, holding Key or
' Value items.
Imports System.Xml.Serialization
Imports Microsoft.Win32

<Serializable>
Public Class KeyRegistry
    Inherits BindableBase

    Private m_KeyPreserve As Boolean
    <XmlAttribute()>
    Public Property KeyPreserve() As Boolean
        Get
            Return m_KeyPreserve
        End Get
        Set(value As Boolean)
            m_KeyPreserve = value
            Notify("KeyPreserve")
        End Set
    End Property
    ''' <summary>
    ''' KeyPreserve is written only when True, so an absent attribute reads back as False.
    ''' </summary>
    Public Function ShouldSerializeKeyPreserve() As Boolean
        Return KeyPreserve
    End Function
    Private m_SubKey As String
    <XmlAttribute()>
    Public Property SubKey() As String
        Get
            Return m_SubKey
        End Get
        Set(value As String)
            m_SubKey = value
            Notify("SubKey")
        End Set
    End Property
    Private m_Condition As String
    <XmlAttribute>
    Public Property Condition() As String
        Get
            Return m_Condition
        End Get
        Set(value As String)
            m_Condition = value
            Notify("Condition")
        End Set
    End Property
    Private m_Values As New List(Of KeyRegistryValue)
    ''' <summary>
    ''' Values has no ShouldSerialize method, so every key writes a Values wrapper, even when the
    ''' list has no items.
    ''' </summary>
    <XmlArrayItem(ElementName:="Value", Type:=GetType(KeyRegistryValue))>
    Public Property Values() As List(Of KeyRegistryValue)
        Get
            Return m_Values
        End Get
        Set(value As List(Of KeyRegistryValue))
            m_Values = value
            Notify("Values")
        End Set
    End Property
End Class
Public Class KeyRegistryValue
    Inherits BindableBase
    Private m_Name As String
    <XmlAttribute()>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            Notify("Name")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to RegistryValueKind.String, so a Value with no Type attribute deserializes as a
    ''' string value. The enum is written by member name, for example Type="DWord", and is written
    ''' even at its default.
    ''' </summary>
    Private m_Type As RegistryValueKind = RegistryValueKind.String
    <XmlAttribute()>
    Public Property Type() As RegistryValueKind
        Get
            Return m_Type
        End Get
        Set(value As RegistryValueKind)
            m_Type = value
            Notify("Type")
        End Set
    End Property
    Private m_Data As String
    ''' <summary>
    ''' Data stays a string whatever Type says; nothing in these classes converts it to the kind
    ''' named by Type.
    ''' </summary>
    <XmlText()>
    Public Property Data() As String
        Get
            Return m_Data
        End Get
        Set(value As String)
            m_Data = value
            Notify("Data")
        End Set
    End Property
End Class
<Serializable()>
Public Class BrinerenRegistry
    Inherits BindableBase

    Private m_LocalMachine As New List(Of KeyRegistry)
    <XmlArrayItem(ElementName:="Key", Type:=GetType(KeyRegistry))>
    Public Property LocalMachine() As List(Of KeyRegistry)
        Get
            Return m_LocalMachine
        End Get
        Set(value As List(Of KeyRegistry))
            m_LocalMachine = value
            Notify("LocalMachine")
        End Set
    End Property
    ''' <summary>
    ''' For example, a registry with one machine key and no user keys writes only the LocalMachine
    ''' wrapper; the LocalUser wrapper is dropped because its list is empty.
    ''' </summary>
    Function ShouldSerializeLocalMachine() As Boolean
        Return LocalMachine IsNot Nothing AndAlso LocalMachine.Count > 0
    End Function

    Private m_LocalUser As New List(Of KeyRegistry)
    <XmlArrayItem(ElementName:="Key", Type:=GetType(KeyRegistry))>
    Public Property LocalUser() As List(Of KeyRegistry)
        Get
            Return m_LocalUser
        End Get
        Set(value As List(Of KeyRegistry))
            m_LocalUser = value
            Notify("LocalUser")
        End Set
    End Property
    Function ShouldSerializeLocalUser() As Boolean
        Return LocalUser IsNot Nothing AndAlso LocalUser.Count > 0
    End Function
End Class
