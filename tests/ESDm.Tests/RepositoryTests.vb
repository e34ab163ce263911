''' <summary>A repository on the file server (ClESNfs stand-in, files under ESNFS_ROOT), its folder tree and folder rights.</summary>
<Collection("ES database")>
Public Class RepositoryTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
        Environment.SetEnvironmentVariable("ESNFS_ROOT", IO.Path.Combine(IO.Path.GetTempPath(), "ESDm.Tests.nfs"))
    End Sub

    Friend Function User() As ESUser
        Static n As Integer = 980000 + New Random().Next(9999) * 10
        n += 1
        Return New ESUser With {.Id = n, .Login = db.Unique("u"), .Name = "User " & n}
    End Function

    ''' <summary>A repository saved as the repository dialog saves one, under D:\dm on the file server.</summary>
    Friend Function NewRepository(st As CESTypeConnState) As DmRepository
        IO.Directory.CreateDirectory(ClESNfs.NFS_Cmd.LocalPath("D:\dm"))
        Dim repo As New DmRepository(st)
        repo.Init(0, 0, db.Unique("Repo"), "127.0.0.1", 7777, "nfs", "", "D:\dm\" & db.Unique("repo"))
        Assert.True(repo.Save(), repo.ErrDescription)
        Return repo
    End Function

    <Fact>
    Public Sub RepositoryWithAFolderTreeAndFolderRights()
        Dim manager As ESUser = User()
        Dim reader As ESUser = User()
        Dim st As CESTypeConnState = db.As(manager)
        Dim repo As DmRepository = NewRepository(st)
        Assert.True(IO.Directory.Exists(ClESNfs.NFS_Cmd.LocalPath(repo.phyPath & "\trunk")))

        Dim docs As New DmFolder(st)
        docs.Init(0, "Docs", repo.folderId)
        Assert.True(docs.Save(), docs.ErrDescription)
        Dim drawings As New DmFolder(st)
        drawings.Init(0, "Drawings", docs.folderId)
        Assert.True(drawings.Save(), drawings.ErrDescription)
        Dim again As New DmFolder(st)
        again.Init(0, "Drawings", docs.folderId)
        Assert.False(again.CheckNameIsUnique())

        Dim read As New DmFolder(st)
        Assert.True(read.GetOne(drawings.folderId), read.ErrDescription)
        Assert.Equal("." & repo.folderId & "." & docs.folderId & "." & drawings.folderId & ".", read.pathId)
        Assert.Equal(repo.name & "\Docs\Drawings", read.pathName)
        Assert.Equal(repo.repositoryId, read.repositoryId)

        ' The repository's creator manages it; a reader given read rights on Docs reads Drawings below it once
        ' Drawings inherits.
        Dim useAuth As New DmFolderUseAuth(False, False)
        Assert.True(read.GetUseAuth(useAuth, manager.Id), read.ErrDescription)
        Assert.True(useAuth.r AndAlso useAuth.w AndAlso useAuth.m)
        Assert.True(read.GetUseAuth(useAuth, reader.Id), read.ErrDescription)
        Assert.False(useAuth.r)

        Assert.True(docs.GetAuthOnDesign(), docs.ErrDescription)
        docs.auth.Add(New DmAuth(0, docs.folderId, 1, reader.Id, 0, 0, "", True, False))
        Assert.True(docs.SaveAuth(), docs.ErrDescription)
        Assert.True(read.GetUseAuth(useAuth, reader.Id), read.ErrDescription)
        Assert.False(useAuth.r)
        ' A folder with no rights of its own takes those of the folders above it.
        Assert.True(read.GetAuthOnDesign(), read.ErrDescription)
        read.auth.Clear()
        read.Inherit_Super = 1
        Assert.True(read.SaveAuth(), read.ErrDescription)
        Assert.True(read.GetUseAuth(useAuth, reader.Id), read.ErrDescription)
        Assert.True(useAuth.r)
        Assert.False(useAuth.w)
    End Sub

    <Fact>
    Public Sub FolderSavedTwiceIsUpdatedAndDeletingItTakesOnlyItsOwnTree()
        Dim st As CESTypeConnState = db.As(User())
        Dim repo As DmRepository = NewRepository(st)
        Dim keep As New DmFolder(st)
        keep.Init(0, "Keep", repo.folderId)
        Assert.True(keep.Save(), keep.ErrDescription)
        Dim temp As New DmFolder(st)
        temp.Init(0, "Temp", repo.folderId)
        Assert.True(temp.Save(), temp.ErrDescription)
        ' A rename saved on the same object updates the folder.
        temp.folderName = "Renamed"
        Assert.True(temp.Save(), temp.ErrDescription)
        Dim read As New DmFolder(st)
        Assert.True(read.GetOne(temp.folderId), read.ErrDescription)
        Assert.Equal(repo.name & "\Renamed", read.pathName)

        ' A folder known by its id only is deleted with its own tree, not with every folder.
        Dim byId As New DmFolder(st)
        byId.Init(temp.folderId)
        Assert.True(byId.Delete(), byId.ErrDescription)
        Assert.False(New DmFolder(st).GetOne(temp.folderId))
        Assert.True(New DmFolder(st).GetOne(keep.folderId))
        Assert.True(New DmFolder(st).GetOne(repo.folderId))
    End Sub

    <Fact>
    Public Sub RepositorySavedAgainIsUpdated()
        Dim st As CESTypeConnState = db.As(User())
        Dim repo As DmRepository = NewRepository(st)
        repo.name = db.Unique("Renamed")
        Assert.True(repo.Save(), repo.ErrDescription)
        Dim read As New DmRepository(st)
        Assert.True(read.GetOne(repo.repositoryId), read.ErrDescription)
        Assert.Equal(repo.name, read.name)
    End Sub

    <Fact>
    Public Sub BackingUpAMissingRepositoryReportsItMissing()
        Dim st As CESTypeConnState = db.As(User())
        Dim repo As DmRepository = NewRepository(st)
        Dim nfs As NfsWrapper = NfsWrapper.Instance()
        ' As a repository connects it: the file server's password (ES_SysInfo) is not needed for the lookup.
        nfs.Connect(st)
        Assert.False(nfs.backRepository(repo.repositoryId + 100000, IO.Path.GetTempPath()))
        Assert.Equal(20102, nfs.ErrNumber)
    End Sub

    <Fact>
    Public Sub MovingAMissingKeyLeavesTheListAsItWas()
        Dim folders As New DmFolders()
        folders.Add(New DmFolder(1, "A"))
        folders.Add(New DmFolder(2, "B"))
        Assert.False(folders.ChangeIndex(3, 1))
        Assert.Equal({1, 2}, folders.List.Select(Function(f) f.folderId).ToArray())
    End Sub
End Class
