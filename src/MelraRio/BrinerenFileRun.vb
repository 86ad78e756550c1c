Imports System.Xml.Serialization
''' <summary>
''' A program to run. FileName and Args are child elements, and the run flags are attributes.
''' </summary>
<Serializable, XmlRoot("Run")>
Public Class BrinerenFileRun
    Inherits BindableBase
    Private m_RunBeforeInstall As Boolean
    Private m_RunAfterInstall As Boolean = True
    <XmlAttribute()>
    Public Property RunBeforeInstall() As Boolean
        Get
            Return m_RunBeforeInstall
        End Get
        Set(value As Boolean)
            m_RunBeforeInstall = value
            Notify("RunBeforeInstall")
        End Set
    End Property
    <XmlAttribute()>
    Public Property RunAfterInstall() As Boolean
        Get
            Return m_RunAfterInstall
        End Get
        Set(value As Boolean)
            m_RunAfterInstall = value
            Notify("RunAfterInstall")
        End Set
    End Property
    <XmlAttribute()>
    Private m_WaitToCloseTime As Integer = 60
    Public Property WaitToCloseTime() As Integer
        Get
            Return m_WaitToCloseTime
        End Get
        Set(value As Integer)
            m_WaitToCloseTime = value
            Notify("WaitToCloseTime")
        End Set
    End Property
    ''' <summary>
    ''' Default is 60. The element is left out when the value is negative, so a zero (no wait) reads
    ''' back as zero.
    ''' </summary>
    Function ShouldSerializeWaitToCloseTime() As Boolean
        Return WaitToCloseTime >= 0
    End Function
    Private m_FileName As String
    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(value As String)
            m_FileName = value
            Notify("FileName")
        End Set
    End Property
    Private m_Args As String
    Public Property Args() As String
        Get
            Return m_Args
        End Get
        Set(value As String)
            m_Args = value
            Notify("Args")
        End Set
    End Property
    ''' <summary>
    ''' Args that are Nothing, empty or whitespace only are not written.
    ''' </summary>
    Function ShouldSerializeArgs() As Boolean
        Return Not String.IsNullOrWhiteSpace(Args)
    End Function
    ''' <summary>
    ''' Each run flag is written only when it differs from its default: RunBeforeInstall when True,
    ''' RunAfterInstall (default True) when False.
    ''' </summary>
    Function ShouldSerializeRunBeforeInstall() As Boolean
        Return RunBeforeInstall
    End Function
    Function ShouldSerializeRunAfterInstall() As Boolean
        Return Not RunAfterInstall
    End Function
End Class
