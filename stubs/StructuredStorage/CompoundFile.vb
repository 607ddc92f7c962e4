' Stand-in for the StructuredStorage compound-file library that ExcelBIFF8Writer calls: only the
' members it uses. The streams are kept in memory and Save hands them to OpenMcdf 3.3.0, which
' writes the real OLE compound file.
Imports System.IO

Public Enum CFSVersion
    Ver_3 = 3
    Ver_4 = 4
End Enum

Public Enum CFSConfiguration
    [Default] = 0
End Enum

Public Class CFStream
    Friend ReadOnly Name As String
    Friend ReadOnly Data As New MemoryStream()

    Friend Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    Public Sub Append(ByVal data As Byte())
        Me.Data.Write(data, 0, data.Length)
    End Sub
End Class

Public Class CFStorage
    Friend ReadOnly Streams As New List(Of CFStream)

    Public Function AddStream(ByVal name As String) As CFStream
        Dim s As New CFStream(name)
        Streams.Add(s)
        Return s
    End Function
End Class

Public Class CompoundFile
    Private ReadOnly _version As CFSVersion
    Private ReadOnly _root As New CFStorage()

    Public Sub New(ByVal version As CFSVersion, ByVal configuration As CFSConfiguration)
        _version = version
    End Sub

    Public ReadOnly Property RootStorage As CFStorage
        Get
            Return _root
        End Get
    End Property

    ''' <summary>Writes the compound file into stream and leaves it open.</summary>
    Public Sub Save(ByVal stream As Stream)
        Dim version As OpenMcdf.Version = If(_version = CFSVersion.Ver_4, OpenMcdf.Version.V4, OpenMcdf.Version.V3)
        Using root As OpenMcdf.RootStorage = OpenMcdf.RootStorage.Create(stream, version, OpenMcdf.StorageModeFlags.LeaveOpen)
            For Each s As CFStream In _root.Streams
                Using target As OpenMcdf.CfbStream = root.CreateStream(s.Name)
                    s.Data.WriteTo(target)
                End Using
            Next
        End Using
    End Sub
End Class
