''' <summary>
''' One file entry of a file group (written as a Source element) and of InstallDeleteFiles. Name is
''' the element text: a path whose last segment may hold a * wildcard. Each flag is an attribute,
''' written only when True.
''' </summary>
<Serializable>
Public Class BrinerenFile
    Inherits BindableBase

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
    Private m_GACRegister As Boolean
    <XmlAttribute()>
    Public Property GACRegister() As Boolean
        Get
            Return m_GACRegister
        End Get
        Set(value As Boolean)
            m_GACRegister = value
            Notify("GACRegister")
        End Set
    End Property
    Public Function ShouldSerializeGACRegister() As Boolean
        Return GACRegister
    End Function
    Private m_COMRegister As Boolean
    <XmlAttribute()>
    Public Property COMRegister() As Boolean
        Get
            Return m_COMRegister
        End Get
        Set(value As Boolean)
            m_COMRegister = value
            Notify("COMRegister")
        End Set
    End Property
    Public Function ShouldSerializeCOMRegister() As Boolean
        Return COMRegister
    End Function
    ''' <summary>
    ''' With a wildcard name, True keeps to the named folder; False takes its subfolders too.
    ''' </summary>
    Private m_TopOnly As Boolean
    <XmlAttribute()>
    Public Property TopOnly() As Boolean
        Get
            Return m_TopOnly
        End Get
        Set(value As Boolean)
            m_TopOnly = value
            Notify("TopOnly")
        End Set
    End Property
    Public Function ShouldSerializeTopOnly() As Boolean
        Return TopOnly
    End Function
End Class
