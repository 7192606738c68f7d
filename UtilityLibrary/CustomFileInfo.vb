Imports System

''' <summary>
''' Marked serializable so a file's raw bytes and its name can travel together through .NET
''' serialization. Both stay Nothing until set.
''' </summary>
<Serializable()> _
Public Class CustomFileInfo
    Private _buffer As Byte()
    Private _file_name As String

    Public Property buffer() As Byte()
        Get
            Return _buffer
        End Get
        Set(ByVal value As Byte())
            _buffer = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _file_name
        End Get
        Set(ByVal value As String)
            _file_name = value
        End Set
    End Property
End Class
