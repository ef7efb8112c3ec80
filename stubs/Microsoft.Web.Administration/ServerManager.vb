' Stand-in for IIS's Microsoft.Web.Administration (ServerManager and the pool/site/application objects
' the WinApp uses). There is no IIS here: the server's configuration is an in-memory model of this process,
' holding one site ("Default Web Site"). A ServerManager works on its own copy of it; CommitChanges
' makes that copy the configuration that later ServerManagers read.
Imports System.Collections.ObjectModel

Public Class ServerManager
    Implements IDisposable

    Private Shared ReadOnly _lock As New Object
    Private Shared _committedPools As New List(Of ApplicationPool)
    Private Shared _committedSites As New List(Of Site) From {New Site With {.Name = "Default Web Site"}}

    Public ReadOnly Property ApplicationPools As New ApplicationPoolCollection
    Public ReadOnly Property Sites As New Collection(Of Site)

    Public Sub New()
        SyncLock _lock
            For Each p In _committedPools
                ApplicationPools.Add(p.Copy())
            Next
            For Each s In _committedSites
                Sites.Add(s.Copy())
            Next
        End SyncLock
    End Sub

    Public Sub CommitChanges()
        SyncLock _lock
            _committedPools = ApplicationPools.Select(Function(p) p.Copy()).ToList()
            _committedSites = Sites.Select(Function(s) s.Copy()).ToList()
        End SyncLock
    End Sub

    ' Holds nothing outside this process; uncommitted changes are simply dropped.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Enum ManagedPipelineMode
    Integrated
End Enum

Public Enum StartMode
    AlwaysRunning
End Enum

Public Class ApplicationPool
    Public Property Name As String
    Public Property ManagedPipelineMode As ManagedPipelineMode
    Public Property AutoStart As Boolean
    Public Property Enable32BitAppOnWin64 As Boolean
    Public Property StartMode As StartMode
    Public Property ManagedRuntimeVersion As String

    Friend Function Copy() As ApplicationPool
        Return DirectCast(MemberwiseClone(), ApplicationPool)
    End Function
End Class

Public Class ApplicationPoolCollection
    Inherits Collection(Of ApplicationPool)

    Public Overloads Function Add(name As String) As ApplicationPool
        Dim pool As New ApplicationPool With {.Name = name}
        Add(pool)
        Return pool
    End Function
End Class

Public Class Site
    Public Property Name As String
    Public ReadOnly Property Applications As New ApplicationCollection

    Friend Function Copy() As Site
        Dim s As New Site With {.Name = Name}
        For Each a In Applications
            s.Applications.Add(a.Copy())
        Next
        Return s
    End Function
End Class

Public Class Application
    Public Property Path As String
    Public Property PhysicalPath As String
    Public Property ApplicationPoolName As String

    Friend Function Copy() As Application
        Return DirectCast(MemberwiseClone(), Application)
    End Function
End Class

Public Class ApplicationCollection
    Inherits Collection(Of Application)

    Public Overloads Function Add(path As String, physicalPath As String) As Application
        Dim app As New Application With {.Path = path, .PhysicalPath = physicalPath}
        Add(app)
        Return app
    End Function
End Class
